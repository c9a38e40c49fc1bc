Imports System.Runtime.Serialization

''' <summary>
''' Binds a serialized type by its name alone, whatever assembly version wrote it, so that files
''' and packets written by earlier versions still load.
''' </summary>
Public Class TypeOnlyBinder
    Inherits SerializationBinder

    Public Shared ReadOnly [Default] As New TypeOnlyBinder

    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        Dim Found As Type = Type.GetType(typeName)
        If Found IsNot Nothing Then Return Found
        For Each LoadedAssembly In AppDomain.CurrentDomain.GetAssemblies()
            Found = LoadedAssembly.GetType(typeName)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function
End Class
