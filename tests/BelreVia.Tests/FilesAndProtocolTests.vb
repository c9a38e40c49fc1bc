Imports System.IO
Imports System.Net.Sockets
Imports Xunit

' Job 11, the licence and GUID files, and the framing and handshake rules of protocol.md.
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
    End Sub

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
    Public Sub APacketWithAWrongHandshakeGetsNoReply()
        Using Client As New TcpClient("127.0.0.1", HostPort)
            Client.ReceiveTimeout = 2000
            Dim Payload = ToBytes(New OASPacket With {.Version = 1, .CommandNumber = 300, .DataAsBytes = ToBytes(6)})
            Dim Header = ToBytes(New Client_Send With {.ClientHandshake = 1, .Handshake = 5, .Length = Payload.Length})
            Dim Frame = BitConverter.GetBytes(1.0).Concat(BitConverter.GetBytes(Header.Length)).Concat(Header).Concat(Payload).ToArray
            Client.GetStream.Write(Frame, 0, Frame.Length)
            Assert.Throws(Of IOException)(Function() Client.GetStream.Read(New Byte(7) {}, 0, 8))
        End Using
    End Sub
End Class
