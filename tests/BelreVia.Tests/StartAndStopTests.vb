Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports BelreVia.ZENTATRA
Imports Xunit

' Start and stop. Outside the "Host" collection, so the port is free.
<Collection("Process")>
Public Class StartAndStopTests
    <Fact>
    Public Sub HostStartedAsMainStartsItAnswersGetVersionAndStopTCPStopsIt()
        Init()
        StartTCP()
        Try
            Dim Client As New ZENTATRAClient
            Client.Connect("127.0.0.1", HostPort)
            Assert.Equal(OPCSystemsVersionNumber, Send(Of Response_GetVersion_6)(Client, 300, 6).OASVersion)
        Finally
            StopTCP()
            RemoveHostFiles()
        End Try
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", HostPort))
    End Sub

    <Fact>
    Public Sub MainPrintsItsStartAnswersAndShutsDownOnSigterm()
        Dim StartInfo As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "BelreVia.dll")) With {
            .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = AppContext.BaseDirectory}
        Using Host As Process = Process.Start(StartInfo)
            Try
                Host.BeginErrorReadLine()
                Assert.Equal("FENREVEL License Host Starting...", Host.StandardOutput.ReadLine())
                Assert.Equal("FENREVEL Host Started.", Host.StandardOutput.ReadLine())
                Dim Client As New ZENTATRAClient
                Client.Connect("127.0.0.1", HostPort)
                Assert.Equal(311, Send(Of Response_GetVersion_6)(Client, 300, 6).OASVersion)

                Process.Start("kill", "-TERM " & Host.Id).WaitForExit()
                Assert.True(Host.WaitForExit(20000))
                Assert.Equal("FENREVEL License Host Shutting Down..." & vbLf & "FENREVEL License Host Stopped.", Host.StandardOutput.ReadToEnd().Trim())
            Finally
                If Not Host.HasExited Then Host.Kill()
                RemoveHostFiles()
            End Try
        End Using

        ' With the port taken, Main prints why it could not start, and ends.
        Dim Taken As New TcpListener(Net.IPAddress.Any, HostPort)
        Taken.Start()
        Using Host As Process = Process.Start(StartInfo)
            Try
                Host.BeginErrorReadLine()
                Assert.Equal("FENREVEL License Host Starting...", Host.StandardOutput.ReadLine())
                Assert.StartsWith("Exception: ", Host.StandardOutput.ReadLine())
                Assert.True(Host.WaitForExit(20000))
            Finally
                If Not Host.HasExited Then Host.Kill()
                Taken.Stop()
                RemoveHostFiles()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WithAMasterUserSetSecureRequestsWithOtherCredentialsAreRefused()
        Environment.SetEnvironmentVariable("FENREVEL_MASTER_USER", "admin")
        Environment.SetEnvironmentVariable("FENREVEL_MASTER_PASSWORD", "c2VjcmV0")
        Init()
        StartTCP()
        Try
            Dim Client = Connect()
            Dim LegacyClient = ConnectLegacy()
            Assert.Equal({"Error", "Invalid Security Access to Delete Alarms"}, Legacy(LegacyClient, "SecureGetOPCSystemsObject", 1, "admin", "wrong", "ClearSystemErrors"))
            Assert.Equal({"Error", "Invalid Security Access Killing License"}, Legacy(LegacyClient, "SecureGetOPCSystemsObject", 1, "", "", "KillLicense"))
            Assert.Equal({"Invalid Security Access to Kill License"}, Legacy(LegacyClient, "GetOPCSystemsObject", 1, "KillLicense"))
            Assert.Equal({"Error", "Invalid Security Access for Killing License"}, Legacy(LegacyClient, "SecureSetOPCSystemsObject", 1, "other", "c2VjcmV0", "LicenseInfo02", Nothing))
            Assert.Equal({"Error", "Invalid Security Access for Killing License"}, Legacy(LegacyClient, "SecureSetOPCSystemsObject", 1, "other", "c2VjcmV0", "MaintenanceUpdate", Nothing))
            Assert.Equal({"Error", "Invalid Security Access for System Errors"}, Legacy(LegacyClient, "SecureGetServiceErrors", 1, "admin", "", "", "", ""))
            Assert.Equal({"Error", "Invalid Security Access Killing License"}, Send(Of String())(Client, 313, New Ver_User_Pass With {.UserName = "admin"}))
            Assert.Equal({"Error", "Invalid Security Access for Killing License"}, Send(Of String())(Client, 312, New Set_With_OAS_Values With {.UserName = "x", .OASValues = {New OAS_Value(2)}}))
            Assert.Equal({"Error", "Invalid Security Access for Killing License"}, Send(Of String())(Client, 20, New Maintenance_Update With {.UserName = "x"}))
            Assert.Equal("Invalid Security Access for System Errors", Send(Of System_Errors_Result)(Client, 329, New Get_System_Errors).ErrorString)
            Dim Properties As New Config_Values With {.ConfigType = "License", .PackedValueFromRequest = ToBytes(New Config_Sub_Values With {.MethodName = "GetProperties"})}
            Assert.Equal("Invalid Security Access for Getting License Information", Send(Of Config_Values_Result)(Client, 65, Properties).ErrorString)

            Assert.True(Send(Of System_Errors_Result)(Client, 329, New Get_System_Errors With {.UserName = "admin", .EncryptedPassword = "c2VjcmV0"}).Success)
        Finally
            StopTCP()
            Environment.SetEnvironmentVariable("FENREVEL_MASTER_USER", Nothing)
            Environment.SetEnvironmentVariable("FENREVEL_MASTER_PASSWORD", Nothing)
            MasterUserName = Nothing
            RemoveHostFiles()
        End Try
    End Sub
End Class
