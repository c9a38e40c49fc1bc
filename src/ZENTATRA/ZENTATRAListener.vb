Imports System.Net
Imports System.Net.Sockets

Namespace ZENTATRA
    ''' <summary>
    ''' A TcpListener that ZENTATRAServer can ask whether it is still listening.
    ''' </summary>
    Class ZENTATRAListener
        Inherits TcpListener

        Public Sub New(localEP As IPEndPoint)
            MyBase.New(localEP)
        End Sub

        Public Shadows ReadOnly Property IsActive As Boolean
            Get
                Return MyBase.Active
            End Get
        End Property
    End Class
End Namespace
