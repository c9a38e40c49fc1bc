''' <summary>
''' The WCF operation context that ClassByteConvert asks for. This host runs no WCF service, so
''' Current is always Nothing and ClassByteConvert takes its BinaryFormatter path.
''' </summary>
Public Class WCFOperationContext
    Public Shared ReadOnly Property Current As WCFOperationContext
        Get
            Return Nothing
        End Get
    End Property
End Class
