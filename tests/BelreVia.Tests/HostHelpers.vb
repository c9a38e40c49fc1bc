Imports System.IO
Imports System.Threading
Imports BelreVia.ZENTATRA
Imports Xunit

' The host keeps its state in one module, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module HostHelpers
    Public Const HostPort As Integer = 58729

    Function ToBytes(Of T)(Value As T) As Byte()
        Dim Stream As New MemoryStream
        ProtoBuf.Serializer.Serialize(Stream, Value)
        Return Stream.ToArray
    End Function

    Function FromBytes(Of T)(Data As Byte()) As T
        Return ProtoBuf.Serializer.Deserialize(Of T)(New MemoryStream(Data))
    End Function

    ''' <summary>
    ''' A client connected to the host that has sent GetVersion first, as the handshake wants:
    ''' protobuf frames, or legacy object arrays in hybrid or legacy frames. The server keeps one
    ''' framing per connection.
    ''' </summary>
    Function Connect() As ZENTATRAClient
        Dim Client As New ZENTATRAClient
        Client.Connect("127.0.0.1", HostPort)
        Send(Of Response_GetVersion_6)(Client, 300, 6)
        Return Client
    End Function

    Function ConnectLegacy(Optional Hybrid As Boolean = False) As ZENTATRAClient
        Dim Client As New ZENTATRAClient With {.UseProtobuf = Hybrid}
        Client.Connect("127.0.0.1", HostPort)
        Legacy(Client, "GetVersion", 1)
        Return Client
    End Function

    ''' <summary>
    ''' Sends command Command with Request as its protobuf data and gives back the reply's payload.
    ''' </summary>
    Function Send(Client As ZENTATRAClient, Command As Integer, Request As Byte()) As Byte()
        Dim Packet As New OASPacket With {.Version = 1, .CommandNumber = Command, .DataAsBytes = Request}
        Return Client.SecureOASProtobuf(ToBytes(Packet), "", "", False)
    End Function

    Function Send(Of TReply)(Client As ZENTATRAClient, Command As Integer, Request As Object) As TReply
        Return FromBytes(Of TReply)(Send(Client, Command, If(Request Is Nothing, New Byte() {}, ToBytes(Request))))
    End Function

    ''' <summary>
    ''' A legacy request {1, Name, {Args…}} and its reply.
    ''' </summary>
    Function Legacy(Client As ZENTATRAClient, Name As String, ParamArray Args As Object()) As Object()
        Return ClassByteConvert.FromByte(Client.SecureOPCSystems(ClassByteConvert.ToByte(1, Name, Args)))
    End Function

    Sub WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 30)
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(Seconds)
        While Not Condition() AndAlso DateTime.Now < Deadline
            Thread.Sleep(200)
        End While
        Assert.True(Condition(), "timed out")
    End Sub

    Function ConfigFilesFolder() As String
        Return Path.Combine(AppContext.BaseDirectory, "ConfigFiles")
    End Function

    ''' <summary>
    ''' Removes what a host writes beside the program: ConfigFiles/ and session.guid.
    ''' </summary>
    Sub RemoveHostFiles()
        If Directory.Exists(ConfigFilesFolder) Then Directory.Delete(ConfigFilesFolder, True)
        File.Delete(Path.Combine(AppContext.BaseDirectory, "session.guid"))
    End Sub
End Module

''' <summary>
''' The host started as Main starts it, with its licence loaded by the first timer tick.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    Public Sub New()
        Init()
        StartTCP()
        WaitFor(Function() LicenseScanned)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopTCP()
        RemoveHostFiles()
    End Sub
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
