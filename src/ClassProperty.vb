''' <summary>
''' One property of a configuration screen, as ClassOASProperties lists it and converts it for
''' the clients.
''' </summary>
Public Class ClassProperty
    ''' <summary>
    ''' Set per property to tell clients how to present it; the full constructor falls back to
    ''' Normal when no input type is passed.
    ''' </summary>
    Public Enum ePropInputType
        Normal
        ButtonActivateDemo
        ButtonUpdateMaintenance
        ButtonElectronicActivation
        ButtonManualActivation
        ButtonMoveLicense
        AutoTextReadOnly
        AutoTextInput
        HTMLLabel
        Manual
    End Enum

    Public PropName As String
    Public PropDescription As String
    Public PropHelp As String
    Public PropType As Type
    Public PropValue As Object
    Public PropInputType As ePropInputType
    Public PropBinding As String
    ''' <summary>
    ''' Neither constructor sets this field, so it stays Nothing unless assigned directly.
    ''' </summary>
    Public PropUnits As String

    ''' <summary>
    ''' Leaves every field at its default so the caller can fill them one by one.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(Name As String, Description As String, Help As String, Type As Type, Value As Object,
                   Optional InputType As ePropInputType = ePropInputType.Normal, Optional Binding As String = "")
        PropName = Name
        PropDescription = Description
        PropHelp = Help
        PropType = Type
        PropValue = Value
        PropInputType = InputType
        PropBinding = Binding
    End Sub
End Class
