Public Class ContainerPort
    Private _internalIP As Integer
    Private _externalIP As Integer
    Private _type As String

    Public ReadOnly Property internalIP() As Integer
        Get
            Return _internalIP
        End Get
    End Property
    Public ReadOnly Property externalIP() As Integer
        Get
            Return _externalIP
        End Get
    End Property
    Public ReadOnly Property type() As String
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' portstring is a key like "8080/tcp". The external port equals the internal one unless the
    ''' first binding has HostPort: [{"HostPort":"32768"}] gives 32768.
    ''' </summary>
    Sub New(portstring As String, portmap As String)
        Dim vals() As String = portstring.Split("/")

        _internalIP = Integer.Parse(vals(0))
        _externalIP = _internalIP
        _type = vals(1)
        If Not String.IsNullOrEmpty(portmap) Then
            Dim maps = Newtonsoft.Json.Linq.JArray.Parse(portmap)
            If maps.Count > 0 Then
                _externalIP = Integer.Parse(maps(0)("HostPort").ToString)
            End If
        End If
    End Sub

    Sub New(portstring As String)
        _internalIP = Convert.ToInt32(portstring)
        _externalIP = _internalIP
        _type = "manual"
    End Sub
End Class
