Imports System.IO
Imports System.Net.Sockets
Imports Xunit

' The licence and GUID files, and the framing and handshake rules of protocol.md.
<Collection("Host")>
Public Class FilesAndProtocolTests
    <Fact>
    Public Sub LicenceFileWrittenBySaveIsReadBackByLoad()
        Dim LicenceFile As String = Path.Combine(ConfigFilesFolder, "FENREVEL.License")
        Try
            ExpirationYear = 2031
            RestrictedNumberOfTags = 500
            LicenseSerialNumber = "SN42"
            SaveLicenseFile(False, False)
            Assert.True(File.Exists(LicenceFile))
            ExpirationYear = 2000
            RestrictedNumberOfTags = 0
            LicenseSerialNumber = ""
            LoadLicenseFile(False)
            Assert.Equal(2031, ExpirationYear)
            Assert.Equal(500, RestrictedNumberOfTags)
            Assert.Equal("SN42", LicenseSerialNumber)
            Assert.Equal("Invalid License", LicenseString)
        Finally
            File.Delete(LicenceFile)
            ExpirationYear = 2000
            RestrictedNumberOfTags = 0
            LicenseSerialNumber = ""
        End Try
    End Sub

    <Fact>
    Public Sub GuidFileKeepsThisMachinesInstanceGuid()
        Dim Saved As String = NewStartInstanceGUID
        Try
            NewStartInstanceGUID = "GUID42"
            SaveGUIDFile()
            Assert.True(File.Exists(Path.Combine(ConfigFilesFolder, "FENREVEL.LicenseHostGUID")))
            InstanceGUID = ""
            LoadGUIDFile()
            Assert.Equal("GUID42" & GetMotherBoardSerialNumber(True), InstanceGUID)
        Finally
            NewStartInstanceGUID = Saved
            SaveGUIDFile()
        End Try
    End Sub

    <Fact>
    Public Sub EveryFramingAnswers()
        Assert.Equal("0 / 0 Containers - Invalid License", Send(Of String)(Connect(), 344, Nothing))
        Assert.Equal({"0 / 0 Containers - Invalid License"}, Legacy(ConnectLegacy(Hybrid:=True), "GetLicenseString", 1))
        Assert.Equal({"0 / 0 Containers - Invalid License"}, Legacy(ConnectLegacy(), "GetLicenseString", 1))

        ' Two requests in one write are answered in turn; the client's closed side closes the connection.
        Using Client As New TcpClient("127.0.0.1", HostPort)
            Client.ReceiveTimeout = 5000
            Dim Stream = Client.GetStream
            Dim Frames = LegacyFrame("GetVersion", 1).Concat(LegacyFrame("GetLicenseString", 1)).ToArray
            Stream.Write(Frames, 0, Frames.Length)
            Client.Client.Shutdown(SocketShutdown.Send)
            Assert.Equal(311, LegacyReply(Stream)(0))
            Assert.Equal({"0 / 0 Containers - Invalid License"}, LegacyReply(Stream))
            Assert.Equal(0, Stream.Read(New Byte(7) {}, 0, 8))
        End Using
    End Sub

    Private Function LegacyFrame(Name As String, ParamArray Args As Object()) As Byte()
        Dim Payload = ClassByteConvert.ToByte(1, Name, Args)
        Return BitConverter.GetBytes(CDbl(Payload.Length)).Concat(Payload).ToArray
    End Function

    Private Function LegacyReply(Stream As NetworkStream) As Object()
        Dim Header(7) As Byte
        Stream.ReadExactly(Header, 0, 8)
        Dim Payload(CInt(BitConverter.ToDouble(Header, 0)) - 1) As Byte
        Stream.ReadExactly(Payload, 0, Payload.Length)
        Return ClassByteConvert.FromByte(Payload)
    End Function

    <Fact>
    Public Sub AFirstCommandThatIsNoVersionCommandDisablesTheConnection()
        Dim Client As New BelreVia.ZENTATRA.ZENTATRAClient
        Client.Connect("127.0.0.1", HostPort)
        Assert.Empty(Send(Client, 344, New Byte() {}))
        Assert.Empty(Send(Client, 300, ToBytes(6)))

        Dim LegacyClient As New BelreVia.ZENTATRA.ZENTATRAClient With {.UseProtobuf = False}
        LegacyClient.Connect("127.0.0.1", HostPort)
        Assert.Null(Legacy(LegacyClient, "GetLicenseString", 1))
        Assert.Null(Legacy(LegacyClient, "GetVersion", 1))
    End Sub

    <Fact>
    Public Sub InvalidPacketsGetNoReply()
        Using Client As New TcpClient("127.0.0.1", HostPort)
            Client.ReceiveTimeout = 2000
            Dim Payload = ToBytes(New OASPacket With {.Version = 1, .CommandNumber = 300, .DataAsBytes = ToBytes(6)})
            Dim Header = ToBytes(New Client_Send With {.ClientHandshake = 1, .Handshake = 5, .Length = Payload.Length})
            Dim Frame = BitConverter.GetBytes(1.0).Concat(BitConverter.GetBytes(Header.Length)).Concat(Header).Concat(Payload).ToArray
            Client.GetStream.Write(Frame, 0, Frame.Length)
            Assert.Throws(Of IOException)(Function() Client.GetStream.Read(New Byte(7) {}, 0, 8))
        End Using

        ' A header longer than the data, or a type that is none of the wire's, closes the connection.
        Using Client As New TcpClient("127.0.0.1", HostPort)
            Client.ReceiveTimeout = 5000
            Dim Frame = BitConverter.GetBytes(1.0).Concat(BitConverter.GetBytes(100)).Concat(New Byte(9) {}).ToArray
            Client.GetStream.Write(Frame, 0, Frame.Length)
            Assert.Equal(0, Client.GetStream.Read(New Byte(7) {}, 0, 8))
        End Using
        Assert.Throws(Of EndOfStreamException)(Function() Legacy(ConnectLegacy(), "GetVersion", 1, New List(Of String)))
    End Sub
End Class
