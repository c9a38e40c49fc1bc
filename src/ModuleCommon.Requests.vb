Imports ToolboxVB.AESEncryption
Imports ToolboxVB.AESEncryption.KeyPair
Imports ToolboxVB.Shifter
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports SimpleImpersonation
Imports System.Security.Principal
Imports System.IO
Imports Newtonsoft.Json
Imports System.Web
Imports System.ServiceProcess
Imports System.Reflection
Imports ToolboxVB.WebServerClient
Imports OASDriverLibrary
Imports System.Net.Mail
Imports OASLicenseDatabaseHost

Partial Module ModuleCommon

    ''' <summary>
    ''' Read only by GetNumberOfTagsAllowed below, where a value of zero is reported to the client
    ''' as 1000000.
    ''' </summary>
    Friend RestrictedNumberOfTags As Int32
    Public LicenseString As String
    ''' <summary>
    ''' Sent to clients in the version replies as the processor type, once the client version is 5
    ''' or higher.
    ''' </summary>
    Friend NETCoreProcessType As String
    ''' <summary>
    ''' LinuxOS and WinOS are copied unchanged into the version replies from client version 3
    ''' upward.
    ''' </summary>
    Friend LinuxOS As Boolean
    Friend WinOS As Boolean
    ''' <summary>
    ''' Dispatches one licence-host request by command, and each command has a name and a numeric
    ''' code. When UseProtobuf is True, the request is read from ProtobufData and the reply is a
    ''' serialized byte array. Otherwise the arguments come from an Object array at objectArray(2 +
    ''' objectArrayOffset), and the reply is an Object array. Any exception, or any command with no
    ''' case here, gives Nothing.
    ''' </summary>
    Private Function localSecureWCFOPCSystems(objectArrayOffset As Integer, CommandName As String, objectArray As Object(), RemoteSCADAHosting As Int32, RemoteSCADAHostingNodeName As String,
                                              UseProtobuf As Boolean, ByVal ProtobufData() As Byte, OnlyAllowGetVersion As Boolean) As Object

        ' In restricted mode, a command outside the allowed set returns Nothing before any work or
        ' deserialization is done, so no case below runs.
        If OnlyAllowGetVersion = True Then
            If UseProtobuf = True Then
                ' Protobuf requests are checked against their numeric codes only. This list does
                ' not match the named list below: for example, 323 is rejected here, while
                ' SecureGetServiceStatusAndErrorStatus passes the named check.
                If CommandName <> "300" AndAlso CommandName <> "317" AndAlso CommandName <> "318" AndAlso CommandName <> "319" AndAlso
       CommandName <> "310" AndAlso CommandName <> "309" AndAlso CommandName <> "320" Then
                    Return Nothing
                End If
            Else
                ' Non-protobuf requests are checked by command name, so a numeric code sent
                ' without protobuf is always rejected in restricted mode.
                If CommandName <> "GetVersion" AndAlso CommandName <> "GetVersionAndClientPacketRate" AndAlso CommandName <> "GetVersionAndInRuntime" AndAlso
                        CommandName <> "GetVersionInRuntimeAndLicenseString" AndAlso CommandName <> "Started" AndAlso CommandName <> "Stopped" AndAlso
                        CommandName <> "GetUserFromActiveDirectoryGroups" AndAlso CommandName <> "SecureGetServiceStatusAndErrorStatus" AndAlso
                        CommandName <> "SecureGetServiceStatusAndTagValue" AndAlso CommandName <> "SecureConfigValues" Then
                    Return Nothing
                End If
            End If
        End If

        ' Any failure inside a case, such as a bad cast, a short argument array or a
        ' deserialization error, is caught here and the function returns Nothing.
        Try

            ' Each Case lists the named form and the numeric form together, so both spellings
            ' reach the same handler whatever the transport.
            Select Case CommandName

                Case "GetVersion", "300"

                    Dim client_version As Int32
                    ' In the protobuf form, the whole request body is a single serialized Int32
                    ' holding the client's version. The reply object is filled only up to that
                    ' version.
                    If UseProtobuf = True Then
                        client_version = ProtoBuf.Serializer.Deserialize(Of Int32)(New MemoryStream(ProtobufData))
                        Dim TmpResponse As New MemoryStream
                        Dim TmpResponseData As New Response_GetVersion_6
                        TmpResponseData.OASVersion = GetVersion()
                        ' Each threshold adds fields for newer clients, so an older client never
                        ' gets fields it cannot read.
                        If client_version >= 2 Then TmpResponseData.IsNetCore = True
                        If client_version >= 3 Then
                            TmpResponseData.WinOS = WinOS
                            TmpResponseData.LinuxOS = LinuxOS
                        End If
                        If client_version >= 4 Then
                            Dim AssemblyVersion As String = System.Reflection.Assembly.GetEntryAssembly.GetName().Version.ToString
                            Dim tmpstr() As String = AssemblyVersion.Split(".", StringSplitOptions.None)
                            Dim major As Int32 = Convert.ToInt32(tmpstr(0))
                            Dim minor As Int32 = Convert.ToInt32(tmpstr(1))
                            Dim rev As Int32 = Convert.ToInt32(tmpstr(3))
                            TmpResponseData.AssemblyVersion = AssemblyVersion
                            TmpResponseData.ProductVersion = major.ToString + "." + minor.ToString("00") + "." + rev.ToString("0000")
                        End If
                        If client_version >= 5 Then
                            TmpResponseData.ProcessorType = NETCoreProcessType
                        End If
                        ProtoBuf.Serializer.Serialize(Of Response_GetVersion_6)(TmpResponse, TmpResponseData)
                        Return TmpResponse.ToArray
                    Else
                        ' Element 0 of the argument array is the client version, which sets the
                        ' length and contents of the reply array.
                        client_version = CType(objectArray(2 + objectArrayOffset), Object())(0)
                        ' Reply length by client version is: 1 gives 1, 2 gives 2, 3 gives 4, 4
                        ' gives 6, 5 gives 7, and 6 or higher gives 10. For example, version 4
                        ' gets version, True, WinOS, LinuxOS, assembly version and product
                        ' version.
                        Dim datacount As Int32 = 1
                        If client_version >= 2 Then datacount = 2 ' add the isnetcore data
                        If client_version >= 3 Then datacount = 4 ' add LinuxOS and WinOS
                        If client_version >= 4 Then datacount = 6 ' add AssemblyVersion & Product Version
                        If client_version >= 5 Then datacount = 7 ' add Proc Type
                        If client_version >= 6 Then datacount = 10 ' add DotnetBuildMode, ContainerName, VMName  - these are not used for OAS versions < v17py
                        ' The array is sized to datacount, so every index written below must stay
                        ' under the length chosen above for the same client version.
                        Dim returnArray(datacount - 1) As Object
                        returnArray(0) = GetVersion()
                        If client_version >= 2 Then returnArray(1) = True
                        If client_version >= 3 Then
                            returnArray(2) = WinOS
                            returnArray(3) = LinuxOS
                        End If
                        If client_version >= 4 Then
                            Dim AssemblyVersion As String = System.Reflection.Assembly.GetEntryAssembly.GetName().Version.ToString
                            Dim tmpstr() As String = AssemblyVersion.Split(".", StringSplitOptions.None)
                            Dim major As Int32 = Convert.ToInt32(tmpstr(0))
                            Dim minor As Int32 = Convert.ToInt32(tmpstr(1))
                            Dim rev As Int32 = Convert.ToInt32(tmpstr(3))
                            returnArray(4) = AssemblyVersion
                            returnArray(5) = major.ToString + "." + minor.ToString("00") + "." + rev.ToString("0000")
                        End If
                        If client_version >= 5 Then
                            returnArray(6) = NETCoreProcessType
                        End If
                        ' The three version-6 slots are always filled with False and two empty
                        ' strings here.
                        If client_version >= 6 Then
                            returnArray(7) = False
                            returnArray(8) = ""
                            returnArray(9) = ""
                        End If
                        Return returnArray
                    End If

                ' Returns version, runtime flag, licence string, maintenance expiry, the .NET Core
                ' flag, OS flags, entry assembly version and base directory, in that order in the
                ' array form.
                Case "GetVersionInRuntimeAndLicenseString", "319"

                    ' The protobuf reply always carries the Active Directory fields as disabled
                    ' and empty, whatever the client version.
                    If UseProtobuf = True Then
                        Dim tmpResponse As New Version_Runtime_License
                        tmpResponse.Version = GetVersion()
                        tmpResponse.Runtime = True
                        tmpResponse.LicenseString = GetLicenseString()
                        tmpResponse.MtcExpirationString = GetMaintenanceExpirationString()
                        tmpResponse.NetCore = True
                        tmpResponse.WinOS = WinOS
                        tmpResponse.LinuxOS = LinuxOS
                        tmpResponse.AssemblyVersion = System.Reflection.Assembly.GetEntryAssembly.GetName().Version.ToString
                        tmpResponse.BaseDirectory = AppDomain.CurrentDomain.BaseDirectory
                        tmpResponse.EnableActiveDirectory = False
                        tmpResponse.ActiveDirectoryEntry = ""
                        tmpResponse.ActiveDirectoryFilter = ""
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Version_Runtime_License)(TmpStream, tmpResponse)
                        Return TmpStream.ToArray
                    Else
                        ' Slots 0 to 8 are always present. Client version 6 or higher adds three
                        ' more slots, set to False, "", "".
                        Dim client_version As Int32 = CType(objectArray(2 + objectArrayOffset), Object())(0)
                        Dim datacount As Int32 = 9
                        If client_version >= 6 Then datacount = 12 ' add DotnetBuildMode, ContainerName, VMName  - these are not used for OAS versions < v17py
                        Dim tmp(datacount - 1) As Object
                        tmp(0) = GetVersion()
                        tmp(1) = True
                        tmp(2) = GetLicenseString()
                        tmp(3) = GetMaintenanceExpirationString()
                        tmp(4) = True
                        tmp(5) = WinOS
                        tmp(6) = LinuxOS
                        tmp(7) = System.Reflection.Assembly.GetEntryAssembly.GetName().Version.ToString
                        tmp(8) = AppDomain.CurrentDomain.BaseDirectory
                        If client_version >= 6 Then
                            tmp(9) = False
                            tmp(10) = ""
                            tmp(11) = ""
                        End If
                        Return tmp
                    End If

                ' The reply is always runtime True, stopped False and the current licence string.
                ' The object form is a fixed three-element array.
                Case "InRuntimeStoppedAndLicenseString", "379"

                    If UseProtobuf = True Then
                        Dim tmpResponse As New Runtime_Stopped_License
                        tmpResponse.Runtime = True
                        tmpResponse.Stopped = False
                        tmpResponse.LicenseString = GetLicenseString()
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Runtime_Stopped_License)(TmpStream, tmpResponse)
                        Return TmpStream.ToArray
                    Else
                        ' The client version is read but does not change this reply. Reading it
                        ' still needs the argument array to exist, or the catch returns Nothing.
                        Dim client_version As Int32 = CType(objectArray(2 + objectArrayOffset), Object())(0)
                        Dim tmp(2) As Object
                        tmp(0) = True
                        tmp(1) = False
                        tmp(2) = GetLicenseString()
                        Return tmp
                    End If

                ' The protobuf reply is the licence string serialized on its own. The object form
                ' wraps it in a one-element array.
                Case "GetLicenseString", "344"

                    If UseProtobuf = True Then
                        Dim tmpResponse As String = GetLicenseString()
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of String)(TmpStream, tmpResponse)
                        Return TmpStream.ToArray
                    Else
                        Dim client_version As Int32 = CType(objectArray(2 + objectArrayOffset), Object())(0)
                        Return New Object() {GetLicenseString()}
                    End If

                ' Both forms call SecureConfigValues, which turns exceptions into an error result
                ' of the matching shape instead of throwing.
                Case "SecureConfigValues", "65"


                    If UseProtobuf = True Then
                        ' FromConfigApp comes from the client in the protobuf form. The object
                        ' form below always passes True for it and False for UseProtobuf.
                        Dim tmp As Config_Values = ProtoBuf.Serializer.Deserialize(Of Config_Values)(New MemoryStream(ProtobufData))
                        Dim tmpResult As Config_Values_Result = SecureConfigValues(tmp.UserName, tmp.EncryptedPassword,
                                                                                   tmp.ConfigType, tmp.PackedValueFromRequest,
                                                                                   tmp.ConvertPropertiesVersion, tmp.FromConfigApp, True)
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Config_Values_Result)(TmpStream, tmpResult)
                        Return TmpStream.ToArray

                    Else

                        Dim tmp As Object() = objectArray(2 + objectArrayOffset)
                        Dim client_version As Int32 = tmp(0)

                        Dim UserName As String
                        Dim EncryptedPassword As String
                        Dim ConfigType As String
                        Dim PackedValueFromRequest() As Byte
                        ' ConvertPropertiesVersion defaults to 1 when the client sends only five
                        ' elements, so older five-element requests still work.
                        Dim ConvertPropertiesVersion As Integer = 1
                        UserName = tmp(1)
                        EncryptedPassword = tmp(2)
                        ConfigType = tmp(3)
                        PackedValueFromRequest = tmp(4)
                        If tmp.GetLength(0) > 5 Then
                            ConvertPropertiesVersion = tmp(5)
                        End If

                        ' The error result in the object path is a String array. VB array
                        ' covariance lets it cast to Object() here, just like a normal result.
                        Return CType(SecureConfigValues(UserName, EncryptedPassword, ConfigType, PackedValueFromRequest, ConvertPropertiesVersion, True, False), Object())

                    End If

                ' Rescans the licence and returns Nothing in both forms, so the caller gets no
                ' status back.
                Case "ReScanLicense", "358"

                    If UseProtobuf = True Then
                        ReScanLicense()
                        Return Nothing
                    Else
                        Dim client_version As Int32 = CType(objectArray(2 + objectArrayOffset), Object())(0)
                        ReScanLicense()
                        Return Nothing
                    End If

                ' The Boolean from GetFullyLicensed is serialized alone for protobuf, or wrapped
                ' in a one-element array otherwise.
                Case "GetFullyLicensed", "359"

                    If UseProtobuf = True Then
                        Dim tmpResponse As Boolean = GetFullyLicensed()
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Boolean)(TmpStream, tmpResponse)
                        Return TmpStream.ToArray
                    Else
                        Dim tmp As Object() = objectArray(2 + objectArrayOffset)
                        Dim client_version As Int32 = tmp(0)
                        Return New Object() {GetFullyLicensed()}
                    End If

                ' This case and the next two read only objectArray, so they run the same way even
                ' when UseProtobuf is True.
                Case "SecureGetOPCSystemsObject", "371"

                    Dim tmp As Object() = objectArray(2 + objectArrayOffset)
                    Dim client_version As Int32 = tmp(0)

                    Dim UserName As String
                    Dim EncryptedPassword As String
                    Dim ConfigType As String
                    Dim ConvertPropertiesVersion As Integer = 1
                    UserName = tmp(1)
                    EncryptedPassword = tmp(2)
                    ConfigType = tmp(3)
                    ' ConvertPropertiesVersion is optional as a fifth element and defaults to 1
                    ' when absent.
                    If tmp.GetLength(0) > 4 Then
                        ConvertPropertiesVersion = tmp(4)
                    End If
                    ' The result is returned as it comes, with no array wrapping.
                    Return SecureGetOPCSystemsObject(UserName, EncryptedPassword, ConfigType, ConvertPropertiesVersion)

                ' SystemName is element 1, and an optional third element overrides the default
                ' ConvertPropertiesVersion of 1.
                Case "GetOPCSystemsObject", "372"

                    Dim tmp As Object() = objectArray(2 + objectArrayOffset)
                    Dim client_version As Int32 = tmp(0)

                    Dim SystemName As String
                    Dim ConvertPropertiesVersion As Integer = 1
                    SystemName = tmp(1)
                    If tmp.GetLength(0) > 2 Then
                        ConvertPropertiesVersion = tmp(2)
                    End If
                    ' Unlike the Secure variant, this result is wrapped in a one-element Object
                    ' array.
                    Return New Object() {GetOPCSystemsObject(SystemName, ConvertPropertiesVersion)}

                ' Needs all five elements: version, system name, properties, config type and
                ' config object, in that order. A shorter array throws and returns Nothing.
                Case "SecureSetOPCSystemsObject", "374"

                    Dim tmp As Object() = objectArray(2 + objectArrayOffset)
                    Dim client_version As Int32 = tmp(0)
                    Dim SystemName As String = tmp(1)
                    Dim Properties As String = tmp(2)
                    Dim ConfigType As String = tmp(3)
                    Dim ConfigObject As Object = tmp(4)
                    Return SecureSetOPCSystemsObject(SystemName, Properties, ConfigType, ConfigObject)

                ' ******************************************** Begin new code at V3 for getting errors *********************************************

                Case "SecureGetServiceStatusAndErrorStatus", "323"

                    ' GetServiceStatusAndErrorStatus is given UseProtobuf and returns either a
                    ' typed result for serialization or an array for the object form.
                    If UseProtobuf = True Then
                        Dim tmpResponse As Service_Status_And_Error_Status = GetServiceStatusAndErrorStatus(UseProtobuf)
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Service_Status_And_Error_Status)(TmpStream, tmpResponse)
                        Return TmpStream.ToArray
                    Else
                        Dim tmp As Object() = objectArray(2 + objectArrayOffset)
                        Dim client_version As Int32 = tmp(0)
                        ' The object path casts the result to Object(), so that function must
                        ' return an array when UseProtobuf is False.
                        Return CType(GetServiceStatusAndErrorStatus(UseProtobuf), Object())
                    End If

                ' Both forms pass credentials, system type, group and category. Protobuf takes the
                ' version from the request message, and the object form passes element 0 as the
                ' version.
                Case "SecureGetServiceErrors", "329"

                    If UseProtobuf = True Then
                        Dim tmpresponse As Get_System_Errors = ProtoBuf.Serializer.Deserialize(Of Get_System_Errors)(New MemoryStream(ProtobufData))
                        Dim tmpResult As System_Errors_Result = GetServiceErrors(tmpresponse.UserName, tmpresponse.EncryptedPassword, tmpresponse.SystemType,
                                                                                 tmpresponse.Group, tmpresponse.Category, tmpresponse.Version, True)
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of System_Errors_Result)(TmpStream, tmpResult)
                        Return TmpStream.ToArray
                    Else
                        Dim tmp As Object() = objectArray(2 + objectArrayOffset)
                        Dim client_version As Int32 = tmp(0)
                        Dim UserName As String = tmp(1)
                        Dim EncryptedPassword As String = tmp(2)
                        Dim SystemType As String = tmp(3)
                        Dim Group As String = tmp(4)
                        Dim Category As String = tmp(5)
                        Return CType(GetServiceErrors(UserName, EncryptedPassword, SystemType, Group, Category, client_version, False), Object())
                    End If

                Case "LicenseInfo02", "312"    ' Not used by Console/Dash - only used by Config/Manager (V3 and higher). Otherwise fallback to v2 for UserLicense objects
                    ' overloaded by request object batch set
                    ' Supported in V9
                    If UseProtobuf = True Then
                        ' There is only a protobuf form. A non-protobuf request skips the If and
                        ' reaches the final Return Nothing.
                        Dim tmpResponse As Set_With_OAS_Values = ProtoBuf.Serializer.Deserialize(Of Set_With_OAS_Values)(New MemoryStream(ProtobufData))
                        ' Each OASValue is unwrapped with GetValue into a parallel plain-object
                        ' array. An empty OASValues gives a zero-length array, because the upper
                        ' bound is -1.
                        Dim tmpObj(tmpResponse.OASValues.Length - 1) As Object
                        For i As Int32 = 0 To tmpResponse.OASValues.Length - 1
                            tmpObj(i) = tmpResponse.OASValues(i).GetValue
                        Next
                        ' The string-array result from localSetLicenseInfo2 is serialized
                        ' unchanged.
                        Dim tmpResult As String() = localSetLicenseInfo2(tmpResponse.UserName, tmpResponse.EncryptedPassword, tmpObj)
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of String())(TmpStream, tmpResult)
                        Return TmpStream.ToArray
                    End If

                Case "MaintenanceUpdate", "20"
                    If UseProtobuf = True Then
                        Dim tmp As Maintenance_Update = ProtoBuf.Serializer.Deserialize(Of Maintenance_Update)(New MemoryStream(ProtobufData))
                        ' The request fields are packed into a five-element array in the fixed
                        ' order Version, AuthCode, Month, Day, Year, which is the argument order
                        ' localMaintenanceUpdate receives.
                        Dim obj() As Object = New Object(4) {}
                        obj(0) = tmp.Version
                        obj(1) = tmp.AuthCode
                        obj(2) = tmp.Month
                        obj(3) = tmp.Day
                        obj(4) = tmp.Year
                        Dim tmpResult() As String = localMaintenanceUpdate(tmp.UserName, tmp.EncryptedPassword, obj)
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of String())(TmpStream, tmpResult)
                        Return TmpStream.ToArray
                    Else
                        ' LicenseCode, KillLicense, Stopped and Started, like MaintenanceUpdate,
                        ' answer only protobuf requests and return Nothing in the object form.
                        Return Nothing
                    End If

                Case "LicenseCode", "19"
                    If UseProtobuf = True Then
                        ' RawLicenseCode takes no request data. The protobuf body is ignored and
                        ' only its reply is serialized.
                        Dim tmpResult As String = RawLicenseCode()
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of String)(TmpStream, tmpResult)
                        Return TmpStream.ToArray
                    Else
                        Return Nothing
                    End If

                Case "KillLicense", "313"
                    If UseProtobuf = True Then
                        ' Only the user name and encrypted password are taken from the request and
                        ' passed to localKillLicense.
                        Dim tmpResponse As Ver_User_Pass = ProtoBuf.Serializer.Deserialize(Of Ver_User_Pass)(New MemoryStream(ProtobufData))
                        Dim tmpResult As String() = localKillLicense(tmpResponse.UserName, tmpResponse.EncryptedPassword)
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of String())(TmpStream, tmpResult)
                        Return TmpStream.ToArray
                    Else
                        Return Nothing
                    End If

                ' Stopped always replies False and Started always replies True, because this code
                ' serves the running host.
                Case "Stopped", "309"
                    If UseProtobuf = True Then
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Boolean)(TmpStream, False)
                        Return TmpStream.ToArray
                    Else
                        Return Nothing
                    End If

                Case "Started", "310"
                    If UseProtobuf = True Then
                        Dim TmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Boolean)(TmpStream, True)   ' this function is only called in the runtime - returns true
                        Return TmpStream.ToArray
                    Else
                        Return Nothing
                    End If

                ' This case uses the executing assembly, meaning the one holding this module,
                ' while the version replies above use the entry assembly. The reply is ("Success",
                ' version) or ("Error", message).
                Case "GetAssemblyVersion", "301" ' added after 3.0
                    If UseProtobuf = True Then
                        Dim tmpResponse(1) As String
                        tmpResponse(0) = "Success"
                        ' This inner Try keeps a failure inside the two-element reply instead of
                        ' letting the outer catch return Nothing.
                        Try
                            tmpResponse(1) = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString
                        Catch ex As Exception
                            tmpResponse(0) = "Error"
                            tmpResponse(1) = ex.Message
                        End Try
                        Dim tmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of String())(tmpStream, tmpResponse)
                        Return tmpStream.ToArray
                    End If

                Case "GetNumberOfTagsAllowed", "302" ' added after 3.0
                    If UseProtobuf = True Then
                        Dim val As Int32 = RestrictedNumberOfTags
                        ' Zero in RestrictedNumberOfTags is sent as 1000000, so the client always
                        ' gets a positive count.
                        If val = 0 Then val = 1000000
                        Dim tmpStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Int32)(tmpStream, val)
                        Return tmpStream.ToArray
                    End If

            End Select

        Catch ex As Exception

        End Try

        ' Reached after a caught exception, after a case with no return for the given transport,
        ' or when no case matches the command.
        Return Nothing

    End Function

    ' The following functions are explicitly declared in the interface (call LicenseHost directly using the LicenseHost.dll assembly)
    Friend Function SecureConfigValues(SecUserName As String, SecPasswordEncrypted As String, ConfigType As String, PackedValueFromRequest() As Byte,
                             ConvertPropertiesVersion As Int32, FromConfigApp As Boolean, UseProtobuf As Boolean) As Object

        ' Wraps localConfigValues so that callers receive an error result in the protocol's shape
        ' instead of an exception.
        Try
            Return localConfigValues(SecUserName, SecPasswordEncrypted, ConfigType, PackedValueFromRequest, ConvertPropertiesVersion, FromConfigApp, UseProtobuf)
        Catch ex As Exception
            ' The error shape follows UseProtobuf: a Config_Values_Result with ErrorString set, or
            ' a two-element String array whose first element is "Error".
            If UseProtobuf = True Then
                Dim tmp As New Config_Values_Result
                tmp.ErrorString = "Error Getting Value"
                Return tmp
            Else
                Return New String() {"Error", "Error Getting Value"}
            End If
        End Try

    End Function

End Module
