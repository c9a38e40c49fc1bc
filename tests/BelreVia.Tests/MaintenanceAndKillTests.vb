Imports System.IO
Imports Xunit

' Maintenance expiry, killing the licence, rescanning the licence file.
<Collection("Host")>
Public Class MaintenanceAndKillTests
    Private Const Marker As String = "HEKWN37813"

    Private Shared Function LicenceFile() As String
        Return Path.Combine(ConfigFilesFolder, "FENREVEL.License")
    End Function

    Private Shared Function Maintenance(Client As BelreVia.ZENTATRA.ZENTATRAClient, AuthCode As String, Day As DateTime) As String()
        Return Send(Of String())(Client, 20, New Maintenance_Update With {.Version = 1, .AuthCode = AuthCode,
            .Month = Day.Month.ToString, .Day = Day.Day.ToString, .Year = Day.Year.ToString})
    End Function

    ''' <summary>
    ''' Back to a host without a licence file, as the fixture started it.
    ''' </summary>
    Private Shared Sub RemoveLicenceFile()
        File.Delete(LicenceFile)
        ExpirationMonth = 1
        ExpirationDay = 1
        ExpirationYear = 2000
        SerialNumberExpired = False
        ReScanLicenseForTest()
    End Sub

    Private Shared Sub ReScanLicenseForTest()
        Assert.Empty(Send(Connect(), 358, New Byte() {}))
    End Sub

    <Fact>
    Public Sub MaintenanceDateIsSavedReadBackAndRefusedWhenPast()
        Dim Client = Connect()
        Try
            Dim Soon As DateTime = DateTime.Today.AddDays(30)
            Assert.Equal({"Success"}, Maintenance(Client, Marker, Soon))
            Assert.True(File.Exists(LicenceFile))
            ExpirationYear = 2000
            ReScanLicenseForTest()
            Assert.Equal("Maintenance will expire on " & Soon.ToLongDateString, Send(Of Version_Runtime_License)(Client, 319, Nothing).MtcExpirationString)

            Dim Reply = Maintenance(Client, Marker, DateTime.Today.AddDays(-1))
            Assert.Equal("Error", Reply(0))
            Assert.Contains("Software Maintenance for Serial Number " & LicenseSerialNumber & " has expired.", Reply(1))
            Assert.Equal({"Error", "Error Saving License, License Information was Blank"}, Maintenance(Client, "WRONG", Soon))

            Dim LegacyClient = ConnectLegacy()
            Assert.Equal({"Success"}, Legacy(LegacyClient, "SecureSetOPCSystemsObject", 1, "", "", "MaintenanceUpdate", New Object() {1, Marker, "2", "3", "2031"}))
            Assert.Equal(New DateTime(2031, 2, 3), New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay))
            Dim NotANumber = Legacy(LegacyClient, "SecureSetOPCSystemsObject", 1, "", "", "MaintenanceUpdate", New Object() {1, Marker, "May", "3", "2031"})
            Assert.Equal("Error", CStr(NotANumber(0)))
            Assert.StartsWith("Cannot Set Object: Exception: ", CStr(NotANumber(1)))
        Finally
            RemoveLicenceFile()
        End Try
    End Sub

    <Fact>
    Public Sub RescanReloadsTheLicenceFile()
        Try
            ExpirationYear = 2031
            SaveLicenseFile(False, False)
            ExpirationYear = 2000
            ReScanLicenseForTest()
            Assert.Equal(2031, ExpirationYear)
        Finally
            RemoveLicenceFile()
        End Try
    End Sub

    <Fact>
    Public Sub KillingAnUnlicensedHostAnswersNotLicensed()
        Dim Client = Connect()
        Dim LegacyClient = ConnectLegacy()
        Assert.Equal({"Error", "Not Licensed"}, Send(Of String())(Client, 313, New Ver_User_Pass With {.Version = 1}))
        Assert.Equal({"Error", "Not Licensed"}, Legacy(LegacyClient, "SecureGetOPCSystemsObject", 1, "", "", "KillLicense"))
        Assert.Equal({"Not Licensed"}, Legacy(LegacyClient, "GetOPCSystemsObject", 1, "KillLicense"))
        Assert.Equal("0 / 0 Containers - Invalid License", Send(Of String)(Client, 344, Nothing))
    End Sub
End Class
