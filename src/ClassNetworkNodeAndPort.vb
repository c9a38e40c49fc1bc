''' <summary>
''' Pairs a node string with a port number; KeyName joins them with an underscore, so "a" and 80
''' give "a_80".
''' </summary>
Public Class ClassNetworkNodeAndPort
    Friend NetworkNode As String = ""
    Friend PortNumber As Integer
    Sub New(NewNetworkNode As String, NewPortNumber As Integer)
        NetworkNode = NewNetworkNode
        PortNumber = NewPortNumber
    End Sub

    Friend Function KeyName() As String
        Return NetworkNode & "_" & PortNumber.ToString
    End Function
End Class
