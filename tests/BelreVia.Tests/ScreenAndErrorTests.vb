Imports Xunit

' The licence screen and the system errors.
<Collection("Host")>
Public Class ScreenAndErrorTests
    Private Shared Function ConfigValues(Client As BelreVia.ZENTATRA.ZENTATRAClient, ConfigType As String, MethodName As String, Optional Request As Byte() = Nothing) As Config_Values_Result
        Dim SubValues As New Config_Sub_Values With {.Version = 1, .MethodName = MethodName, .PackedValueFromRequest = If(Request, New Byte() {})}
        Return Send(Of Config_Values_Result)(Client, 65, New Config_Values With {.ConfigType = ConfigType, .PackedValueFromRequest = ToBytes(SubValues), .ConvertPropertiesVersion = 3})
    End Function

    <Fact>
    Public Sub LicenceScreenGivesItsPropertiesAndValues()
        Dim Client = Connect()
        Dim Defaults = ConfigValues(Client, "License", "GetDefaultProperties")
        Assert.True(Defaults.Success)
        Assert.Equal({"ActivateDemo", "UpdateMaintenance", "ElectronicActivation", "ManualActivation", "MoveLicense", "EnableDemoMode", "MaintenanceExpired",
                      "LicenseCode", "LicenseKey", "LicenseInfo", "EnabledProducts", "DisabledProducts"},
                     FromBytes(Of OAS_Property())(Defaults.PackedValueFromResponse).Select(Function(p) p.Name))

        Dim Values = FromBytes(Of OAS_Property())(ConfigValues(Client, "License", "GetProperties").PackedValueFromResponse).ToDictionary(Function(p) p.Name, Function(p) p.OASValue.GetValue)
        Assert.Equal({"EnableDemoMode", "MaintenanceExpired", "LicenseCode", "LicenseKey", "LicenseInfo", "EnabledProducts", "DisabledProducts"}, Values.Keys)
        Assert.Equal(True, Values("EnableDemoMode"))
        Assert.Equal(True, Values("MaintenanceExpired"))
        Assert.StartsWith("A03111", CStr(Values("LicenseCode")))
        Assert.Contains("*** Invalid License ***", CStr(Values("LicenseInfo")))
        Assert.Contains("Kafka", CStr(Values("DisabledProducts")))

        Dim LegacyReply = Legacy(ConnectLegacy(), "SecureConfigValues", 1, "", "", "License", ClassByteConvert.ToByte(1, "GetDefaultProperties"), 3)
        Assert.Equal("Success", CStr(LegacyReply(0)))
        Assert.Equal(12, CType(CType(LegacyReply(1), Object())(0), String()).Length)
        Assert.Equal("Request Name Not Found", ConfigValues(Client, "License", "SetProperties").ErrorString)
    End Sub

    Private Shared Function Errors(Client As BelreVia.ZENTATRA.ZENTATRAClient, Optional SystemType As String = "", Optional Group As String = "", Optional Category As String = "") As System_Error_Data()
        Dim Reply = Send(Of System_Errors_Result)(Client, 329, New Get_System_Errors With {.Version = 1, .SystemType = SystemType, .Group = Group, .Category = Category})
        Assert.True(Reply.Success)
        Return If(Reply.SystemErrors, New System_Error_Data() {})
    End Function

    <Fact>
    Public Sub SystemErrorsAreListedLevelByLevelAndCleared()
        Dim Client = Connect()
        Dim LegacyClient = ConnectLegacy()
        Assert.Equal({"Success", Nothing}, Legacy(LegacyClient, "SecureGetOPCSystemsObject", 1, "", "", "ClearSystemErrors"))
        Send(Of String())(Client, 312, New Set_With_OAS_Values With {.OASValues = {New OAS_Value(2), New OAS_Value("WRONG"), New OAS_Value("LIC")}})

        Assert.True(Send(Of Service_Status_And_Error_Status)(Client, 323, Nothing).SystemErrorHasOccurredAndNotRead)
        Assert.True(Errors(Client).Single(Function(e) e.Message = "License").IsError)
        Assert.False(Send(Of Service_Status_And_Error_Status)(Client, 323, Nothing).SystemErrorHasOccurredAndNotRead)
        Assert.True(Errors(Client, "License").Single(Function(e) e.Message = "Save Key").IsError)
        Assert.True(Errors(Client, "License", "Save Key").Single(Function(e) e.Message = "License Info 4").IsError)
        Dim Category = Errors(Client, "License", "Save Key", "License Info 4")
        Assert.Equal("Error Saving License, License Information was invalid", Category.Single.Message)

        Assert.Equal({"Success", 1, "Save Key", True}, Legacy(LegacyClient, "SecureGetServiceErrors", 1, "", "", "License", "", ""))
        Dim Tree = ConfigValues(Client, "System Errors", "GetTreeViewNames", ToBytes(New Config_Values_System_Errors With {.SystemType = "License"}))
        Assert.Equal("Save Key", FromBytes(Of System_Errors_Result)(Tree.PackedValueFromResponse).SystemErrors.Single.Message)

        Assert.Equal({"Success", Nothing}, Legacy(LegacyClient, "SecureGetOPCSystemsObject", 1, "", "", "ClearSystemErrors"))
        Assert.DoesNotContain("License", Errors(Client).Select(Function(e) e.Message))
        Assert.False(Send(Of Service_Status_And_Error_Status)(Client, 323, Nothing).SystemErrorExists)
    End Sub

    <Fact>
    Public Sub LogSystemErrorCountsCategoriesInErrorPerTypeAndGroup()
        Legacy(ConnectLegacy(), "SecureGetOPCSystemsObject", 1, "", "", "ClearSystemErrors")
        LogSystemError(0, True, "T1", "G1", "C1", 1, "one")
        LogSystemError(0, True, "T1", "G1", "C2", 2, "two")
        LogSystemError(0, True, "T1", "G2", "C1", 1, "three")
        LogSystemError(0, False, "T2", "G1", "C1", 1, "fine")
        Assert.Equal(3, m_SystemErrorCounts("T1"))
        Assert.Equal(0, m_SystemErrorCounts("T2"))
        Assert.Equal(2, m_SystemGroupErrorCounts("T1")("G1"))
        Assert.Equal(1, m_SystemGroupErrorCounts("T1")("G2"))

        LogSystemError(0, False, "T1", "G1", "C1", 1, "one fixed")
        Assert.Equal(2, m_SystemErrorCounts("T1"))
        Assert.Equal(1, m_SystemGroupErrorCounts("T1")("G1"))
        Assert.True(SystemErrorExists)
        LogSystemError(0, True, "T1", "G1", "C2", 3, "two again")
        Assert.Equal({"two again", "two"}, Errors(Connect(), "T1", "G1", "C2").Select(Function(e) e.Message))
        LogSystemError(0, False, "T1", "G1", "C2", 2, "two fixed")
        LogSystemError(0, False, "T1", "G2", "C1", 1, "three fixed")
        Assert.False(SystemErrorExists)
        Legacy(ConnectLegacy(), "SecureGetOPCSystemsObject", 1, "", "", "ClearSystemErrors")
    End Sub
End Class
