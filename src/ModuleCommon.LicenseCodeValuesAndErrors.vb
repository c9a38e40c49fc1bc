' Builds a license code tied to this machine and session, lets an authorised user kill the active
' license, reports license details, and serves the per-system error tables to clients.
' RawLicenseCode is the shared core: the kill paths in GetOPCSystemsObject,
' SecureGetOPCSystemsObject and localKillLicense prefix it with the date and scramble it again,
' and SecureGetLicenseValues shows it as is. Each kill path checks ValidUserID and FullyLicensed
' first, builds the code, then calls DisableLicense, blanks LicenseKey, moves LicenseDemoDate into
' the past and saves the license file. The three error hashtables are shared state.
' GetServiceErrors reads them and the ClearSystemErrors request empties them, and both take the
' locks in the same order: errors, counts, group counts.
Option Strict Off
Option Explicit On

Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Management
Imports System.Text
Imports System.Security.AccessControl
Imports OAS_DriverLibrary
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.IO


Partial Module ModuleCommon


    ''' <summary>
    ''' Demo expiry moment. The demo report counts whole days until it, and every kill path sets it
    ''' a thousand years before now so that it lies in the past.
    ''' </summary>
    Public LicenseDemoDate As DateTime
    ''' <summary>
    ''' Written into the plain prefix of the license code with format 0000, so 12 becomes 0012.
    ''' Values above 9999 print all their digits and lengthen the prefix.
    ''' </summary>
    Friend OPCSystemsVersionNumber As Integer

#Region "bad License"

