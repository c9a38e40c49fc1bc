''' <summary>
''' Holds an internal port, an external port and a protocol type, parsed either from a "port/type"
''' key with an optional JSON binding array or from a bare number typed as manual.
''' </summary>
Public Class ContainerPort
    Private _internalPort As Integer
    Private _externalPort As Integer
    Private _type As String

    Public ReadOnly Property internalPort() As Integer
        Get
            Return _internalPort
        End Get
    End Property
    Public ReadOnly Property externalPort() As Integer
        Get
            Return _externalPort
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
        ' A key without a slash leaves vals(1) out of range, so the constructor throws.
        Dim vals() As String = portstring.Split("/")

        _internalPort = Integer.Parse(vals(0))
        _externalPort = _internalPort
        _type = vals(1)
        If Not String.IsNullOrEmpty(portmap) Then
            Dim maps = Newtonsoft.Json.Linq.JArray.Parse(portmap)
            If maps.Count > 0 Then
                ' Only the first binding is read, and any later ones are ignored.
                _externalPort = Integer.Parse(maps(0)("HostPort").ToString)
            End If
        End If
    End Sub

    Sub New(portstring As String)
        ' Convert.ToInt32 turns Nothing into 0 rather than throwing.
        _internalPort = Convert.ToInt32(portstring)
        _externalPort = _internalPort
        _type = "manual"
    End Sub
End Class
