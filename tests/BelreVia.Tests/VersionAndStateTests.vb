Imports System.Runtime.InteropServices
Imports Xunit

' Version and licence state on a host without a licence file.
<Collection("Host")>
Public Class VersionAndStateTests
    <Fact>
    Public Sub VersionAnswersInEveryForm()
        Dim Client = Connect()
        Dim Version = Send(Of Response_GetVersion_6)(Client, 300, 6)
        Assert.Equal(311, Version.OASVersion)
        Assert.True(Version.IsNetCore)
        Assert.Equal(OperatingSystem.IsLinux, Version.LinuxOS)
        Assert.Equal(RuntimeInformation.ProcessArchitecture.ToString, Version.ProcessorType)
        Assert.Equal("Success", Send(Of String())(Client, 301, Nothing)(0))
        Dim LegacyClient = ConnectLegacy()
        Assert.Equal(311, Legacy(LegacyClient, "GetVersion", 6)(0))
        Dim AssemblyVersion = Legacy(LegacyClient, "SecureGetOPCSystemsObject", 1, "", "", "GetAssemblyVersion")
        Assert.Equal({"Success", GetType(ModuleCommon).Assembly.GetName.Version.ToString}, AssemblyVersion)
    End Sub

    <Fact>
    Public Sub GetVersionFieldsFollowTheClientVersion()
        Dim LegacyClient = ConnectLegacy()
        Assert.Single(Legacy(LegacyClient, "GetVersion", 1))
        Assert.Equal(4, Legacy(LegacyClient, "GetVersion", 3).Length)
        Assert.Equal(7, Legacy(LegacyClient, "GetVersion", 5).Length)
        Assert.Equal(10, Legacy(LegacyClient, "GetVersion", 6).Length)
        Dim Client = Connect()
        Dim Version1 = Send(Of Response_GetVersion_6)(Client, 300, 1)
        Assert.False(Version1.IsNetCore)
        Assert.Null(Version1.AssemblyVersion)
        Dim Version4 = Send(Of Response_GetVersion_6)(Client, 300, 4)
        Assert.NotNull(Version4.ProductVersion)
        Assert.Null(Version4.ProcessorType)
    End Sub

    <Fact>
    Public Sub LicenceStateOfAHostWithoutLicenceFile()
        Dim Client = Connect()
        Const Expected As String = "0 / 0 Containers - Invalid License"
        Assert.Equal(Expected, Send(Of String)(Client, 344, Nothing))
        Dim State = Send(Of Version_Runtime_License)(Client, 319, Nothing)
        Assert.Equal(Expected, State.LicenseString)
        Assert.Equal("Maintenance expired on " & New DateTime(2000, 1, 1).ToLongDateString, State.MtcExpirationString)
        Assert.Equal(Expected, Send(Of Runtime_Stopped_License)(Client, 379, Nothing).LicenseString)
        Assert.False(Send(Of Boolean)(Client, 359, Nothing))
        Assert.Equal(1000000, Send(Of Integer)(Client, 302, Nothing))
        Assert.False(Send(Of Boolean)(Client, 309, Nothing))
        Assert.True(Send(Of Boolean)(Client, 310, Nothing))
        Dim Status = Send(Of Service_Status_And_Error_Status)(Client, 323, Nothing)
        Assert.Equal(Expected, Status.LicenseString)
        Assert.True(Status.SystemErrorExists)

        Client = ConnectLegacy()

        Assert.Equal({Expected}, Legacy(Client, "GetLicenseString", 1))
        Assert.Equal(Expected, CStr(Legacy(Client, "GetVersionInRuntimeAndLicenseString", 1)(2)))
        Assert.Equal({True, False, Expected}, Legacy(Client, "InRuntimeStoppedAndLicenseString", 1))
        Assert.Equal({False}, Legacy(Client, "GetFullyLicensed", 1))
        Assert.Equal({"Success", True, Expected, SystemErrorHasOccurredAndNotRead, True}, Legacy(Client, "SecureGetServiceStatusAndErrorStatus", 1))
        Assert.Equal({"Success", True}, Legacy(Client, "SecureGetOPCSystemsObject", 1, "", "", "Started"))
        Assert.Equal({"Success", False}, Legacy(Client, "SecureGetOPCSystemsObject", 1, "", "", "Stopped"))
        Assert.Equal({"Success", 1000000}, Legacy(Client, "SecureGetOPCSystemsObject", 1, "", "", "GetNumberOfTagsAllowed"))
    End Sub
End Class
