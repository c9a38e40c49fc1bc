Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports System.Security.Principal
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NLog
Imports FENREVEL_DriverLibrary
Imports FENREVELRuntimeConfiguration
Imports FENREVELServiceApi
Imports ToolboxVB
Imports File = System.IO.File

Partial Module ModuleCommon

    ''' <summary>
    ''' Answers a configuration request in one of two wire forms. With UseProtobuf the request bytes
    ''' are a Config_Sub_Values message and the reply is a Config_Values_Result; otherwise the bytes
    ''' are unpacked by ClassByteConvert.FromByte into an object array and the reply is a
    ''' two-element array of status and payload. The method name picks the action and ConfigType the
    ''' area. A combination that no branch handles falls through to "Request Name Not Found", and an
    ''' exception becomes an error reply instead of propagating.
    ''' </summary>
    Private Function localConfigValues(SecUserName As String, SecPasswordEncrypted As String, ConfigType As String, PackedValueFromRequest() As Byte, ConvertPropertiesVersion As Integer, FromConfigApp As Boolean, UseProtobuf As Boolean) As Object
        ' Legacy reply: element 0 holds "Success" or "Error", element 1 holds the payload or the
        ' error text.
        Dim Response(1) As Object
        ' Used only on the protobuf path; Success is set True only by branches that produced a
        ' payload, and failures fill ErrorString instead.
        Dim PackedValueFromResponse As Config_Values_Result
        Try
            Dim ValuesArray() As Object
            Dim sv As Config_Sub_Values
            Dim ConfigVersion As Integer
            Dim MethodName As String

            If UseProtobuf = True Then
                PackedValueFromResponse = New Config_Values_Result
                ' The message carries the version, the method name and a nested
                ' PackedValueFromRequest that holds the arguments of that method.
                sv = ProtoBuf.Serializer.Deserialize(Of Config_Sub_Values)(New MemoryStream(PackedValueFromRequest))
                ConfigVersion = sv.Version
                MethodName = sv.MethodName
            Else
                ' Legacy layout: index 0 is the version, index 1 the method name, and the method's
                ' own arguments start at index 2.
                ValuesArray = ClassByteConvert.FromByte(PackedValueFromRequest)
                ConfigVersion = CInt(ValuesArray(0))
                MethodName = CStr(ValuesArray(1))
            End If

            Select Case MethodName
                Case "GetTreeViewNames"
                    ' Set ahead of the work; error branches overwrite element 0, and the protobuf
                    ' branches never read the array.
                    Response(0) = "Success"

                    Select Case ConfigType
                        Case "System Errors"
                            If UseProtobuf = True Then
                                ' The nested bytes carry the system type, group and category
                                ' filter. The final True asks GetServiceErrors for a
                                ' System_Errors_Result, which is serialized again to become the
                                ' reply's payload.
                                Dim ErrorsRequest As Config_Values_System_Errors = ProtoBuf.Serializer.Deserialize(Of Config_Values_System_Errors)(New MemoryStream(sv.PackedValueFromRequest))
                                Dim ErrorsResult As System_Errors_Result = CType(GetServiceErrors(SecUserName, SecPasswordEncrypted, ErrorsRequest.SystemType, ErrorsRequest.Group, ErrorsRequest.Category, 1, True), System_Errors_Result)
                                If ErrorsResult.Success = True Then
                                    Dim ms As New MemoryStream
                                    ProtoBuf.Serializer.Serialize(Of System_Errors_Result)(ms, ErrorsResult)
                                    PackedValueFromResponse.PackedValueFromResponse = ms.ToArray
                                    PackedValueFromResponse.Success = True
                                Else
                                    PackedValueFromResponse.ErrorString = ErrorsResult.ErrorString
                                End If
                                Return PackedValueFromResponse
                            Else
                                ' Legacy arguments sit at indexes 2 to 4, and GetServiceErrors'
                                ' own reply is passed back unchanged.
                                Dim SystemType As String = CType(ValuesArray(2), String)
                                Dim Group As String = CType(ValuesArray(3), String)
                                Dim Category As String = CType(ValuesArray(4), String)
                                Return GetServiceErrors(SecUserName, SecPasswordEncrypted, SystemType, Group, Category, 1, False)
                            End If
                        Case Else
                            If UseProtobuf = True Then
                                PackedValueFromResponse.ErrorString = "Config Type " & ConfigType & " is not valid."
                                Return PackedValueFromResponse
                            Else
                                Response(0) = "Error"
                                Response(1) = "Config Type " & ConfigType & " is not valid."
                                Return Response
                            End If
                    End Select

                Case "GetDefaultProperties"
                    Response(0) = "Success"
                    Dim Props As New ClassOASProperties
                    Dim pl As New List(Of ClassProperty)

                    ' Only "License" has defaults; any other ConfigType leaves pl empty, so the
                    ' reply still reports success but carries an empty property list.
                    Select Case ConfigType
                        Case "License"
                            pl = Props.GetDefaultLicenseConfig
                    End Select

                    If UseProtobuf = True Then
                        ' With the protobuf flag the converter returns an OAS_Property array,
                        ' which is serialized as the payload; ConvertPropertiesVersion is passed
                        ' through so the converter can shape the output for that client version.
                        Dim ArrayOfValues() As OAS_Property = CType(Props.ConvertPropertiesToArray(pl, ConvertPropertiesVersion, True), OAS_Property())
                        Dim ms As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of OAS_Property())(ms, ArrayOfValues)
                        PackedValueFromResponse.PackedValueFromResponse = ms.ToArray
                        PackedValueFromResponse.Success = True
                        Return PackedValueFromResponse
                    Else
                        Response(1) = Props.ConvertPropertiesToArray(pl, ConvertPropertiesVersion, False)
                        Return Response
                    End If

                Case "GetProperties"
                    Response(0) = "Success"

                    Select Case ConfigType
                        Case "License"
                            If UseProtobuf = True Then
                                ' The reply is an object array: when element 0 equals "Success",
                                ' element 1 is the OAS_Property array that gets serialized;
                                ' otherwise element 1 is the error text.
                                Dim lvr As Object() = CType(SecureGetLicenseValues(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, True), Object())
                                If lvr(0) = "Success" Then
                                    Dim vals As OAS_Property() = CType(lvr(1), OAS_Property())
                                    Dim ms As New MemoryStream
                                    ProtoBuf.Serializer.Serialize(Of OAS_Property())(ms, vals)
                                    PackedValueFromResponse.PackedValueFromResponse = ms.ToArray
                                    PackedValueFromResponse.Success = True
                                Else
                                    PackedValueFromResponse.ErrorString = CStr(lvr(1))
                                End If
                                Return PackedValueFromResponse
                            Else
                                ' Legacy requests get the license values reply exactly as
                                ' SecureGetLicenseValues builds it.
                                Return SecureGetLicenseValues(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, False)
                            End If
                    End Select

                    ' Config types other than License arrive here. In legacy form an empty name at
                    ' index 2 is reported as an error; any other name, and every protobuf request,
                    ' continues to the not-found reply below.
                    If UseProtobuf = False Then
                        Select Case CType(ValuesArray(2), String)
                            Case ""
                                Response(0) = "Error"
                                Response(1) = "Name is blank"
                                Return Response
                        End Select
                    End If
            End Select

            ' Reached by unknown method names and by GetProperties for any config type other than
            ' License.
            If UseProtobuf = True Then
                PackedValueFromResponse.ErrorString = "Request Name Not Found"
                Return PackedValueFromResponse
            Else
                Response(0) = "Error"
                Response(1) = "Request Name Not Found"
                Return Response
            End If
        Catch ex As Exception
            ' PackedValueFromResponse is created before the first deserialization, so on the
            ' protobuf path it already exists when a malformed request throws.
            If UseProtobuf = True Then
                PackedValueFromResponse.ErrorString = ex.Message
                Return PackedValueFromResponse
            Else
                Response(0) = "Error"
                Response(1) = ex.Message
                Return Response
            End If
        End Try

    End Function

End Module