#End Region

    ''' <summary>
    ''' Nested tables keyed by system type, then group, then category, ending in ClassSystemError
    ''' entries, as GetServiceErrors reads them. Lock its SyncRoot before the SyncRoots of the two
    ''' count tables, in the order both users in this module follow.
    ''' </summary>
    Friend m_SystemErrors As Hashtable
    ''' <summary>
    ''' Error count per system type. GetServiceErrors flags a type as in error when its count
    ''' converts to more than zero, and a missing key converts to zero.
    ''' </summary>
    Friend m_SystemErrorCounts As Hashtable
    ''' <summary>
    ''' Per system type, a hashtable from group name to error count, used to flag groups when a
    ''' client asks for one type without naming a group.
    ''' </summary>
    Friend m_SystemGroupErrorCounts As Hashtable

    ''' <summary>
    ''' Cleared when a client reads the top-level list of system types in GetServiceErrors.
    ''' </summary>
    Friend SystemErrorHasOccurredAndNotRead As Boolean

    ''' <summary>
    ''' Returns a bare object: the license code, the scrambled kill code, a message string on
    ''' refusal, or Nothing for an unknown name or any exception. A refusal and a kill code are both
    ''' strings, so callers can tell them apart only by the text.
    ''' </summary>
    Friend Function GetOPCSystemsObject(ByVal ObjectName As String, ConvertPropertiesVersion As Integer) As Object
        Try

            Select Case ObjectName
                Case "LicenseCode"
                    Return RawLicenseCode()
                Case "KillLicense"
                    ' An empty user name and password are passed, so this succeeds only if
                    ' ValidUserID accepts them for the KillLicense right.
                    If Not ValidUserID("", "", "KillLicense") Then

                        Return "Invalid Security Access to Kill License"
                    End If
                    If Not FullyLicensed Then
                        Return "Not Licensed"
                    End If

                    Dim CurrentLicenseCode As String

                    CurrentLicenseCode = RawLicenseCode()

                    ' Drops the "A" marker, as the two other kill paths do.
                    CurrentLicenseCode = CurrentLicenseCode.Remove(0, 1)
                    ' Prefixes the local date as a four-digit year and a two-digit month and day,
                    ' so month 3 gives 03 and the prefix is always eight characters, then
                    ' scrambles the whole string.
                    CurrentLicenseCode = System.DateTime.Now.Year.ToString("0000") & System.DateTime.Now.Month.ToString("00") & System.DateTime.Now.Day.ToString("00") & CurrentLicenseCode
                    CurrentLicenseCode = ScrambleCode(CurrentLicenseCode)

                    ' The kill code is computed before the license is disabled, so it reflects the
                    ' license being given up. After this the key is blank, the demo date lies in
                    ' the past, and the file is saved in that state.
                    DisableLicense()
                    LicenseKey = ""
                    LicenseDemoDate = System.DateTime.Now.AddYears(-1000)
                    SaveLicenseFile(False, True)
                    LicenseString = "License was Killed"
                    Return CurrentLicenseCode


                Case Else
                    ' Unknown names give Nothing rather than an error text.
                    Return Nothing
            End Select
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a two-element array: index 0 holds Success or Error, and index 1 holds the value or
    ''' the error text. Any exception escaping the cases below collapses to the generic Error
    ''' obtaining value reply.
    ''' </summary>
    Friend Function SecureGetOPCSystemsObject(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ObjectName As String, ConvertPropertiesVersion As Integer) As Object()
        Dim ReturnValue(1) As Object
        Try


            Select Case ObjectName
                ' Stopped and Started need no credentials and return fixed flags.
                Case "Stopped"

                    ReturnValue(0) = "Success"
                    ReturnValue(1) = False
                    Return ReturnValue
                Case "Started"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = True
                    Return ReturnValue
                Case "ClearSystemErrors"

                    ' Clearing errors requires the DeleteAlarms right.
                    If Not ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAlarms") Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access to Delete Alarms"
                        Return ReturnValue
                    End If

                    ' Locks are taken in the same order as in GetServiceErrors, so the two paths
                    ' cannot each hold one lock while waiting for the other.
                    SyncLock m_SystemErrors.SyncRoot
                        SyncLock m_SystemErrorCounts.SyncRoot

                            SyncLock m_SystemGroupErrorCounts.SyncRoot
                                m_SystemErrors.Clear()
                                m_SystemErrorCounts.Clear()
                                m_SystemGroupErrorCounts.Clear()
                                SystemErrorExists = False
                            End SyncLock

                        End SyncLock
                    End SyncLock

                    ' Index 1 stays Nothing on success.
                    ReturnValue(0) = "Success"
                    Return ReturnValue

                Case "KillLicense"

                    If Not ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense") Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access Killing License"
                        Return ReturnValue
                    End If
                    If Not FullyLicensed Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Not Licensed"
                        Return ReturnValue
                    End If

                    Dim CurrentLicenseCode As String

                    ' Same steps and order as the unauthenticated KillLicense case in
                    ' GetOPCSystemsObject.
                    CurrentLicenseCode = RawLicenseCode()

                    CurrentLicenseCode = CurrentLicenseCode.Remove(0, 1)

                    CurrentLicenseCode = System.DateTime.Now.Year.ToString("0000") & System.DateTime.Now.Month.ToString("00") & System.DateTime.Now.Day.ToString("00") & CurrentLicenseCode

                    CurrentLicenseCode = ScrambleCode(CurrentLicenseCode)


                    DisableLicense()

                    LicenseKey = ""
                    LicenseDemoDate = System.DateTime.Now.AddYears(-1000)
                    SaveLicenseFile(False, True)
                    LicenseString = "License was Killed"

                    ReturnValue(0) = "Success"
                    ReturnValue(1) = CurrentLicenseCode
                    Return ReturnValue
                Case "GetAssemblyVersion"
                    ReturnValue(0) = "Success"
                    Try
                        ' Get assembly version
                        Dim oVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
                        ReturnValue(1) = oVersion.ToString()


                    Catch ex As Exception
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = ex.Message
                    End Try
                    Return ReturnValue
                Case "GetNumberOfTagsAllowed"
                    ' Success is set first and is overwritten only if reading the limit throws.
                    ReturnValue(0) = "Success"
                    Try
                        ' Zero means no tag limit and is reported as 1,000,000, so clients always
                        ' receive a number.
                        Dim NumTags As Integer = RestrictedNumberOfTags
                        If NumTags = 0 Then
                            NumTags = 1000000
                        End If
                        ReturnValue(1) = NumTags


                    Catch ex As Exception
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = ex.Message
                    End Try
                    Return ReturnValue
                Case Else
                    ReturnValue(0) = "Error"
                    ' A blank name gets its own message, which separates a missing parameter from
                    ' an unknown one.
                    If ObjectName = "" Then
                        ReturnValue(1) = "Parameter Name was blank for Get OPC Systems Object"
                    Else
                        ReturnValue(1) = "Invalid Parameter Name " & ObjectName & " for Get OPC Systems Object"
                    End If

                    Return ReturnValue
            End Select
        Catch ex As Exception
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error obtaining value"
            Return ReturnValue
        End Try

    End Function


    ''' <summary>
    ''' Runs the same checks and steps as the KillLicense request in SecureGetOPCSystemsObject but
    ''' returns strings only. There is no Try here, so exceptions from the calls below reach the
    ''' caller.
    ''' </summary>
    Private Function localKillLicense(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As String()
        Dim ReturnValue(1) As String
        If Not ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense") Then
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Invalid Security Access Killing License"
            Return ReturnValue
        End If
        If Not FullyLicensed Then
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Not Licensed"
            Return ReturnValue
        End If

        Dim CurrentLicenseCode As String

        CurrentLicenseCode = RawLicenseCode()

        CurrentLicenseCode = CurrentLicenseCode.Remove(0, 1)

        CurrentLicenseCode = System.DateTime.Now.Year.ToString("0000") & System.DateTime.Now.Month.ToString("00") & System.DateTime.Now.Day.ToString("00") & CurrentLicenseCode

        CurrentLicenseCode = ScrambleCode(CurrentLicenseCode)


        DisableLicense()

        LicenseKey = ""
        LicenseDemoDate = System.DateTime.Now.AddYears(-1000)
        SaveLicenseFile(False, True)
        LicenseString = "License was Killed"

        ReturnValue(0) = "Success"
        ReturnValue(1) = CurrentLicenseCode
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Builds the license code: a plain prefix of A, the version in four digits and 1, followed by
    ''' one scrambled payload. The payload is a run of length-prefixed fields: license serial
    ''' number, scrambled motherboard serial, two more scrambled fields, the drive identifiers, the
    ''' session GUID and the UTC tick count. Failures while reading or scrambling hardware data
    ''' return an error text instead of a code, so callers get a string either way.
    ''' </summary>
    Private Function RawLicenseCode() As String
        Dim MotherboardSerialNumber As String = ""

        Try

            ' Any exception while reading the serial number turns the whole result into an error
            ' message.
            MotherboardSerialNumber = GetMotherBoardSerialNumber(True)

        Catch ex As Exception
            Return "Error obtaining Hardware Check 2."
        End Try

        Dim ScrambledMotherboardSerialNumber As String = ""
        Try
            ScrambledMotherboardSerialNumber = ScrambleCode(MotherboardSerialNumber)
        Catch ex As Exception
            Return "Error processing CPU ID 1.  " & ex.Message
        End Try

        Dim CPUINFO As String = ""
        Dim ScrambledCPUINFO As String = ""
        Try
            ScrambledCPUINFO = ScrambleCode(CPUINFO)
        Catch ex As Exception
            Return "Error processing CPU ID 2.  " & ex.Message
        End Try


        Dim winInfo As String = ""
        Dim ScrambledwinInfo As String = ""

        Try
            ScrambledwinInfo = ScrambleCode(winInfo)
        Catch ex As Exception
            Return "Error processing CPU ID 3.  " & ex.Message
        End Try

        ' Drive identifiers are gathered only on Windows. Elsewhere the array stays empty, the
        ' count field is zero and no entries follow.
        Dim idArray() As UInteger = {}
        If WinOS Then
            idArray = identifierForDrives()
        End If
        Dim idArrayLength As Integer = idArray.GetLength(0)


        ' With version 12, the plain prefix reads A00121 before the scrambled payload is appended.
        Dim CheckingString As String = "A"
        CheckingString &= OPCSystemsVersionNumber.ToString("0000")
        CheckingString &= "1"

        ' Each field is preceded by its length from ConvertInt32ToHex2, so a reader can split the
        ' payload after unscrambling without separators.
        Dim ScrambledString As String = ConvertInt32ToHex2(LicenseSerialNumber.Length)
        ScrambledString &= LicenseSerialNumber

        ScrambledString &= ConvertInt32ToHex2(ScrambledMotherboardSerialNumber.Length)
        ScrambledString &= ScrambledMotherboardSerialNumber
        ScrambledString &= ConvertInt32ToHex2(ScrambledCPUINFO.Length)
        ScrambledString &= ScrambledCPUINFO
        ScrambledString &= ConvertInt32ToHex2(ScrambledwinInfo.Length)
        ScrambledString &= ScrambledwinInfo
        ScrambledString &= ConvertInt32ToHex2(idArrayLength)
        Dim t As Integer
        ' Each identifier is written as hex with its own length from ConvertInt32ToHex1, because
        ' the hex text of a UInteger varies in length.
        For t = 0 To idArrayLength - 1
            Dim scratchstring As String
            scratchstring = ConvertUInt32ToHex(idArray(t))
            ScrambledString &= ConvertInt32ToHex1(scratchstring.Length)
            ScrambledString &= scratchstring
        Next

        ' The session GUID is created once per process and reused afterwards, so every code
        ' produced in one run carries the same GUID.
        If SessionGUIDForLicenseCode = "" Then
            Dim b(15) As Byte
            ' Sixteen random bytes form the Guid, and its text is passed through
            ' ExtractCharsAndDigits and upper-cased.
            Dim Gen As New RNGCryptoServiceProvider
            Gen.GetBytes(b)

            Dim l As New Guid(b)
            SessionGUIDForLicenseCode = ExtractCharsAndDigits(l.ToString).ToUpper
            Dim DTX As DateTime = DateTime.UtcNow

            ' The GUID is packed together with the value 1 and the UTC creation time before being
            ' written out.
            Dim SessionByte() As Byte = ClassByteConvert.ToByte(1, DTX, SessionGUIDForLicenseCode)

            Try
                ' Written as session.guid in the application base directory by BinaryFormatter
                ' with TypeOnlyBinder, and FileMode.Create replaces any earlier file. Failures are
                ' ignored, so the code is still returned.
                Dim path As String = System.AppDomain.CurrentDomain.BaseDirectory
                Dim stream As FileStream = New FileStream(path & "session.guid", FileMode.Create)
                Dim binary As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                binary.Binder = TypeOnlyBinder.Default
                binary.Serialize(stream, SessionByte)
                stream.Close()
            Catch ex As Exception

            End Try

        End If

        ScrambledString &= ConvertInt32ToHex2(SessionGUIDForLicenseCode.Length)
        ScrambledString &= SessionGUIDForLicenseCode


        ' The UTC ticks in hex make each call produce a different code, even on the same hardware
        ' in the same session.
        Dim DTS As DateTime = DateTime.UtcNow
        Dim DateTimeWhenScrambling As String = ConvertInt64ToHex(DTS.Ticks)
        ScrambledString &= ConvertInt32ToHex2(DateTimeWhenScrambling.Length)
        ScrambledString &= DateTimeWhenScrambling
        ' A trailing 1 closes the payload before the whole payload is scrambled once more.
        ScrambledString &= "1"
        CheckingString &= ScrambleCode(ScrambledString)


        Return CheckingString
    End Function


    ''' <summary>
    ''' Shown in the license report as a number of containers.
    ''' </summary>
    Friend NumberOfContainers As Integer
    ''' <summary>
    ''' A value of 1 is reported as networking disabled, and any other value as enabled.
    ''' </summary>
    Friend RestrictedNumberOfClients As Integer

    ''' <summary>
    ''' Per-product flags. SecureGetLicenseValues files each product under the enabled or disabled
    ''' list according to its flag.
    ''' </summary>
    Public AlarmNET_License As Boolean
    Public TrendNET_License As Boolean
    Public DataLog_License As Boolean
    Public Report_License As Boolean
    Public WinFormHMI_License As Boolean
    Public WebHMI_License As Boolean

    Public UIEngine_License As Boolean
    Public DataRoute_License As Boolean
    Public Recipe_License As Boolean
    Public WebAlarm_License As Boolean
    Public WebTrend_License As Boolean
    Public OPCClient_License As Boolean
    Public NETDataConnector_License As Boolean
    Public WPFHMI_License As Boolean
    Public Excel_License As Boolean

    Public Modbus_License As Boolean
    Public ABLogix_License As Boolean
    Public ABClassic_License As Boolean
    Public Siemens_License As Boolean
    Public MQTT_License As Boolean
    Public Kafka_License As Boolean
    Public AWSIoTGateway_License As Boolean
    Public MTConnect_License As Boolean
    Public REST_License As Boolean
    Public Azure_License As Boolean

    ''' <summary>
    ''' True for a production license. The kill paths refuse to run unless it is set, and the report
    ''' sends its negation as EnableDemoMode.
    ''' </summary>
    Public FullyLicensed As Boolean
    ''' <summary>
    ''' Set to an empty string by every kill path before the license file is saved.
    ''' </summary>
    Public LicenseKey As String

    ''' <summary>
    ''' Empty until RawLicenseCode first runs, which fills it and writes session.guid.
    ''' </summary>
    Friend SessionGUIDForLicenseCode As String

    ''' <summary>
    ''' Gathers license facts as parallel name and value lists, turns them into ClassProperty
    ''' entries, and returns Success with the output of ConvertPropertiesToArray in the requested
    ''' version or protobuf form. Access requires the KillLicense right. It calls RawLicenseCode, so
    ''' it also creates the session GUID on first use.
    ''' </summary>
    Friend Function SecureGetLicenseValues(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        If Not ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense") Then
            Return New Object() {"Error", "Invalid Security Access for Getting License Information"}

        End If

        Dim pNames As New ArrayList
        Dim pVals As New ArrayList

        pNames.Add("EnableDemoMode")
        pVals.Add(Not FullyLicensed)

        pNames.Add("MaintenanceExpired")
        ' ExpirationYear, ExpirationMonth and ExpirationDay must form a valid date. Otherwise the
        ' DateTime constructor throws, and with no Try here the exception reaches the caller.
        Dim ExpDate As DateTime = New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)


        ' The date is taken at midnight, so maintenance counts as expired from the start of the
        ' expiration day onward.
        Dim MaintenanceHasExpired As Boolean = DateTime.Compare(ExpDate, System.DateTime.Now) < 0

        pVals.Add(MaintenanceHasExpired)

        pNames.Add("LicenseCode")
        pVals.Add(RawLicenseCode())

        pNames.Add("LicenseKey")
        pVals.Add(LicenseKey)

        Dim sb As New StringBuilder
        If MaintenanceHasExpired Then
            sb.AppendLine("*** Maintenance Has Expired ***")
        End If
        sb.Append("Maintenance Expiration: ")
        Dim expDate2 As New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)
        sb.AppendLine(expDate2.ToLongDateString)

        If LicenseDemoMode Then
            Dim NumDays As Integer

            Try
                ' A demo date already in the past reports zero days instead of a negative number.
                If DateTime.Compare(LicenseDemoDate, System.DateTime.Now) < 0 Then
                    NumDays = 0
                Else
                    ' Days truncates, so 2 days and 23 hours remaining reports 2.
                    NumDays = LicenseDemoDate.Subtract(System.DateTime.Now).Days
                End If

            Catch ex As Exception
                NumDays = 0
            End Try
            sb.AppendLine("Demo License with " & NumDays.ToString & " days remaining")
        ElseIf FullyLicensed Then
            sb.AppendLine("Production License")
        Else
            sb.AppendLine("*** Invalid License ***")
        End If

        ' Zero tags means unlimited, matching GetNumberOfTagsAllowed.
        If RestrictedNumberOfTags = 0 Then
            sb.AppendLine("Unlimited Tags")
        Else
            sb.AppendLine(RestrictedNumberOfTags.ToString("N0") & " Tags")
        End If
        If RestrictedNumberOfClients = 1 Then

            sb.AppendLine("Networking is Disabled")
        Else
            sb.AppendLine("Networking is Enabled")
        End If
        sb.AppendLine(NumberOfContainers.ToString("N0") & " Containers")
        sb.AppendLine("Serial Number: " & LicenseSerialNumber)

        pNames.Add("LicenseInfo")
        pVals.Add(sb.ToString)

        Dim sbProducts As New StringBuilder
        Dim sbDisabled As New StringBuilder
        sbProducts.AppendLine("Enabled Products")
        sbProducts.AppendLine("========")

        sbDisabled.AppendLine("Disabled Products")
        sbDisabled.AppendLine("========")
        If UIEngine_License Then
            sbProducts.AppendLine("UI Engine")
        Else
            sbDisabled.AppendLine("UI Engine")
        End If
        If NETDataConnector_License Then
            sbProducts.AppendLine(".NET Data Connector")
        Else
            sbDisabled.AppendLine(".NET Data Connector")
        End If
        If WPFHMI_License Then
            sbProducts.AppendLine("WPF HMI .NET")
        Else
            sbDisabled.AppendLine("WPF HMI .NET")
        End If
        If WinFormHMI_License Then
            sbProducts.AppendLine("WinForm HMI .NET")
        Else
            sbDisabled.AppendLine("WinForm HMI .NET")
        End If

        If AlarmNET_License Then
            sbProducts.AppendLine("Alarm .NET")
        Else
            sbDisabled.AppendLine("Alarm .NET")
        End If
        If TrendNET_License Then
            sbProducts.AppendLine("Trend .NET")
        Else
            sbDisabled.AppendLine("Trend .NET")
        End If
        If REST_License Then
            sbProducts.AppendLine("REST API")
        Else
            sbDisabled.AppendLine("REST API")
        End If
        If WebHMI_License Then
            sbProducts.AppendLine("Web HMI")
        Else
            sbDisabled.AppendLine("Web HMI")
        End If
        If WebAlarm_License Then
            sbProducts.AppendLine("Web Alarm")
        Else
            sbDisabled.AppendLine("Web Alarm")
        End If
        If WebTrend_License Then
            sbProducts.AppendLine("Web Trend")
        Else
            sbDisabled.AppendLine("Web Trend")
        End If

        'Automation
        If DataLog_License Then
            sbProducts.AppendLine("Data Historian")
        Else
            sbDisabled.AppendLine("Data Historian")
        End If
        ' Automated Reports count as enabled only on Windows, even when the flag is set.
        If Report_License And WinOS Then
            sbProducts.AppendLine("Automated Reports")
        Else
            sbDisabled.AppendLine("Automated Reports")
        End If
        If Recipe_License Then
            sbProducts.AppendLine("Recipe - Database Connector")
        Else
            sbDisabled.AppendLine("Recipe - Database Connector")
        End If

        If Excel_License Then
            sbProducts.AppendLine("Excel")
        Else
            sbDisabled.AppendLine("Excel")
        End If
        If OPCClient_License Then
            sbProducts.AppendLine("OPC Client")
        Else
            sbDisabled.AppendLine("OPC Client")
        End If
        If DataRoute_License Then
            sbProducts.AppendLine("Data Route")
        Else
            sbDisabled.AppendLine("Data Route")
        End If

        If MQTT_License Then
            sbProducts.AppendLine("MQTT")
        Else
            sbDisabled.AppendLine("MQTT")
        End If

        If AWSIoTGateway_License Then
            sbProducts.AppendLine("AWS IoT")
        Else
            sbDisabled.AppendLine("AWS IoT")
        End If

        If Azure_License Then
            sbProducts.AppendLine("Azure IoT")
        Else
            sbDisabled.AppendLine("Azure IoT")
        End If

        If Kafka_License Then
            sbProducts.AppendLine("Kafka")
        Else
            sbDisabled.AppendLine("Kafka")
        End If

        sbProducts.AppendLine("")
        sbProducts.AppendLine("Enabled Drivers")
        sbProducts.AppendLine("========")

        sbDisabled.AppendLine("")
        sbDisabled.AppendLine("Disabled Drivers")
        sbDisabled.AppendLine("========")
        If Modbus_License Then
            sbProducts.AppendLine("Modbus")
        Else
            sbDisabled.AppendLine("Modbus")
        End If
        If ABLogix_License Then
            sbProducts.AppendLine("ABLogix")
        Else
            sbDisabled.AppendLine("ABLogix")
        End If
        If ABClassic_License Then
            sbProducts.AppendLine("ABClassic")
        Else
            sbDisabled.AppendLine("ABClassic")
        End If
        If Siemens_License Then
            sbProducts.AppendLine("Siemens")
        Else
            sbDisabled.AppendLine("Siemens")
        End If


        If MTConnect_License Then
            sbProducts.AppendLine("MTConnect")
        Else
            sbDisabled.AppendLine("MTConnect")
        End If


        ' OPC Classic appears only on Windows, and the entries below it are always listed as
        ' enabled and never as disabled.
        If WinOS Then
            sbProducts.AppendLine("OPC Classic DA")
            sbProducts.AppendLine("OPC Classic A&E")

        End If
        sbProducts.AppendLine("OPC UA DA")
        sbProducts.AppendLine("OPC UA A&E")

        sbProducts.AppendLine("CANBus")
        sbProducts.AppendLine("GPIO")
        sbProducts.AppendLine("UDI")


        pNames.Add("EnabledProducts")
        pVals.Add(sbProducts.ToString)

        pNames.Add("DisabledProducts")
        pVals.Add(sbDisabled.ToString)

        Dim DoConvert As New ClassOASProperties
        Dim pArray As New List(Of ClassProperty)
        ' The two lists are paired by index, so each name added above must be followed by exactly
        ' one value.
        For t = 0 To pNames.Count - 1
            Dim p As New ClassProperty
            p.PropName = pNames(t)
            p.PropValue = pVals(t)
            pArray.Add(p)
        Next
        Return New Object() {"Success", DoConvert.ConvertPropertiesToArray(pArray, ConvertPropertiesVersion, UseProtobuf)}


    End Function


    ''' <summary>
    ''' Returns the error tree one level at a time: all system types when SystemType is blank, the
    ''' groups of one type when Group is blank, the categories of one group when Category is blank,
    ''' and otherwise one category with its previous messages. The legacy reply is a flat object
    ''' array beginning with Success. With UseProtobuf, the same items become System_Error_Data
    ''' entries in a System_Errors_Result.
    ''' </summary>
    Private Function GetServiceErrors(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal SystemType As String, ByVal Group As String, Category As String, Version As Integer, UseProtobuf As Boolean) As Object
        Dim replyString(1) As Object
        Try

            ' Reading errors requires the GetSystemStatus right.
            If Not BelreVia.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus") Then
                If UseProtobuf Then

                    Return New System_Errors_Result With {.ErrorString = "Invalid Security Access for System Errors"}
                End If
                replyString(0) = "Error"
                replyString(1) = "Invalid Security Access for System Errors"
                Return replyString
            End If

            Dim tempSystemError As ClassSystemError
            Dim tmpHash As Hashtable
            Dim tmpHash2 As Hashtable
            Dim tmpArrList As New ArrayList
            Dim tmpProtoBufArr As New ArrayList

            If UseProtobuf = False Then
                tmpArrList.Add("Success")
            End If

            SyncLock m_SystemErrors.SyncRoot
                SyncLock m_SystemErrorCounts.SyncRoot

                    SyncLock m_SystemGroupErrorCounts.SyncRoot


                        ' All three locks are held while reading, so entries and counts come from
                        ' one consistent moment.
                        If SystemType <> "" Then
                            If m_SystemErrors.Contains(SystemType) Then
                                tmpHash = m_SystemErrors(SystemType)
                                If Group <> "" Then
                                    If Category <> "" Then
                                        If tmpHash.Contains(Group) Then
                                            tmpHash2 = tmpHash(Group)
                                            ' A category missing from the group yields Nothing,
                                            ' and the member access below then throws, so the
                                            ' catch returns the error reply.
                                            tempSystemError = tmpHash2(Category)
                                            If UseProtobuf Then
                                                Dim data As New System_Error_Data
                                                data.IsError = tempSystemError.IsError
                                                data.ErrorTime = tempSystemError.ErrorTime
                                                data.Message = tempSystemError.Message
                                                tmpProtoBufArr.Add(data)
                                            Else
                                                tmpArrList.Add(tempSystemError.IsError)
                                                tmpArrList.Add(tempSystemError.ErrorTime)
                                                tmpArrList.Add(tempSystemError.Message)
                                            End If

                                            Dim prev() As Object
                                            ' Previous messages alternate time and text, so the
                                            ' array holds two items per message.
                                            prev = tempSystemError.GetPreviousMessages
                                            If UseProtobuf Then
                                                If prev IsNot Nothing Then
                                                    ' CInt rounds the halved length, so 6 items give 3
                                                    ' entries. Each entry repeats the current IsError
                                                    ' flag.
                                                    For ArrIdx As Integer = 0 To CInt(prev.Length / 2) - 1

                                                        Dim data As New System_Error_Data
                                                        data.IsError = tempSystemError.IsError
                                                        Dim Errt As DateTime = prev(ArrIdx * 2)
                                                        Dim Errm As String = prev(ArrIdx * 2 + 1)
                                                        data.ErrorTime = Errt
                                                        data.Message = Errm
                                                        tmpProtoBufArr.Add(data)
                                                    Next
                                                End If

                                            Else

                                                If prev Is Nothing Then
                                                    tmpArrList.Add(0)
                                                Else
                                                    ' The / operator makes this count a Double, for
                                                    ' example 3 for six items, followed by the raw time
                                                    ' and text pairs.
                                                    tmpArrList.Add(prev.GetLength(0) / 2)
                                                    tmpArrList.AddRange(prev)

                                                End If

                                            End If

                                        Else
                                            ' A missing group gives a count of 0 in the legacy
                                            ' reply and an empty list with protobuf.
                                            If UseProtobuf = False Then
                                                tmpArrList.Add(0)
                                            End If
                                        End If

                                    Else
                                        If tmpHash.Contains(Group) Then
                                            tmpHash2 = tmpHash(Group)
                                            If UseProtobuf = False Then
                                                tmpArrList.Add(tmpHash2.Count)
                                            End If


                                            ' Category names are sorted so clients see a stable
                                            ' order. Legacy entries are name, IsError and
                                            ' ErrorTime, while protobuf puts the name in Message.
                                            Dim dirList As ArrayList = New ArrayList
                                            dirList.AddRange(tmpHash2.Keys)
                                            dirList.Sort()
                                            For idx As Integer = 0 To dirList.Count - 1

                                                Dim itemToAdd As String = dirList.Item(idx)
                                                If UseProtobuf = False Then
                                                    tmpArrList.Add(itemToAdd)
                                                End If

                                                tempSystemError = tmpHash2(itemToAdd)
                                                If UseProtobuf Then
                                                    Dim data As New System_Error_Data
                                                    data.IsError = tempSystemError.IsError
                                                    data.ErrorTime = tempSystemError.ErrorTime
                                                    data.Message = itemToAdd

                                                    tmpProtoBufArr.Add(data)
                                                Else
                                                    tmpArrList.Add(tempSystemError.IsError)
                                                    tmpArrList.Add(tempSystemError.ErrorTime)
                                                End If
                                            Next
                                        Else
                                            If UseProtobuf = False Then
                                                tmpArrList.Add(0)
                                            End If
                                        End If
                                    End If

                                Else


                                    Dim tmpICount As New ArrayList
                                    Dim tmpIHash As Hashtable
                                    ' A type with no group count table gets an empty one, so all
                                    ' of its groups are shown as not in error.
                                    If m_SystemGroupErrorCounts.Contains(SystemType) Then
                                        tmpIHash = m_SystemGroupErrorCounts(SystemType)
                                    Else
                                        tmpIHash = New Hashtable
                                    End If

                                    tmpICount.AddRange(tmpHash.Keys)
                                    tmpICount.Sort()
                                    If UseProtobuf Then
                                        For Each tmpStr As String In tmpICount
                                            Dim data As New System_Error_Data
                                            data.Message = tmpStr
                                            ' CInt of a missing key gives zero, so groups absent
                                            ' from the counts are not flagged.
                                            If CInt(tmpIHash(tmpStr)) > 0 Then
                                                data.IsError = True
                                            End If
                                            tmpProtoBufArr.Add(data)
                                        Next
                                    Else
                                        tmpArrList.Add(tmpICount.Count)
                                        For Each tmpStr As String In tmpICount
                                            tmpArrList.Add(tmpStr)
                                            If CInt(tmpIHash(tmpStr)) > 0 Then
                                                tmpArrList.Add(True)
                                            Else
                                                tmpArrList.Add(False)
                                            End If
                                        Next
                                    End If


                                End If
                            Else
                                ' For an unknown system type the legacy reply is Success followed
                                ' by 0. In protobuf mode this zero goes to the list that is not
                                ' returned, leaving an empty error array.
                                tmpArrList.Add(0)
                            End If
                        Else
                            ' Reading the top-level list counts as reading the errors, so the
                            ' unread flag is cleared.
                            SystemErrorHasOccurredAndNotRead = False

                            Dim tmpICount As New ArrayList
                            tmpICount.AddRange(m_SystemErrors.Keys)
                            tmpICount.Sort()
                            If UseProtobuf Then

                                For Each tmpStr As String In tmpICount
                                    Dim data As New System_Error_Data
                                    data.Message = tmpStr
                                    If CInt(m_SystemErrorCounts(tmpStr)) > 0 Then
                                        data.IsError = True
                                    End If
                                    tmpProtoBufArr.Add(data)
                                Next
                            Else
                                tmpArrList.Add(tmpICount.Count)
                                For Each tmpStr As String In tmpICount
                                    tmpArrList.Add(tmpStr)
                                    If CInt(m_SystemErrorCounts(tmpStr)) > 0 Then
                                        tmpArrList.Add(True)
                                    Else
                                        tmpArrList.Add(False)
                                    End If
                                Next
                            End If
                        End If

                    End SyncLock
                End SyncLock
            End SyncLock
            ' Protobuf replies set Success only here. The refusal and failure replies carry
            ' ErrorString instead.
            If UseProtobuf Then

                Dim TmpResult As New System_Errors_Result
                TmpResult.SystemErrors = tmpProtoBufArr.ToArray(GetType(System_Error_Data))
                TmpResult.Success = True
                Return TmpResult

            Else
                Return CType(tmpArrList.ToArray(GetType(Object)), Object())
            End If

        Catch ex As Exception

            If UseProtobuf Then

                Return New System_Errors_Result With {.ErrorString = "Error Getting System Errors"}
            End If

            replyString(0) = "Error"
            replyString(1) = "Error Getting System Errors"

            Return replyString
        End Try

    End Function

End Module
