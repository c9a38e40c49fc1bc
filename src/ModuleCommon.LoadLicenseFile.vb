Option Explicit On
Option Strict On

Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Ports
Imports System.Management
Imports Rallanor.Library
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft.Json
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports Windows.Win32.Devices
Imports System.Runtime
Imports System.Runtime.InteropServices

Partial Module ModuleCommon


    ''' <summary>
    ''' LoadLicenseFile Opens the license file and loads the license data
    ''' into the appropriate global variables.
    ''' </summary>
    ''' <param name="LoadAgain"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LoadLicenseFile(ByRef LoadAgain As Boolean) As Boolean

        ' Two nested Try blocks split the failures. This outer one reports Error 21 and returns
        ' False. The inner one reports Error 20 but still lets the resave and SetLicenseArray
        ' steps after it run. Everything read from the file goes into locals first. Those locals
        ' are copied to the global *_License flags and LicenseString only near the end, after the
        ' version and hardware checks have passed.
        Try

            ' LicenseIsValid is the function's result. It turns True only in the non-demo branch
            ' near the end, so an accepted demo license still returns False.
            Dim LicenseIsValid As Boolean = False
            ' FileOpen records whether either candidate path produced a stream. FileIsHere only
            ' records that the ProgramData copy exists.
            Dim FileOpen As Boolean = False
            Dim FileIsHere As Boolean = False

            ' s3 is shared by both open attempts, every Deserialize call and the several close
            ' paths. Each close is wrapped in its own Try because s3 is Nothing when no file could
            ' be opened.
            Dim s3 As FileStream
            Dim StringAndArrayLength As Integer
            ' br holds the license file version, the first object read from the stream, and almost
            ' every later step branches on it. If that first read fails, br stays 0, which sends
            ' the load to the "Invalid License" branch because the final gate needs br of at least
            ' 22.
            Dim br As Integer

            'Check to see if the license file exists.
            Dim ConfigDir As String = ""
            ' The ProgramData location is built only on Windows. Elsewhere ConfigDir stays empty
            ' and only the application-folder copy is tried.
            If WinOS = True Then
                ConfigDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles"
            End If
            ' BaseDirectory ends with a directory separator. Dropping its last character lets the
            ' separator be added explicitly when the ConfigFiles path is built below, without
            ' doubling it.
            Dim RootDir As String = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.Length - 1)

            If WinOS = True Then
                ' Both the folder and the file must exist before the ProgramData copy is tried. If
                ' either is missing, the application-folder copy is the only candidate.
                If Directory.Exists(ConfigDir) Then
                    If File.Exists(ConfigDir & Path.DirectorySeparatorChar & OEM_LicenseFile) Then
                        FileIsHere = True
                    End If
                End If
            End If

            ' ReSaveLicenseFile is raised by old file versions, an expired demo or a clock
            ' rollback. The rewrite happens only at the very end, after the stream has been
            ' closed.
            Dim ReSaveLicenseFile As Boolean = False

            Try

                'Get the array sizes and the corresponding strings and array data for retrieval after Deserializing.
                Dim NumberOfLines As Integer
                ' Starts empty. Versions 1 to 21 fill it from the stream below; version 22 and
                ' later leave it empty.
                Dim LicenseStringsFromFile() As String = New String() {}

                'Declare local variables.
                Dim AlarmNET As Boolean = False
                ' These per-feature locals start False and are filled from the file. They reach
                ' the global *_License flags only in the final validation branch, so a file that
                ' fails the version or hardware gate sets none of those globals to True here.
                Dim TrendNET As Boolean = False
                Dim DataLog As Boolean = False
                Dim Report As Boolean = False
                Dim WinFormHMI As Boolean = False
                Dim WPFHMI As Boolean = False
                Dim WebHMI As Boolean = False
                Dim WebAlarm As Boolean = False
                Dim WebTrend As Boolean = False
                Dim OPCClient As Boolean = False
                Dim DataRoute As Boolean = False
                Dim Recipe As Boolean = False
                Dim OPCGauge As Boolean = False
                Dim NETDataConnector As Boolean = False
                Dim Excel As Boolean = False
                Dim Modbus As Boolean = False
                Dim ABLogix As Boolean = False
                Dim ABClassic As Boolean = False
                Dim Siemens As Boolean = False
                Dim MQTT As Boolean = False
                Dim AWSIoTGateway As Boolean = False
                Dim REST As Boolean = False
                Dim PCL As Boolean = False
                Dim Azure As Boolean = False
                Dim MTConnect As Boolean = False
                Dim UIEngine As Boolean = False
                Dim Kafka As Boolean = False

                ' Holds the machine ID stored in the file, which is compared with this computer's
                ' ID by a two-way substring test. For versions 14 to 21 the same variable is
                ' reused to hold each Ethernet address being checked.
                Dim LicenseHardwareString As String = ""
                ' Starts False. It is set True only by a matching machine ID or by a file of
                ' version 10 or lower, and it is one of the two ways to pass the final gate.
                Dim HardwareIsConfirmed As Boolean = False
                ' Starts True. Only the branches for versions 13 to 21 change it.
                Dim HardwareHashIsConfirmed As Boolean = True
                ' Despite its name, this is set only when a local drive serial number matches one
                ' stored in the file. It is the second way to pass the final gate.
                Dim IpAddressIsConfirmed As Boolean = False
                ' Marks files older than version 23 (and every pre-11 file). It becomes a rewrite
                ' request only inside the non-demo product branch.
                Dim NewLicenseFileHasData As Boolean = False

                'Attempt to load the license file only if the file is found.
                Try

                    ' One formatter reads the whole file. BinaryFormatter returns objects in the
                    ' exact order they were written, so for any given version the branches below
                    ' must consume the same fields in the same order. Otherwise every later read
                    ' gets the wrong value.
                    Dim formatter As BinaryFormatter

                    'Check for the license file in the Program Data directory.
                    If FileIsHere = True Then

                        'Open the file.
                        Try
                            ' FileMode.Open throws if the file is missing or cannot be opened. The
                            ' Catch then resets the stream and the flag so the application-folder
                            ' path is tried next.
                            s3 = New FileStream(ConfigDir & Path.DirectorySeparatorChar & OEM_LicenseFile, FileMode.Open)
                            ' Once this path opens, FileOpen keeps the fallback path from being
                            ' tried.
                            FileOpen = True
                        Catch ex As Exception
                            Try
                                s3.Close()
                            Catch
                            End Try
                            s3 = Nothing
                            FileOpen = False
                        End Try

                    End If

                    'Check for the license file in the Root directory.
                    If FileOpen = False Then

                        'Open the file.
                        Try
                            ' This is the fallback location, the ConfigFiles folder under the
                            ' application's base directory. It is the only location tried when not
                            ' on Windows.
                            s3 = New FileStream(RootDir & Path.DirectorySeparatorChar & "ConfigFiles" & Path.DirectorySeparatorChar & OEM_LicenseFile, FileMode.Open)
                            FileOpen = True
                        Catch ex As Exception
                            Try
                                s3.Close()
                            Catch
                            End Try
                            s3 = Nothing
                            FileOpen = False
                        End Try

                    End If

                    'If the file cannot be found or cannot be opened, then the license is not valid.
                    If FileOpen = False Then
                        ' The missing file is logged but processing continues. The first
                        ' Deserialize on a Nothing stream then throws, the inner Catch swallows
                        ' it, and the final version gate turns the load into "Invalid License".
                        m_SystemErrorLoadLicense01 = True
                        LogSystemError(0, True, "License", "Loading", "File", 1, "License File was not found.", False, False, "")
                    Else
                        ' This pattern is used for every m_SystemErrorLoadLicenseNN flag. The
                        ' failure path sets the flag and logs. The success path logs a recovery
                        ' only when the flag was set, so repeated loads do not add an "OK" entry
                        ' each time.
                        If m_SystemErrorLoadLicense01 = True Then
                            m_SystemErrorLoadLicense01 = False
                            LogSystemError(0, True, "License", "Loading", "File", 1, "License File was opened.", False, False, "")
                        End If
                    End If

                    'Bind to earlier versions of this DLL.
                    formatter = New BinaryFormatter
                    ' The binder is assigned before the first Deserialize, so every object read
                    ' from this file goes through it.
                    formatter.Binder = TypeOnlyBinder.Default

                    'Read the License File Version Number.
                    br = CType(formatter.Deserialize(s3), Integer)

                    ' Any file older than version 27 is marked for rewriting at the end of this
                    ' function. LoadAgain tells the caller that another load is wanted after that
                    ' rewrite.
                    If br < 27 Then

                        'An old license file version is detected.
                        'The license file will be forced to resave to convert from the old license file version to this new license file version.
                        ReSaveLicenseFile = True
                        ' LoadAgain is ByRef and this function only ever sets it to True, never
                        ' back to False. A caller that needs a fresh answer must reset it before
                        ' the call.
                        LoadAgain = True
                    End If

                    'Check the license file version number to determine how to deserialize the license file.
                    If br >= 22 Then

                        'No strings for new license file versions.
                        NumberOfLines = 0

                    ElseIf br >= 8 Then

                        'Follow new deserialization method.
                        'Versions 8 through 21.
                        NumberOfLines = CType(formatter.Deserialize(s3), Integer)

                        'Get the license strings and insert into the arrays.
                        If NumberOfLines > 0 Then
                            ' For versions 8 to 21 a count comes first, then the strings. For
                            ' example, a count of 3 sizes the array to indexes 0..2 and reads
                            ' three strings. A count of zero or less reads nothing.
                            ReDim LicenseStringsFromFile(NumberOfLines - 1)
                            For StringAndArrayLength = 0 To NumberOfLines - 1
                                LicenseStringsFromFile(StringAndArrayLength) = CType(formatter.Deserialize(s3), String)
                            Next
                        End If

                    Else

                        'Follow the older deserialization method.
                        'Versions 1 through 7.
                        ReDim LicenseStringsFromFile(0)
                        ' Versions 1 to 7 carry exactly one string at this position.
                        LicenseStringsFromFile(0) = CType(formatter.Deserialize(s3), String)
                        NumberOfLines = 1

                    End If

                    'Continue Deserializing.

                    If br >= 15 Then

                        'Follow new script.

                        Dim GateBinary As String
                        ' After ClassSecEncrypt.DecryptData and then DecryptLicenseString,
                        ' GateBinary holds one '0'/'1' character per feature, and '1' enables it.
                        ' The positions are 0 Alarm.NET, 1 Trend.NET, 2 Data Log, 3 Report, 4 OPC
                        ' Gauge plus WinForm HMI, 5 Web HMI, 6 Data Route, 7 Recipe, 8 .NET Data
                        ' Connector, 9 Web Alarm, 10 Web Trend, 11 OPC Client, 12 OPC Gauge, 13
                        ' WPF HMI, 14 Excel and 16 demo mode. Position 15 is not read.
                        Dim ClsSecCrypt As New ClassSecEncrypt("h32DGgwhewtr257gsDGhwet2y5Dewht") 'Version 17

                        'Deserialize the gate binary.
                        GateBinary = CType(formatter.Deserialize(s3), String)
                        ' An empty gate string skips every bit read. Every feature local stays
                        ' False, and LicenseDemoMode and FullyLicensed keep their previous values.
                        ' A string shorter than the highest position read makes Substring throw,
                        ' which ends the read in the inner Catch. In older files some bits carry
                        ' extra meaning: position 4 also grants .NET Data Connector below version
                        ' 19, and positions 6 and 13 also grant Azure and PCL below version 25.
                        If GateBinary <> "" Then

                            'New method to get the binary into a string array.
                            GateBinary = ClsSecCrypt.DecryptData(GateBinary)

                            'New method to decrypt.
                            GateBinary = DecryptLicenseString(GateBinary)

                            'Copy the binary into the local variables,

                            'Alarm.NET
                            If GateBinary.Substring(0, 1) = "1" Then AlarmNET = True

                            'Trend.NET
                            If GateBinary.Substring(1, 1) = "1" Then TrendNET = True

                            'Data Log
                            If GateBinary.Substring(2, 1) = "1" Then DataLog = True

                            'Report
                            If GateBinary.Substring(3, 1) = "1" Then Report = True

                            'OPC Gauge and WinForm HMI (same enable bit).
                            If GateBinary.Substring(4, 1) = "1" Then OPCGauge = True : WinFormHMI = True : If br < 19 Then NETDataConnector = True

                            'Web HMI
                            If GateBinary.Substring(5, 1) = "1" Then WebHMI = True

                            'Data Route
                            If GateBinary.Substring(6, 1) = "1" Then DataRoute = True : If br < 25 Then Azure = True

                            'Recipe.
                            If GateBinary.Substring(7, 1) = "1" Then Recipe = True

                            '.NET Data Connector
                            If GateBinary.Substring(8, 1) = "1" Then NETDataConnector = True

                            'Web Alarm
                            If GateBinary.Substring(9, 1) = "1" Then WebAlarm = True

                            'Web Trend
                            If GateBinary.Substring(10, 1) = "1" Then WebTrend = True

                            'OPC Client
                            If GateBinary.Substring(11, 1) = "1" Then OPCClient = True

                            'OPC Gauge
                            If GateBinary.Substring(12, 1) = "1" Then OPCGauge = True

                            'WPF HMI
                            If GateBinary.Substring(13, 1) = "1" Then WPFHMI = True : If br < 25 Then PCL = True

                            'Excel
                            If GateBinary.Substring(14, 1) = "1" Then Excel = True

                            'Check Demo Mode
                            If GateBinary.Substring(16, 1) = "1" Then

                                'Copy the demo settings to the variables.
                                LicenseDemoMode = True
                                ' Demo mode overrides the product bits read above by clearing the
                                ' results of positions 0 to 14. Positions 18 and later are read
                                ' after this block and are not cleared. PCL or Azure set through
                                ' the older-version rules above also survive. Example: a version
                                ' 20 string with positions 16 and 18 set ends with LicenseDemoMode
                                ' True and Modbus True.
                                AlarmNET = False
                                TrendNET = False
                                DataLog = False
                                Report = False
                                WinFormHMI = False
                                NETDataConnector = False
                                WebHMI = False
                                UIEngine = False
                                DataRoute = False
                                Recipe = False
                                WebAlarm = False
                                WebTrend = False
                                OPCClient = False
                                OPCGauge = False
                                WPFHMI = False
                                Excel = False
                            Else

                                'Clear Demo Mode.
                                LicenseDemoMode = False

                            End If

                            ' Position 17 is read only from version 18 on. For older files,
                            ' FullyLicensed is not touched here.
                            If br >= 18 Then

                                'Check the full license.
                                If GateBinary.Substring(17, 1) = "1" Then
                                    ' FullyLicensed is global and later decides both the return
                                    ' value and whether LicenseString is replaced. A non-demo file
                                    ' without this bit ends in DisableLicense.
                                    FullyLicensed = True
                                Else
                                    ' This clears any FullyLicensed value left from an earlier
                                    ' load, so a file that lacks the bit cannot inherit it.
                                    FullyLicensed = False
                                End If
                            End If

                            ' The driver bits occupy positions 18 to 21 and are read only from
                            ' version 20. Older files leave these four drivers off.
                            If br >= 20 Then

                                'Modbus
                                If GateBinary.Substring(18, 1) = "1" Then Modbus = True

                                'ABLogix
                                If GateBinary.Substring(19, 1) = "1" Then ABLogix = True

                                'ABClassic
                                If GateBinary.Substring(20, 1) = "1" Then ABClassic = True

                                'Siemens
                                If GateBinary.Substring(21, 1) = "1" Then Siemens = True

                            End If

                            ' MQTT uses position 22, from version 21.
                            If br >= 21 Then

                                'MQTT
                                If GateBinary.Substring(22, 1) = "1" Then MQTT = True

                            End If

                            ' The AWS gateway uses position 23, from version 23.
                            If br >= 23 Then

                                'AWS
                                If GateBinary.Substring(23, 1) = "1" Then AWSIoTGateway = True

                            End If

                            ' REST uses position 24, from version 24.
                            If br >= 24 Then

                                'REST
                                If GateBinary.Substring(24, 1) = "1" Then REST = True

                            End If

                            ' From version 25, PCL and Azure have their own positions, 25 and 26.
                            ' Below that they follow the WPF HMI and Data Route bits through the
                            ' rules above.
                            If br >= 25 Then

                                'PCL.
                                If GateBinary.Substring(25, 1) = "1" Then PCL = True

                                'Azure.
                                If GateBinary.Substring(26, 1) = "1" Then Azure = True

                            End If

                            ' MTConnect uses position 27, from version 28.
                            If br >= 28 Then

                                'MTConnect.
                                If GateBinary.Substring(27, 1) = "1" Then MTConnect = True

                            End If

                            ' Kafka uses position 28, from version 30.
                            If br >= 30 Then

                                'Kafka.
                                If GateBinary.Substring(28, 1) = "1" Then Kafka = True

                            End If

                            ' UI Engine uses position 29, from version 32. A version 32 gate
                            ' string must therefore have at least 30 characters, or Substring
                            ' throws.
                            If br >= 32 Then

                                'UIEngine.
                                If GateBinary.Substring(29, 1) = "1" Then UIEngine = True

                            End If

                        End If

                    Else

                        'Follow older script.

                        'Alarm.NET
                        AlarmNET = CType(formatter.Deserialize(s3), Boolean)

                        'Trend.NET
                        TrendNET = CType(formatter.Deserialize(s3), Boolean)

                        'Data Log
                        DataLog = CType(formatter.Deserialize(s3), Boolean)

                        'Report
                        Report = CType(formatter.Deserialize(s3), Boolean)

                        'WinForm HMI
                        WinFormHMI = CType(formatter.Deserialize(s3), Boolean)
                        ' Versions before 15 store each feature as a separate Boolean in a fixed
                        ' order. .NET Data Connector has no field there and follows WinForm HMI.
                        ' Fields added in later versions are missing from older files, so the Else
                        ' branches derive them: a feature turns on only when every feature before
                        ' it in this sequence is on. Example: a version 1 file with the first five
                        ' Booleans True also gets Data Route, Web HMI, Recipe, OPC Client, OPC
                        ' Gauge, WPF HMI and Excel.
                        NETDataConnector = WinFormHMI

                        'Data Route
                        If br >= 2 Then

                            'Get the license and check.
                            DataRoute = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            'See if the license enables permit it.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True Then DataRoute = True Else DataRoute = False
                        End If

                        'Web HMI
                        If br >= 3 Then

                            'Get the license and check.
                            WebHMI = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            'See if the license enables permit it.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True And DataRoute = True Then WebHMI = True Else WebHMI = False
                        End If

                        'Recipe
                        If br >= 4 Then

                            'Get the license and check.
                            Recipe = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            'See if the license enables permit it.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True And DataRoute = True And WebHMI = True Then Recipe = True Else Recipe = False
                        End If

                        'Web Alarm and Web Trend
                        If br >= 6 Then

                            'Get the license and check.
                            WebAlarm = CType(formatter.Deserialize(s3), Boolean)
                            ' From version 6 the Web Alarm and Web Trend Booleans follow one
                            ' another, and they must be read in this order.
                            WebTrend = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            ' Versions before 6 have no Web Alarm or Web Trend fields, and unlike
                            ' the other features no rule derives them. In the version 1 example
                            ' above they stay False.
                            WebAlarm = False
                            WebTrend = False
                        End If

                        'OPC Client
                        If br >= 7 Then

                            'Get the license and check.
                            OPCClient = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            'See if the licenses enable permit it.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True And DataRoute = True And WebHMI = True And Recipe = True Then OPCClient = True Else OPCClient = False
                        End If

                        'OPC Gauge
                        If br >= 9 Then

                            'Get the license and check.
                            OPCGauge = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            'See if the licenses enable permit it.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True And DataRoute = True And WebHMI = True And Recipe = True And OPCClient = True Then OPCGauge = True Else OPCGauge = False
                        End If

                        'If the WinForm HMI License is present, then enable OPC Gauge for backwards compatibility with Version 9 and earlier.
                        If WinFormHMI = True Then OPCGauge = True

                        'WPF HMI
                        If br >= 10 Then

                            'Get the license and check.
                            WPFHMI = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            'See if the licenses enable permit it.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True And DataRoute = True And WebHMI = True And Recipe = True And OPCClient = True And OPCGauge = True Then WPFHMI = True Else WPFHMI = False
                        End If

                        'Excel
                        If br >= 12 Then

                            'Get the license and check.
                            Excel = CType(formatter.Deserialize(s3), Boolean)

                        Else
                            'See if the licenses enable permit it.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True And DataRoute = True And WebHMI = True And Recipe = True And OPCClient = True And OPCGauge = True And WPFHMI = True Then Excel = True Else Excel = False
                        End If

                    End If

                    'Open the License Hardware Data if available.
                    If br >= 11 Then

                        'Version 11 and higher.

                        'Get the license hardware data.
                        LicenseHardwareString = CType(formatter.Deserialize(s3), String)

                        'Get the computer's Processor ID.
                        Dim ComputerProcessorId As String = GetMotherBoardSerialNumber(False)

                        'Check to see if the data is contained in this computer's Motherboard Serial Number.
                        If LicenseHardwareString <> "" And ComputerProcessorId <> "" Then
                            ' The match is a substring test in either direction. A stored ID equal
                            ' to, inside, or containing the computer's ID passes; for example, a
                            ' stored "ABC123XY" accepts a computer ID of "C123". Both strings must
                            ' be non-empty to be compared at all.
                            If LicenseHardwareString.Contains(ComputerProcessorId) = True Then
                                HardwareIsConfirmed = True
                            Else
                                If ComputerProcessorId.Contains(LicenseHardwareString) = True Then
                                    HardwareIsConfirmed = True
                                End If
                            End If
                        End If

                        'New License File Data.
                        If br >= 22 Then
                            'Load the Ip Address data.
                            Dim IpAddressGuid As String = CType(formatter.Deserialize(s3), String)
                            ' Versions 22 and later store two strings here. They are read into
                            ' locals so the fields after them line up.
                            Dim IpAddress As String = CType(formatter.Deserialize(s3), String)
                        End If

                        'Load the license data.
                        LicenseSerialNumber = CType(formatter.Deserialize(s3), String)
                        ' This one serial number turns MTConnect on regardless of the gate string.
                        If LicenseSerialNumber = "2003285772" Then
                            MTConnect = True
                        End If
                        ' CInt converts each deserialized object. A value that cannot be converted
                        ' throws and ends the read in the inner Catch.
                        RestrictedNumberOfTags = CInt(formatter.Deserialize(s3))
                        RestrictedNumberOfClients = CInt(formatter.Deserialize(s3))

                        'If more than one is licensed then clear it.
                        If RestrictedNumberOfClients > 1 Then RestrictedNumberOfClients = 0

                        'Number of Select License Clients.
                        RestrictedNumberOfClientsToUse = 0
                        ' Only a client count of exactly 1 enters, because any count above 1 was
                        ' reset to 0 just above. One client is added for each of the six listed
                        ' products that is on. Example: with WebHMI and Excel on and Trend.NET and
                        ' OPC Gauge off, the result is 1 + 1 = 2.
                        If RestrictedNumberOfClients = 1 Then
                            If WinFormHMI = True Then
                                RestrictedNumberOfClientsToUse += RestrictedNumberOfClients
                            End If
                            If NETDataConnector = True Then
                                RestrictedNumberOfClientsToUse += RestrictedNumberOfClients
                            End If
                            If WebHMI = True Then
                                RestrictedNumberOfClientsToUse += RestrictedNumberOfClients
                            End If
                            If WPFHMI = True Then
                                RestrictedNumberOfClientsToUse += RestrictedNumberOfClients
                            End If
                            If Excel = True Then
                                RestrictedNumberOfClientsToUse += RestrictedNumberOfClients
                            End If
                            If OPCClient = True Then
                                RestrictedNumberOfClientsToUse += RestrictedNumberOfClients
                            End If
                            ' If none of the six products is on, the single licensed client still
                            ' counts once.
                            If RestrictedNumberOfClientsToUse = 0 Then RestrictedNumberOfClientsToUse = RestrictedNumberOfClients
                            ' Trend.NET or OPC Gauge sets the count back to 0 after the sum,
                            ' whatever it was. WinForm HMI is only ever set together with OPC
                            ' Gauge in both read paths above, so any file with WinForm HMI also
                            ' ends here at 0.
                            If TrendNET = True Then
                                RestrictedNumberOfClientsToUse = 0
                            End If
                            If OPCGauge = True Then
                                RestrictedNumberOfClientsToUse = 0
                            End If
                        End If

                        'Number of containers.
                        NumberOfContainers = CInt(formatter.Deserialize(s3))
                        ' These limits are read in the fixed order they have in the file. Swapping
                        ' two lines would give each value to the wrong global without raising any
                        ' error.
                        RestrictedNumberOfAlarmWindows = CInt(formatter.Deserialize(s3))
                        RestrictedNumberOfDataLoggingGroups = CInt(formatter.Deserialize(s3))
                        RestrictedNumberOfAlarmLoggingGroups = CInt(formatter.Deserialize(s3))
                        RestrictedNumberOfAlarmNotificationGroups = CInt(formatter.Deserialize(s3))
                        RestrictedNumberOfRecipes = CInt(formatter.Deserialize(s3))
                        RestrictedNumberOfReports = CInt(formatter.Deserialize(s3))
                        ' Expiration is stored as three separate integers (month, day, year) and
                        ' is not built into a Date, so no calendar check happens here.
                        ExpirationMonth = CInt(formatter.Deserialize(s3))
                        ExpirationDay = CInt(formatter.Deserialize(s3))
                        ExpirationYear = CInt(formatter.Deserialize(s3))

                        'Get the license key data.
                        LicenseKey = CType(formatter.Deserialize(s3), String)

                    Else

                        'Version 10 and lower
                        'This license file lacks the License Hardware Data, and therefore it cannot be tied
                        'to a specific computer.

                        'Set all values to default.

                        LicenseSerialNumber = ""
                        ' Files before version 11 carry none of these fields, so the globals get
                        ' fixed defaults instead of values from the file.
                        RestrictedNumberOfTags = 0
                        RestrictedNumberOfClients = 0
                        RestrictedNumberOfClientsToUse = 0
                        NumberOfContainers = 0
                        RestrictedNumberOfAlarmWindows = 0
                        RestrictedNumberOfDataLoggingGroups = 0
                        RestrictedNumberOfAlarmLoggingGroups = 0
                        RestrictedNumberOfAlarmNotificationGroups = 0
                        RestrictedNumberOfRecipes = 0
                        RestrictedNumberOfReports = 0
                        ExpirationMonth = 1
                        ExpirationDay = 1
                        ExpirationYear = 2000
                        LicenseKey = ""

                        ' Such files have no machine ID to compare, so hardware counts as
                        ' confirmed. They still end as "Invalid License", because the final gate
                        ' needs version 22, and they are rewritten under the version 27 rule.
                        HardwareIsConfirmed = True

                        'Have the new license file be automatically resaved.
                        NewLicenseFileHasData = True

                    End If

                    'Open the Number of Major Devices for backwards compatibility with license file version 14.
                    If br >= 15 Then

                        ' From version 15, an integer sits at this position. It is read into a
                        ' local so the following reads stay aligned.
                        Dim LicenseKeyDevices = CType(formatter.Deserialize(s3), Integer)

                    ElseIf br >= 13 Then
                        ' Versions 13 and 14 store a Boolean and an integer here instead, and the
                        ' Boolean seeds HardwareHashIsConfirmed.
                        HardwareHashIsConfirmed = CType(formatter.Deserialize(s3), Boolean)
                        Dim LicenseVersionFromFile As Integer = CType(formatter.Deserialize(s3), Integer)
                    End If

                    ' Versions 14 to 21 store a count followed by that many subscriber keys.
                    ' Version 22 and later have none, so nothing is read.
                    If br >= 14 And br < 22 Then
                        'Open the Subscriber Hardware Data if available.

                        Dim NumberOfLicenseVerificationKeys As Integer = CType(formatter.Deserialize(s3), Integer)
                        ' A count of zero or less skips the keys and sets the hash to confirmed in
                        ' the Else branch.
                        If NumberOfLicenseVerificationKeys > 0 Then

                            Dim SubscriberLicenseVerificationKey As String
                            ' The array is sized to the count; a count of 2, for example,
                            ' allocates indexes 0 and 1.
                            Dim SubscriberLicenseVerificationKeyStringArray(NumberOfLicenseVerificationKeys - 1) As String
                            Dim subscriberIdCounter As Integer

                            For subscriberIdCounter = 0 To NumberOfLicenseVerificationKeys - 1

                                'Save for the Subscriber ID.
                                SubscriberLicenseVerificationKey = CType(formatter.Deserialize(s3), String)

                                'Decrypt the License Verification Key.
                                If br >= 17 Then

                                    'Decrypt the license key.
                                    Dim ClsSecCrypt2 As New ClassSecEncrypt("hEm3tMdeth3MDe35Mdfswhh") 'Version 17

                                    'Decrypt the Subscriber Key.
                                    Dim SubscriberLicenseVerificationKeyDecrypted As String = ClsSecCrypt2.DecryptData(SubscriberLicenseVerificationKey)

                                    'Make this Subscriber Key part of an array of allowed Subscriber Keys.
                                    SubscriberLicenseVerificationKeyStringArray(subscriberIdCounter) = SubscriberLicenseVerificationKeyDecrypted
                                    ' From version 17, every key read clears the confirmation. At
                                    ' least one key must then match an Ethernet address in the
                                    ' loop below to set it back.
                                    HardwareHashIsConfirmed = False

                                End If

                            Next

                            ' Only version 17 and later decrypt the keys into the array, so only
                            ' they are compared. LicenseHardwareString is overwritten with each
                            ' Ethernet adapter's address in turn. After the loop it holds the last
                            ' such address, or an empty string if there is none.
                            If br >= 17 Then

                                LicenseHardwareString = ""

                                ' Every adapter is listed, but only Ethernet ones are compared. An
                                ' error from one adapter is swallowed so the remaining adapters
                                ' are still checked.
                                For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                                    Try
                                        If (nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet) Then
                                            ' PhysicalAddress.ToString gives the hex digits
                                            ' without separators, so a decrypted key must have the
                                            ' same form to match.
                                            LicenseHardwareString = nic.GetPhysicalAddress().ToString()
                                            If LicenseHardwareString <> "" Then

                                                'Compare the array of allowed Subscriber ID's with the possible ethernet address.
                                                'Approve the ID if the incoming Subscriber ID matches the ethernet address of the computer.
                                                For subscriberIdCounter = 0 To SubscriberLicenseVerificationKeyStringArray.GetLength(0) - 1
                                                    ' Exit For leaves only the key loop. The adapter
                                                    ' loop keeps going, but it can only confirm again,
                                                    ' never undo a match.
                                                    If SubscriberLicenseVerificationKeyStringArray(subscriberIdCounter) = LicenseHardwareString Then
                                                        HardwareHashIsConfirmed = True
                                                        Exit For
                                                    End If
                                                Next

                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next

                            Else

                                ' Versions 14 to 16 keep their keys in encrypted form only and
                                ' never compare them, so the hash is accepted.
                                HardwareHashIsConfirmed = True

                            End If

                        Else

                            'There are no Subscriber Keys to check.
                            HardwareHashIsConfirmed = True
                        End If

                    Else

                        'The license built prior to this version will be approved.
                        HardwareHashIsConfirmed = True

                    End If

                    'Import the Restart License if the feature is allowed:
                    If br < 23 Then
                        ' Files before version 23 are flagged. The non-demo product branch later
                        ' turns this flag into a rewrite request.
                        NewLicenseFileHasData = True
                    End If

                    'Import the Random Number for the Demo License.
                    If br >= 15 Then

                        'Open the Random Seed Number for backwards compatibility with license file version 14.
                        LastUsedRandomNumberFromLicenseFile = CType(formatter.Deserialize(s3), Integer)

                        'Get and decrypt the Demo Date.
                        Dim ClsSecCrypt As New ClassSecEncrypt("CDSFhtehah3258hsaDFHkhw")
                        ' From version 15 this string is read whether or not demo mode is on, so
                        ' the fields after it stay aligned.
                        Dim DemoDateString As String = CType(formatter.Deserialize(s3), String)
                        ' It is checked only when it is non-empty and the gate string put the
                        ' license into demo mode.
                        If DemoDateString <> "" And LicenseDemoMode = True Then

                            'Decrypt the Demo Date.
                            DemoDateString = ClsSecCrypt.DecryptData(DemoDateString)

                            'Decrypt the Demo Date.
                            DemoDateString = DecryptLicenseString(DemoDateString)

                            'Extract the individual date notations.
                            Dim demoDateYear As String = DemoDateString.Substring(0, 4)
                            ' The decrypted string is read as four year digits, two month digits
                            ' and two day digits. Substring throws on a shorter string, and since
                            ' these lines sit before the Try below, that exception ends the whole
                            ' read in the inner Catch.
                            Dim demoDateMonth As String = DemoDateString.Substring(4, 2)
                            Dim demoDateDay As String = DemoDateString.Substring(6, 2)

                            Try

                                'Recreate the date data.
                                Dim demoYear As Integer = Convert.ToInt32(demoDateYear)
                                Dim demoMonth As Integer = Convert.ToInt32(demoDateMonth)
                                Dim demoDay As Integer = Convert.ToInt32(demoDateDay)
                                ' New Date throws for an impossible month or day, such as month
                                ' 13. The Catch below then treats the demo date as far in the
                                ' past.
                                LicenseDemoDate = New Date(demoYear, demoMonth, demoDay)

                                ' All three range checks below compare against this one reading of
                                ' the clock.
                                Dim dateToday As Date = Date.Now

                                'Check that the expiration date is not less than today's date.
                                If Date.Compare(LicenseDemoDate, dateToday) < 0 Then

                                    ' A demo date already in the past disables the license at
                                    ' once. The final demo branch would also find it expired.
                                    m_SystemErrorLoadLicense02 = True
                                    LogSystemError(0, True, "License", "Loading", "Demo", 1, "Invalid demo date.", False, False, "")

                                    'Force the license file into demo mode.
                                    DisableLicense()

                                Else

                                    ' The recovery message is logged only if an earlier load had
                                    ' raised this flag.
                                    If m_SystemErrorLoadLicense02 = True Then
                                        m_SystemErrorLoadLicense02 = False
                                        LogSystemError(0, False, "License", "Loading", "Demo", 1, "Demo date OK.", False, False, "")
                                    End If

                                End If

                                'Check that the expiration date is not more than three years ahead.
                                If LicenseDemoDate.Year - 3 > dateToday.Year Then

                                    ' This is the upper bound. With the current year N, a demo
                                    ' year of N+4 fails because N+4−3 = N+1 > N, while N+3 passes.
                                    m_SystemErrorLoadLicense03 = True
                                    LogSystemError(0, True, "License", "Loading", "Demo", 2, "Invalid demo date too large.", False, False, "")

                                    'Force the license file into demo mode.
                                    DisableLicense()

                                Else

                                    If m_SystemErrorLoadLicense03 = True Then
                                        m_SystemErrorLoadLicense03 = False
                                        LogSystemError(0, False, "License", "Loading", "Demo", 2, "Demo date OK.", False, False, "")
                                    End If

                                End If

                                ' This is the matching lower bound. A demo year of N−4 fails
                                ' because N−4+3 = N−1 < N. The past-date check above would also
                                ' catch it, and both checks run.
                                If LicenseDemoDate.Year + 3 < dateToday.Year Then

                                    m_SystemErrorLoadLicense04 = True
                                    LogSystemError(0, True, "License", "Loading", "Demo", 3, "Invalid demo date too small.", False, False, "")

                                    'Force the license file into demo mode.
                                    DisableLicense()

                                Else

                                    If m_SystemErrorLoadLicense04 = True Then
                                        m_SystemErrorLoadLicense04 = False
                                        LogSystemError(0, False, "License", "Loading", "Demo", 3, "Demo date OK.", False, False, "")
                                    End If

                                End If

                                'The demo date is OK.
                                If m_SystemErrorLoadLicense05 = True Then
                                    ' Error 05 is cleared whenever all three checks ran without an
                                    ' exception, even if one of them disabled the license.
                                    m_SystemErrorLoadLicense05 = False
                                    LogSystemError(0, False, "License", "Loading", "Demo", 4, "Demo date OK.", False, False, "")
                                End If

                            Catch ex As Exception

                                'Create an erroneous date.
                                m_SystemErrorLoadLicense05 = True
                                ' The exception message goes into the log, which distinguishes a
                                ' bad number from an impossible date.
                                LogSystemError(0, True, "License", "Loading", "Demo", 4, "Demo date Exception: " & ex.Message, False, False, "")

                                'Force the license file into demo mode.
                                LicenseDemoDate = Date.Now.AddYears(-1000)
                                ' Moving the demo date a thousand years back makes the final demo
                                ' branch see it as expired.
                                DisableLicense()

                            End Try

                        End If

                    End If

                    'Import the Demo Date time check.
                    If br >= 16 Then

                        'Deserialize the date time.
                        Dim dateTimeNow As DateTime = Date.Now
                        ' The current time is taken once, before decryption, and is used as "now"
                        ' in the rollback test.
                        Dim ClsSecCrypt As New ClassSecEncrypt("sNe346Nd46ds523Jdew3Nt3")
                        Dim DemoDateTimeString As String = CType(formatter.Deserialize(s3), String)
                        ' Like the demo date, this timestamp is checked only when it is non-empty
                        ' and demo mode is on.
                        If DemoDateTimeString <> "" And LicenseDemoMode = True Then

                            'Decrypt the date time string.
                            DemoDateTimeString = ClsSecCrypt.DecryptData(DemoDateTimeString)

                            'Decrypt the binary info.
                            DemoDateTimeString = DecryptLicenseString(DemoDateTimeString)

                            'Extract the individual date and time notations.
                            Dim demoKeyDateYear As String = DemoDateTimeString.Substring(0, 4)
                            ' The layout is four year digits, then two digits each for month, day,
                            ' hour and minute, twelve characters in all. Seconds are fixed at
                            ' zero.
                            Dim demoKeyDateMonth As String = DemoDateTimeString.Substring(4, 2)
                            Dim demoKeyDateDay As String = DemoDateTimeString.Substring(6, 2)
                            Dim demoKeyTimeHour As String = DemoDateTimeString.Substring(8, 2)
                            Dim demoKeyTimeMinute As String = DemoDateTimeString.Substring(10, 2)

                            Try

                                'Recreate the date and time data.
                                Dim demoKeyYear As Integer = Convert.ToInt32(demoKeyDateYear)
                                Dim demoKeyMonth As Integer = Convert.ToInt32(demoKeyDateMonth)
                                Dim demoKeyDay As Integer = Convert.ToInt32(demoKeyDateDay)
                                Dim demoKeyHour As Integer = Convert.ToInt32(demoKeyTimeHour)
                                Dim demoKeyMinute As Integer = Convert.ToInt32(demoKeyTimeMinute)
                                ' A minute or hour out of range makes this constructor throw,
                                ' which leads to the Error 06 path.
                                Dim licenseDemoDateAndTime As New Date(demoKeyYear, demoKeyMonth, demoKeyDay, demoKeyHour, demoKeyMinute, 0)

                                'Check that the license demo date and time has not been altered at the computer by changing the system date and time.
                                If Date.Compare(licenseDemoDateAndTime.AddHours(-2), dateTimeNow) > 0 Then

                                    ' This triggers when the stored timestamp minus two hours is
                                    ' still later than now. Example: a stamp of 10:00 and a clock
                                    ' reading 07:30 on the same day gives 08:00 > 07:30, so it
                                    ' fails, while 08:30 would pass. The Error 08 flag is shared
                                    ' with the hardware check further down, whose OK path also
                                    ' clears it.
                                    m_SystemErrorLoadLicense08 = True
                                    LogSystemError(0, True, "License", "Loading", "Demo", 6, "CPU clock has changed by more than 2 hours.", False, False, "")

                                    'Force the license file into demo mode.
                                    DisableLicense()
                                    ' Besides disabling, this path sets a message, moves the demo
                                    ' date far into the past so the demo branch sees it as
                                    ' expired, and requests a rewrite.
                                    LicenseString = "Demo License Time Exceeded.  Select Configure-License to Enable Demo."
                                    LicenseDemoDate = Date.Now.AddYears(-1000)
                                    ReSaveLicenseFile = True

                                Else

                                    ' Recovery is logged only when the flag had been set, by this
                                    ' check or by the hardware check that shares it.
                                    If m_SystemErrorLoadLicense08 = True Then
                                        m_SystemErrorLoadLicense08 = False
                                        LogSystemError(0, False, "License", "Loading", "Demo", 6, "CPU clock OK.", False, False, "")
                                    End If

                                End If

                                'The demo date is OK.
                                If m_SystemErrorLoadLicense06 = True Then
                                    ' Error 06 is cleared once the timestamp parses, whether or
                                    ' not the rollback test failed.
                                    m_SystemErrorLoadLicense06 = False
                                    LogSystemError(0, False, "License", "Loading", "Demo", 5, "Demo date OK.", False, False, "")
                                End If

                            Catch ex As Exception

                                'Create an erroneous date.
                                m_SystemErrorLoadLicense06 = True
                                ' Unlike the date check above, a parse failure here does not call
                                ' DisableLicense itself. The far-past demo date makes the final
                                ' demo branch treat the license as expired.
                                LogSystemError(0, True, "License", "Loading", "Demo", 5, "Demo date Exception: " & ex.Message, False, False, "")

                                'Force the license file into demo mode.
                                LicenseDemoDate = Date.Now.AddYears(-1000)

                            End Try

                        End If

                    End If

                    'Import the other hardware keys from other vendors.
                    Dim LicenseHardwareString2 As String = ""
                    ' Version 26 and later store a second machine ID, encrypted with its own
                    ' ClassSecEncrypt instance. The decrypted value replaces
                    ' LicenseHardwareString, so the placeholder test below checks this ID.
                    If br >= 26 Then

                        'Load the license hardware data.
                        LicenseHardwareString2 = CType(formatter.Deserialize(s3), String)

                        'Decrypt the mac addresss string.
                        Dim ClsSecCrypt As New ClassSecEncrypt("agn4thhghngKWLjjqrtn")
                        LicenseHardwareString2 = ClsSecCrypt.DecryptData(LicenseHardwareString2)

                        'Decrypt the license fileHardware ID.
                        If br = 26 Then
                            ' Version 26 alone needs a second DecryptLicenseString stage. From
                            ' version 27 the single decryption already gives the plain ID.
                            LicenseHardwareString = DecryptLicenseString(LicenseHardwareString2)
                        Else
                            LicenseHardwareString = LicenseHardwareString2
                        End If

                        'Get the computer's Processor ID.
                        Dim ComputerProcessorId As String = GetMotherBoardSerialNumber(True)

                        'Check to see if the data is contained in this computer's Motherboard Serial Number.
                        If LicenseHardwareString <> "" And ComputerProcessorId <> "" Then
                            ' This is the same two-way test as for version 11, but against
                            ' GetMotherBoardSerialNumber(True). It can add a confirmation but
                            ' never removes one made earlier.
                            If LicenseHardwareString.Contains(ComputerProcessorId) = True Then
                                HardwareIsConfirmed = True
                            Else
                                If ComputerProcessorId.Contains(LicenseHardwareString) = True Then
                                    HardwareIsConfirmed = True
                                End If
                            End If
                        End If

                        'Open the hardware string array.

                        'This will override other safety checks.

                        Dim ValidSerialLength As Integer = 0

                        'Deserialize the string array length.
                        ValidSerialLength = CType(formatter.Deserialize(s3), Integer)

                        'Deserialize the string array.
                        Dim DeserializedSerials As ArrayList = New ArrayList()
                        ' The count read just before decides how many serials follow. A count of
                        ' zero or less reads none, and an empty list leaves drive matching
                        ' impossible.
                        For i = 0 To ValidSerialLength - 1
                            DeserializedSerials.Add(CType(formatter.Deserialize(s3), UInteger))
                        Next

                        'Get the serial numbers from the file system.
                        Dim UsbActualSerialNumberReal() As UInteger = New UInteger() {}
                        If WinOS Then
                            ' Drive serial numbers are gathered only on Windows. Elsewhere the
                            ' array stays empty and no drive can match.
                            UsbActualSerialNumberReal = identifierForDrives()
                        End If
                        Dim serial2 As UInteger
                        ' Each local drive serial is compared with each stored serial, and a zero
                        ' serial never counts. Example: stored {12, 40} and local {0, 40} confirm
                        ' on the second local drive.
                        For Each serial2 In UsbActualSerialNumberReal

                            'Check all our valid serial numbers.
                            For Each serialInArray As UInteger In DeserializedSerials

                                'Check if the current hard drive's serial matches any of the valid serial numbers.
                                If serialInArray = serial2 _
                                   And serial2 <> 0 _
                                Then

                                    ' A drive match is enough to pass the final gate even when the
                                    ' machine ID did not match.
                                    IpAddressIsConfirmed = True
                                    ' Exit For leaves only the inner loop. Later drives are still
                                    ' compared but can only confirm again.
                                    Exit For
                                End If

                            Next
                        Next

                        'Everything should have passed by now.
                        If HardwareIsConfirmed = False And IpAddressIsConfirmed = False Then

                            'Always set this flag if the machine ID's changed.
                            m_SystemErrorLoadLicense07 = True
                            ' This only logs. The license is rejected later, when the final gate
                            ' finds neither flag set.
                            LogSystemError(0, True, "License", "Loading", "Error 07", 7, "Hardware has changed.", False, False, "")


                        Else

                            ' Error 07 is cleared when either the machine ID or a drive serial
                            ' matched.
                            If m_SystemErrorLoadLicense07 = True Then
                                m_SystemErrorLoadLicense07 = False
                                LogSystemError(0, False, "License", "Loading", "Error 07", 7, "Hardware check OK.", False, False, "")
                            End If

                        End If

                        'Disable the license if this computer's ID's do not match this license file.
                        If HardwareIsConfirmed = True And br >= 27 And IpAddressIsConfirmed = False Then

                            'Some computers may not have a motherboard serial number and will return 0 instead.
                            If (LicenseHardwareString = "" Or LicenseHardwareString = "NONE" Or LicenseHardwareString = "0" Or LicenseHardwareString = "00000000") _
                                And ValidSerialLength < 1 Then

                                'This is a test failure.
                                m_SystemErrorLoadLicense08 = True
                                ' This is reached when the machine ID matched, no drive serial
                                ' matched, the stored ID is one of the placeholder values, and no
                                ' drive serials are listed. A match on such a value is not
                                ' accepted, because with a substring test a stored "0" matches any
                                ' computer ID that contains a zero digit.
                                LogSystemError(0, True, "License", "Loading", "Error 08", 8, "Hardware check failure 3.", False, False, "")

                                'Retaliate.
                                DisableLicense()

                                'Return without updating the license file.
                                Try
                                    ' This early return skips the rest of the function, including
                                    ' the resave, so the file is left unchanged. It still closes
                                    ' the stream, marks the license as scanned and settles the
                                    ' flags, as the normal path does.
                                    s3.Close()
                                Catch
                                End Try

                                'Set as scanned.
                                LicenseScanned = True

                                'Set the license array to default.
                                SetLicenseArray()

                                'Exit out.
                                Return False

                            Else

                                ' Placeholder IDs pass when drive serials are listed, and real IDs
                                ' pass as they are.
                                If m_SystemErrorLoadLicense08 = True Then
                                    m_SystemErrorLoadLicense08 = False
                                    LogSystemError(0, False, "License", "Loading", "Error 08", 8, "Hardware check OK.", False, False, "")
                                End If

                            End If
                        Else

                            ' A drive-serial match or an unconfirmed machine ID comes here. Either
                            ' way this also clears an Error 08 flag raised by the clock check
                            ' above.
                            If m_SystemErrorLoadLicense08 = True Then
                                m_SystemErrorLoadLicense08 = False
                                LogSystemError(0, False, "License", "Loading", "Error 08", 8, "Hardware check OK.", False, False, "")
                            End If

                        End If

                    End If

                    'Close the file.
                    s3.Close()

                Catch

                    Try
                        ' Any failure while reading lands here: a missing file, a truncated stream
                        ' or a short string. Only the stream is closed. The values read so far, br
                        ' included, are kept for the checks below.
                        s3.Close()
                    Catch
                    End Try

                End Try

                'Set the build to valid if the hardware is confirmed.
                If br >= 22 And (HardwareIsConfirmed = True Or IpAddressIsConfirmed = True) Then

                    'Check the license data for a match with this operating system installation.
                    If LicenseDemoMode = True Then

                        'Get the demo info.
                        Dim DemoDaysRemaining As Integer
                        ' Only version 22 or later with a confirmed machine ID or drive serial
                        ' reaches this block. Everything else becomes "Invalid License" below. In
                        ' demo mode the file's product bits are ignored, and while the demo date
                        ' is in the future every product and driver is enabled.
                        Try

                            'Get the current time.
                            Dim TimeNow As DateTime = Date.Now

                            'Make sure the demo time has not expired.
                            If Date.Compare(LicenseDemoDate, TimeNow) < 0 Then

                                'The license has expired.
                                DemoDaysRemaining = 0

                                'Force the license file into demo mode.
                                DisableLicense()
                                ' An expired demo disables the license and requests a rewrite.
                                ' DemoDaysRemaining stays 0 for the message below.
                                ReSaveLicenseFile = True
                            Else

                                'The license has not expired.

                                'Get days remaining until expiration.
                                DemoDaysRemaining = LicenseDemoDate.Subtract(Date.Now).Days
                                ' Only whole days are counted. For example, a demo date 36 hours
                                ' ahead gives 1.
                                RestrictedNumberOfTags = 0
                                RestrictedNumberOfClients = 0
                                RestrictedNumberOfClientsToUse = 0


                                ' The demo limits set the tag and client restrictions to 0 and
                                ' allow a million containers, matching the "Unlimited Tags"
                                ' wording in the message below.
                                NumberOfContainers = 1000000
                                ' Every global feature flag, the drivers included, is turned on
                                ' directly here, bypassing the per-feature copy that the non-demo
                                ' branch uses.
                                AlarmNET_License = True
                                TrendNET_License = True
                                DataLog_License = True
                                Report_License = True
                                WinFormHMI_License = True
                                WebHMI_License = True
                                DataRoute_License = True
                                Recipe_License = True
                                WebAlarm_License = True
                                WebTrend_License = True
                                OPCClient_License = True
                                OPCGauge_License = True
                                NETDataConnector_License = True
                                WPFHMI_License = True
                                Excel_License = True
                                Modbus_License = True
                                ABLogix_License = True
                                ABClassic_License = True
                                Siemens_License = True
                                MQTT_License = True
                                AWSIoTGateway_License = True
                                REST_License = True
                                PCL_License = True
                                Azure_License = True
                                MTConnect_License = True
                                UIEngine_License = True
                                Kafka_License = True

                            End If

                        Catch
                            ' A failure in the demo calculation reports zero days but does not
                            ' disable the license.
                            DemoDaysRemaining = 0
                        End Try

                        ' Example: a demo date 10.5 days ahead gives "Demo mode with 10 days
                        ' remaining...".
                        LicenseString = "Demo mode with " & DemoDaysRemaining.ToString() & " days remaining. Unlimited Tags and all Products and all Drivers"

                    Else

                        'Get the valid license strings based on the class variables.
                        If AlarmNET = True Or TrendNET = True Or DataLog = True Or Report = True Or WinFormHMI = True Or WebHMI = True Or UIEngine = True Or DataRoute = True Or Recipe = True Or WebAlarm = True Or WebTrend = True Or OPCClient = True Or OPCGauge = True Or WPFHMI = True Or Excel = True Or NETDataConnector = True Or Azure = True Or AWSIoTGateway = True Or REST = True Or MQTT = True Then

                            'Restart the license file if a newer license file version is encountered.
                            If NewLicenseFileHasData = True Then ReSaveLicenseFile = True

                            ' The non-demo branch runs only when at least one product in the test
                            ' above is on. Modbus, ABLogix, ABClassic, Siemens, Kafka, MTConnect
                            ' and PCL are not in that test, so a file enabling only those leaves
                            ' LicenseString untouched here. Since br is at least 22 at this point,
                            ' LicenseIsValid follows FullyLicensed.
                            If LicenseDemoMode = False Then
                                'Match the correct settings to the license key.
                                If br >= 18 Then
                                    If FullyLicensed = True Then
                                        LicenseIsValid = True
                                    End If
                                Else
                                    LicenseIsValid = True
                                End If
                            End If

                            'Clear the demo mode if not used.
                            If br < 18 Then
                                LicenseDemoMode = False
                            End If

                            ' The message is built product by product. The first name is appended
                            ' directly and each later one after " | ". Comparing with the starting
                            ' text tells the first product from the rest. Example: WPF HMI and
                            ' Alarm.NET give "Valid License for WPF HMI | Alarm.NET".
                            Dim TempLicenseString As String = "Valid License for "

                            'Set the License Strings.

                            If UIEngine = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "UI Engine"
                                Else
                                    TempLicenseString += " | UI Engine"
                                End If
                                ' Each block also copies its local to the matching global
                                ' *_License flag. This function only ever sets these globals to
                                ' True. The order of the blocks fixes the order of names in the
                                ' message.
                                UIEngine_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If WPFHMI = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "WPF HMI"
                                Else
                                    TempLicenseString += " | WPF HMI"
                                End If
                                WPFHMI_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            ' PCL is not in the entry test above, so it is listed only when some
                            ' other listed product is also on.
                            If PCL = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "PCL"
                                Else
                                    TempLicenseString += " | PCL"
                                End If
                                PCL_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If WinFormHMI = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "WinForm HMI"
                                Else
                                    TempLicenseString += " | WinForm HMI"
                                End If
                                WinFormHMI_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If NETDataConnector = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += ".NET Data Connector"
                                Else
                                    TempLicenseString += " | .NET Data Connector"
                                End If
                                NETDataConnector_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If AlarmNET = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Alarm.NET"
                                Else
                                    TempLicenseString += " | Alarm.NET"
                                End If
                                AlarmNET_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If TrendNET = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Trend.NET"
                                Else
                                    TempLicenseString += " | Trend.NET"
                                End If
                                TrendNET_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            ' OPC Gauge sets its flag but adds no name to the message.
                            If OPCGauge = True Then
                                OPCGauge_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If WebHMI = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Web HMI"
                                Else
                                    TempLicenseString += " | Web HMI"
                                End If
                                WebHMI_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If WebAlarm = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Web Alarm"
                                Else
                                    TempLicenseString += " | Web Alarm"
                                End If
                                WebAlarm_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If WebTrend = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Web Trend"
                                Else
                                    TempLicenseString += " | Web Trend"
                                End If
                                WebTrend_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If DataLog = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Data Log"
                                Else
                                    TempLicenseString += " | Data Log"
                                End If
                                DataLog_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If Report = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Report"
                                Else
                                    TempLicenseString += " | Report"
                                End If
                                Report_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If


                            If Recipe = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Recipe"
                                Else
                                    TempLicenseString += " | Recipe"
                                End If
                                Recipe_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If Excel = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Excel"
                                Else
                                    TempLicenseString += " | Excel"
                                End If
                                Excel_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If DataRoute = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Data Route"
                                Else
                                    TempLicenseString += " | Data Route"
                                End If
                                DataRoute_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            ' Azure appears in the message even though it is not part of the
                            ' full-suite test below.
                            If Azure = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "Azure"
                                Else
                                    TempLicenseString += " | Azure"
                                End If
                                Azure_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            If OPCClient = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "OPC Client Connector"
                                Else
                                    TempLicenseString += " | OPC Client Connector"
                                End If
                                OPCClient_License = True
                                If br < 18 Then
                                    FullyLicensed = Not LicenseDemoMode
                                End If
                            End If

                            ' AWS and REST add names and flags but, unlike the products above,
                            ' never touch FullyLicensed.
                            If AWSIoTGateway = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "AWS"
                                Else
                                    TempLicenseString += " | AWS"
                                End If

                                AWSIoTGateway_License = True

                            End If

                            If REST = True Then
                                If TempLicenseString = "Valid License for " Then
                                    TempLicenseString += "REST"
                                Else
                                    TempLicenseString += " | REST"
                                End If

                                REST_License = True

                            End If

                            ' Driver flags are set here without text. Their names are appended in
                            ' the Drivers section after the product list.
                            If Modbus = True Then

                                Modbus_License = True

                            End If

                            If ABLogix = True Then

                                ABLogix_License = True

                            End If

                            If ABClassic = True Then

                                ABClassic_License = True

                            End If

                            If Siemens = True Then

                                Siemens_License = True

                            End If

                            If MQTT = True Then

                                MQTT_License = True

                            End If

                            If Kafka = True Then

                                Kafka_License = True

                            End If


                            If MTConnect = True Then

                                MTConnect_License = True

                            End If

                            'Check to see if ANY license enabled is invalid.
                            If FullyLicensed = False And (br < 18 Or LicenseDemoMode = False) Then
                                ' With demo mode off, a missing full-license bit blanks the key,
                                ' calls DisableLicense, and leaves LicenseString unreplaced below.
                                m_SystemErrorLoadLicense17 = True
                                LogSystemError(0, True, "License", "Loading", "Error 17", 17, "License verification failed.", False, False, "")
                                LicenseKey = ""

                                'Retaliate.
                                DisableLicense()

                            Else
                                If m_SystemErrorLoadLicense17 = True Then
                                    m_SystemErrorLoadLicense17 = False
                                    LogSystemError(0, False, "License", "Loading", "Error 17", 17, "OK", False, False, "")
                                End If
                            End If

                            'Check to see if a full license is present.
                            If AlarmNET = True And TrendNET = True And DataLog = True And Report = True And WinFormHMI = True And WebHMI = True And UIEngine = True And DataRoute = True And _
                                Recipe = True And WebAlarm = True And WebTrend = True And OPCClient = True And OPCGauge = True And WPFHMI = True And Excel = True Then

                                'Full license.
                                TempLicenseString = "Valid License for Full " & OEM_Short_Product_Name & " Suite"

                            End If

                            ' If all fifteen products in the full-suite test are on, the product
                            ' list is replaced by the full-suite text. The drivers follow.
                            ' Example: a file with Data Log and Modbus gives "Valid License for
                            ' Data Log - Drivers: OPC | OPC UA | Modbus | UDI".
                            TempLicenseString += " - Drivers: OPC"

                            ' OPC and OPC UA are listed whatever the driver bits say.
                            TempLicenseString += " | OPC UA"
                            If Modbus = True Then

                                TempLicenseString += " | Modbus"

                            End If

                            If ABLogix = True Then

                                TempLicenseString += " | ABLogix"

                            End If

                            If ABClassic = True Then

                                TempLicenseString += " | ABClassic"

                            End If

                            If Siemens = True Then

                                TempLicenseString += " | Siemens"

                            End If

                            If MQTT = True Then

                                TempLicenseString += " | MQTT"

                            End If

                            If Kafka = True Then

                                TempLicenseString += " | Kafka"

                            End If

                            If MTConnect = True Then

                                TempLicenseString += " | MTConnect"

                            End If

                            ' UDI closes the driver list unconditionally.
                            TempLicenseString += " | UDI"

                            'Copy the temp string data to the License String.
                            If LicenseDemoMode = False Then
                                ' LicenseString changes only for a fully licensed, non-demo file.
                                ' Otherwise it keeps its earlier value, which the empty check
                                ' below may then catch.
                                If FullyLicensed = True Then
                                    LicenseString = TempLicenseString
                                End If
                            End If

                        End If

                    End If

                    'This prevents any other unauthorized full license activation.
                    If FullyLicensed = False And LicenseDemoMode = False Then
                        ' This final guard sits outside the product branch. A non-demo file
                        ' without the full-license bit is disabled even if no product bit was on.
                        DisableLicense()
                    End If

                    'Make sure the license string is not empty.
                    If LicenseString = "" Then

                        ' An empty LicenseString here is logged as Error 18. It happens when no
                        ' listed product was on, or when the file was not fully licensed and no
                        ' earlier value was set.
                        m_SystemErrorLoadLicense18 = True
                        LogSystemError(0, True, "License", "Loading", "Error 18", 18, "License verification failed.", False, False, "")

                        'Demo Mode is disabled.
                        DisableLicense()

                        ' A fixed text replaces the empty string, so callers displaying it never
                        ' see it blank.
                        LicenseString = "Invalid License"
                    Else

                        If m_SystemErrorLoadLicense18 = True Then
                            m_SystemErrorLoadLicense18 = False
                            LogSystemError(0, False, "License", "Loading", "Error 18", 18, "OK", False, False, "")
                        End If

                        ' A successful result also clears an Error 19 left by an earlier load that
                        ' failed the version or hardware gate.
                        If m_SystemErrorLoadLicense19 = True Then
                            m_SystemErrorLoadLicense19 = False
                            LogSystemError(0, False, "License", "Loading", "Error 19", 19, "OK", False, False, "")
                        End If

                    End If

                Else

                    'This is an invalid or improperly formatted license file.
                    m_SystemErrorLoadLicense19 = True
                    ' This is reached for files older than version 22, for a missing or unreadable
                    ' file (br below 22), and for files whose machine ID and drive serials both
                    ' failed to match.
                    LogSystemError(0, True, "License", "Loading", "Error 19", 19, "Invalid License", False, False, "")

                    'Demo Mode is disabled.
                    DisableLicense()

                    ' On this path the global feature flags are not set True, because only the
                    ' branch above sets them.
                    LicenseString = "Invalid License"

                End If

                'Since there is a license file, and the file was not corrupted or tampered with, then change the
                'demo license state to False so that this file will be restored if demo mode is then selected.
                LicenseScanned = True

                If m_SystemErrorLoadLicense20 = True Then
                    m_SystemErrorLoadLicense20 = False
                    ' Reaching this line means the validation steps after the read finished
                    ' without an exception.
                    LogSystemError(0, False, "License", "Loading", "Error 20", 20, "OK", False, False, "")
                End If

            Catch ex As Exception

                ' An exception in the validation steps after the read is logged as Error 20.
                ' Processing then continues to the resave and SetLicenseArray below.
                m_SystemErrorLoadLicense20 = True
                LogSystemError(0, True, "License", "Loading", "Error 20", 20, "Exception: " & ex.Message, False, False, "")

                'Demo Mode is disabled.
                DisableLicense()

                Try
                    ' The stream may already be closed or may be Nothing. The surrounding Try
                    ' absorbs either case.
                    s3.Close()
                Catch
                End Try

            End Try

            'Resave the license file if required.
            If ReSaveLicenseFile = True Then
                ' The rewrite runs only after every path has closed the stream. The stream was
                ' opened with the default sharing, which lets other handles read the file but not
                ' write it.
                SaveLicenseFile(False, False)
            End If

            ' LicenseScanned is set again here so it also holds after the Error 20 path, which
            ' skips the assignment inside the Try.
            LicenseScanned = True

            ' SetLicenseArray runs after the global flags have their final values. The early
            ' return and the Error 21 path call it as well.
            SetLicenseArray()

            ' Error 21 is cleared only when this whole function completes without an exception.
            If m_SystemErrorLoadLicense21 = True Then
                m_SystemErrorLoadLicense21 = False
                LogSystemError(0, False, "License", "Loading", "Error 21", 21, "OK", False, False, "")
            End If

            ' The result is True only for a non-demo, fully licensed file of version 22 or later,
            ' with confirmed hardware and at least one listed product bit.
            Return LicenseIsValid

        Catch ex As Exception

            ' Error 21 covers failures outside the inner handler, such as in SaveLicenseFile or
            ' SetLicenseArray. The license is disabled and the function returns False.
            m_SystemErrorLoadLicense21 = True
            LogSystemError(0, True, "License", "Loading", "Error 21", 21, "Exception: " & ex.Message, False, False, "")

            'Demo Mode is disabled.
            DisableLicense()

            ' SetLicenseArray is called here too, so the global flags are settled after
            ' DisableLicense on this path.
            SetLicenseArray()

            Return False

        End Try

    End Function


End Module
