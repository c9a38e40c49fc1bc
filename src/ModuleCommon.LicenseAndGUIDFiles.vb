Option Explicit On
Option Strict Off
Option Compare Binary

Imports System.Management
Imports ToolboxVb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary

Partial Module ModuleCommon
    ''' <summary>
    ''' Shell used on Linux to run the commands whose output GetMotherBoardSerialNumber turns into a
    ''' machine identifier.
    ''' </summary>
    Private _shell As ToolBox.Bridge.ShellConfigurator
#Region "     Licensing"

    ''' <summary>
    ''' Set while SaveLicenseFile runs; a later caller polls it every 100 ms and only goes ahead
    ''' once it is cleared again.
    ''' </summary>
    Friend m_InSaveLicenseFile As Boolean
    ''' <summary>
    ''' Limits written by SaveLicenseFile, in this order, right after the tag, client and container
    ''' counts.
    ''' </summary>
    Friend RestrictedNumberOfAlarmWindows As Integer
    Friend RestrictedNumberOfDataLoggingGroups As Integer
    Friend RestrictedNumberOfAlarmLoggingGroups As Integer
    Friend RestrictedNumberOfAlarmNotificationGroups As Integer
    Friend RestrictedNumberOfRecipes As Integer
    Friend RestrictedNumberOfReports As Integer

    ''' <summary>
    ''' Feeds index 14 of m_LicenseArray and position 13 of the license flag string.
    ''' </summary>
    Public OPCGauge_License As Boolean
    ''' <summary>
    ''' Feeds index 25 of m_LicenseArray and position 26 of the license flag string.
    ''' </summary>
    Public PCL_License As Boolean

    Private m_UpdateAllLicenses As Boolean
    ''' <summary>
    ''' Thirty-seven slots, indexes 0 to 36, all filled by SetLicenseArray at fixed positions.
    ''' </summary>
    Private m_LicenseArray(36) As Object

    ''' <summary>
    ''' Copies the license state into m_LicenseArray by position: indexes 0 to 2 get fixed values, 3
    ''' to 27 and 35 to 36 the per-feature flags, and 28 to 34 the demo flag, license serial number,
    ''' tag and client limits, and the expiration month, day and year. Anything that reads the array
    ''' depends on these positions. Both update flags are raised only after every slot has been
    ''' written.
    ''' </summary>
    Private Sub SetLicenseArray()
        m_LicenseArray(0) = 2
        m_LicenseArray(1) = "HEKWN37813"
        m_LicenseArray(2) = True
        m_LicenseArray(3) = AlarmNET_License 'AlarmNET
        m_LicenseArray(4) = TrendNET_License 'TrendNET
        m_LicenseArray(5) = DataLog_License 'DataLog
        m_LicenseArray(6) = Report_License
        m_LicenseArray(7) = DataRoute_License
        m_LicenseArray(8) = DataRoute_License 'DataRoute
        m_LicenseArray(9) = WebHMI_License
        m_LicenseArray(10) = Recipe_License
        m_LicenseArray(11) = WebAlarm_License
        m_LicenseArray(12) = WebTrend_License
        m_LicenseArray(13) = OPCClient_License
        m_LicenseArray(14) = OPCGauge_License
        m_LicenseArray(15) = NETDataConnector_License
        m_LicenseArray(16) = WPFHMI_License
        m_LicenseArray(17) = Excel_License
        m_LicenseArray(18) = Modbus_License
        m_LicenseArray(19) = ABLogix_License
        m_LicenseArray(20) = ABClassic_License
        m_LicenseArray(21) = Siemens_License
        m_LicenseArray(22) = MQTT_License
        m_LicenseArray(23) = AWSIoTGateway_License
        m_LicenseArray(24) = REST_License
        m_LicenseArray(25) = PCL_License
        m_LicenseArray(26) = Azure_License
        m_LicenseArray(27) = MTConnect_License
        m_LicenseArray(28) = LicenseDemoMode
        m_LicenseArray(29) = LicenseSerialNumber
        m_LicenseArray(30) = RestrictedNumberOfTags
        m_LicenseArray(31) = RestrictedNumberOfClients
        m_LicenseArray(32) = ExpirationMonth
        m_LicenseArray(33) = ExpirationDay
        m_LicenseArray(34) = ExpirationYear
        m_LicenseArray(35) = UIEngine_License
        m_LicenseArray(36) = Kafka_License

        m_UpdateAllLicenses = True
        m_UpdateLicenses = True
    End Sub
    ''' <summary>
    ''' Writes the license state with BinaryFormatter as a fixed sequence of values, so a reader has
    ''' to take them back in exactly this order and with the same types. On Windows the file goes
    ''' into the OEM ConfigFiles folder under common application data; on other systems it goes into
    ''' a ConfigFiles folder beside the executable. Nothing is written while the serial number is
    ''' expired unless OverrideSerialNumberExpired is True. Every failure is swallowed, so the
    ''' caller cannot tell whether the file was written.
    ''' </summary>
    Friend Sub SaveLicenseFile(ByVal OverrideSerialNumberExpired As Boolean, ByVal ForceNewRandomNumber As Boolean)
        Dim LicenseFile As FileStream

        ' Waits for a save already in progress before claiming the flag for this one.
        Do While m_InSaveLicenseFile
            System.Threading.Thread.Sleep(100)
        Loop
        m_InSaveLicenseFile = True
        Try
            ' The flag has to be cleared here because Exit Sub skips the reset at the end of the
            ' method.
            If SerialNumberExpired And OverrideSerialNumberExpired = False Then
                m_InSaveLicenseFile = False
                Exit Sub
            End If

            Try
                Dim UsePRogramData As Boolean
                UsePRogramData = False
                Dim PD_Folder As String = ""
                Dim NonWin_Folder As String = ""

                If WinOS Then
                    PD_Folder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles"
                    UsePRogramData = True
                Else
                    ' BaseDirectory ends with a separator, and dropping its last character lets
                    ' one be appended again, so "app/" becomes "app".
                    NonWin_Folder = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.Length - 1)
                End If

                ' Errors creating the folder are ignored; if the folder is missing, opening the
                ' file fails later, and that failure is swallowed as well.
                Try
                    If UsePRogramData Then
                        If Directory.Exists(PD_Folder) = False Then
                            Directory.CreateDirectory(PD_Folder)
                        End If
                    Else
                        If Directory.Exists(NonWin_Folder & Path.DirectorySeparatorChar & "ConfigFiles") = False Then
                            Directory.CreateDirectory(NonWin_Folder & Path.DirectorySeparatorChar & "ConfigFiles")
                        End If
                    End If
                Catch
                End Try

                Dim BF As New BinaryFormatter
                BF.Binder = TypeOnlyBinder.Default
                Dim FileVersion As Integer

                ' Written first so that a reader can tell which layout follows; this writer always
                ' produces version 32.
                FileVersion = 32

                Dim LicenseString As String
                Dim TempSerialNumber As String
                Dim TrueSerialNumber As String
                ' The digit-only form, from False, is stored in clear further down; the full form,
                ' from True, is fetched again later for its own encrypted entry.
                TempSerialNumber = GetMotherBoardSerialNumber(False)
                TrueSerialNumber = GetMotherBoardSerialNumber(True)

                ' Builds a 30-character string with one "1" or "0" per position, in an order that
                ' a reader has to decode by position. In demo mode every feature position reads
                ' "0". For example, if only AlarmNET and TrendNET are licensed and demo mode is
                ' off, the string starts "11" followed by zeros, with FullyLicensed deciding
                ' position 18.
                LicenseString = ""
                If AlarmNET_License = True And LicenseDemoMode = False Then
                    LicenseString = "1"
                Else
                    LicenseString = "0"
                End If
                If TrendNET_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If DataLog_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If Report_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If WinFormHMI_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If WebHMI_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If DataRoute_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If Recipe_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If NETDataConnector_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If WebAlarm_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If WebTrend_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If OPCClient_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If OPCGauge_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If WPFHMI_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If Excel_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                ' Position 16 is always "0"; it keeps its slot so that every later position keeps
                ' its index.
                LicenseString &= "0"  'Old Plugins License
                ' Position 17 is the demo flag itself, the only position that demo mode sets to
                ' "1".
                If LicenseDemoMode = True Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                ' Position 18 copies FullyLicensed directly and does not apply the demo check.
                If FullyLicensed = True Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If Modbus_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If ABLogix_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If ABClassic_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If Siemens_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If MQTT_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If AWSIoTGateway_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If REST_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If PCL_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If Azure_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If MTConnect_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                ' Kafka comes before UIEngine at positions 29 and 30, the reverse of their order
                ' in m_LicenseArray.
                If Kafka_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If
                If UIEngine_License = True And LicenseDemoMode = False Then
                    LicenseString &= "1"
                Else
                    LicenseString &= "0"
                End If

                Try
                    If WinOS Then
                        ' FileMode.Create replaces any existing file of that name instead of
                        ' appending to it.
                        LicenseFile = New FileStream(PD_Folder & Path.DirectorySeparatorChar & OEM_LicenseFile, FileMode.Create)
                    Else
                        LicenseFile = New FileStream(NonWin_Folder & Path.DirectorySeparatorChar & "ConfigFiles" & Path.DirectorySeparatorChar & OEM_LicenseFile, FileMode.Create)
                    End If
                    BF.Serialize(LicenseFile, FileVersion)
                    Dim e As New ClassSecEncrypt("h32DGgwhewtr257gsDGhwet2y5Dewht")
                    ' The flag string goes through EncryptLicenseString and then ClassSecEncrypt,
                    ' so reading it back means undoing both steps in reverse order.
                    BF.Serialize(LicenseFile, e.EncryptData(EncryptLicenseString(LicenseString)))
                    BF.Serialize(LicenseFile, TempSerialNumber)
                    BF.Serialize(LicenseFile, "")
                    BF.Serialize(LicenseFile, "")
                    BF.Serialize(LicenseFile, LicenseSerialNumber)
                    ' The counts and limits follow in a fixed order, and each is serialized with
                    ' the type of its own variable.
                    BF.Serialize(LicenseFile, RestrictedNumberOfTags)
                    BF.Serialize(LicenseFile, RestrictedNumberOfClients)
                    BF.Serialize(LicenseFile, NumberOfContainers)
                    BF.Serialize(LicenseFile, RestrictedNumberOfAlarmWindows)
                    BF.Serialize(LicenseFile, RestrictedNumberOfDataLoggingGroups)
                    BF.Serialize(LicenseFile, RestrictedNumberOfAlarmLoggingGroups)
                    BF.Serialize(LicenseFile, RestrictedNumberOfAlarmNotificationGroups)
                    BF.Serialize(LicenseFile, RestrictedNumberOfRecipes)
                    BF.Serialize(LicenseFile, RestrictedNumberOfReports)
                    BF.Serialize(LicenseFile, ExpirationMonth)
                    BF.Serialize(LicenseFile, ExpirationDay)
                    BF.Serialize(LicenseFile, ExpirationYear)
                    ' The license key follows, then two fixed integers, 4 and 0, and only after
                    ' them the encrypted date entries.
                    BF.Serialize(LicenseFile, LicenseKey)
                    BF.Serialize(LicenseFile, 4)
                    BF.Serialize(LicenseFile, 0)

                    Dim LicenseExpirationString As String
                    ' Year, month and day are padded to 4, 2 and 2 digits, so for years up to 9999
                    ' the result always has 8 digits; for example, month 3 becomes "03".
                    LicenseExpirationString = ExpirationYear.ToString("0000")
                    LicenseExpirationString &= ExpirationMonth.ToString("00")
                    LicenseExpirationString &= ExpirationDay.ToString("00")

                    Dim sLStr As New ClassSecEncrypt("CDSFhtehah3258hsaDFHkhw")
                    BF.Serialize(LicenseFile, sLStr.EncryptData(EncryptLicenseString(LicenseExpirationString)))

                    ' The same variable is reused for the save time, 12 digits in local time,
                    ' which is encrypted with a third key.
                    LicenseExpirationString = Date.Now.ToString("yyyyMMddHHmm")

                    Dim sCStr As New ClassSecEncrypt("sNe346Nd46ds523Jdew3Nt3")
                    BF.Serialize(LicenseFile, sCStr.EncryptData(EncryptLicenseString(LicenseExpirationString)))

                    Dim TempMotherBoardSerialNumber As String
                    Dim sM2Str As ClassSecEncrypt
                    ' This goes through ClassSecEncrypt only, because EncryptLicenseString parses
                    ' its chunks with Convert.ToInt64 and so accepts digit strings only.
                    TempMotherBoardSerialNumber = GetMotherBoardSerialNumber(True)
                    sM2Str = New ClassSecEncrypt("agn4thhghngKWLjjqrtn")
                    BF.Serialize(LicenseFile, sM2Str.EncryptData(TempMotherBoardSerialNumber))

                    Dim SerialNumbers() As UInt32
                    Dim iSerial As Integer
                    Dim BackupSerialNumberString As String
                    Dim sM3Str As ClassSecEncrypt

                    ' Starts empty, so a save on a system other than Windows still writes a count
                    ' of 0 and no drive entries.
                    ReDim SerialNumbers(-1)
                    If WinOS Then
                        SerialNumbers = identifierForDrives()
                    End If

                    ' A count comes first so that a reader knows how many UInt32 values follow.
                    BF.Serialize(LicenseFile, SerialNumbers.GetLength(0))
                    For iSerial = 0 To SerialNumbers.GetLength(0) - 1
                        BF.Serialize(LicenseFile, SerialNumbers(iSerial))
                    Next
                    BackupSerialNumberString = ""
                    sM3Str = New ClassSecEncrypt("ah42ihgha84t83h3324hgqh4")
                    BF.Serialize(LicenseFile, sM3Str.EncryptData(BackupSerialNumberString))

                    ' On failure the catch blocks close the stream inside their own Try, because
                    ' opening it may itself have been the step that failed.
                    LicenseFile.Close()
                Catch
                    Try
                        LicenseFile.Close()
                    Catch
                    End Try
                End Try

            Catch ex As Exception
                Try
                    LicenseFile.Close()
                Catch
                End Try
            End Try

        Catch ex As Exception
        End Try
        ' Reached after success and after any caught failure, so a failed save does not block
        ' later saves.
        m_InSaveLicenseFile = False


    End Sub
    ''' <summary>
    ''' Turns a digit string into another digit string. The input is cut into chunks of up to 17
    ''' digits, and a "1" is put in front of each chunk so that leading zeros survive
    ''' Convert.ToInt64; the prefixed chunk of at most 18 digits fits in a Long. Each chunk is XORed
    ''' with a leading part of a fixed mask chosen by digit count. An empty input returns an empty
    ''' string, and input that is not digits makes Convert.ToInt64 throw.
    ''' </summary>
    Friend Function EncryptLicenseString(ByVal InputString As String) As String
        Dim PStr As String
        Dim PInt As Long
        Dim SInt As Long
        Dim TInt As Long
        Dim Tstr As String
        Dim iSet As Integer
        Dim iStr As Integer

        PStr = InputString
        SInt = 735925769315135742
        EncryptLicenseString = ""

        Do Until PStr = ""
            ' Example: a 30-digit input gives a first chunk of 17 digits, 18 with the prefix, and
            ' then a last chunk of 13 digits; any input of 17 digits or fewer is a single chunk.
            If PStr.Length > 17 Then
                Tstr = "1" & PStr.Substring(0, 17)
                PStr = PStr.Remove(0, 17)
                iSet = 18
            Else
                Tstr = "1" & PStr
                ' For the last chunk the starting mask length is the digit count before the prefix
                ' is added, for example 13 for a 14-digit prefixed value.
                iSet = PStr.Length
                PStr = ""
            End If
            iStr = iSet
            TInt = Convert.ToInt64(Tstr)
            ' Each pass XORs the unchanged chunk value with the mask whose digit count is iStr.
            ' The loop stops once the result has exactly as many digits as the mask just used;
            ' otherwise it retries with the result's length. iSet serves only as the stop flag.
            Do While iSet > 0
                Select Case iStr
                    Case 18 : PInt = 735925769315135742
                    Case 17 : PInt = 73592576931513574
                    Case 16 : PInt = 7359257693151357
                    Case 15 : PInt = 735925769315135
                    Case 14 : PInt = 73592576931513
                    Case 13 : PInt = 7359257693151
                    Case 12 : PInt = 735925769315
                    Case 11 : PInt = 73592576931
                    Case 10 : PInt = 7359257693
                    Case 9 : PInt = 735925769
                    Case 8 : PInt = 73592576
                    Case 7 : PInt = 7359257
                    Case 6 : PInt = 735925
                    Case 5 : PInt = 73592
                    Case 4 : PInt = 7359
                    Case 3 : PInt = 735
                    Case 2 : PInt = 73
                    Case 1 : PInt = 7
                    Case 0 : PInt = 0
                    Case Else : PInt = 0
                End Select
                Tstr = (TInt Xor PInt).ToString
                If iStr = Tstr.Length Then iSet = 0
                iStr = Tstr.Length
            Loop
            Tstr = (TInt Xor PInt).ToString
            ' Every chunk except the last is right-padded with zeros to 18 digits, so the decoder
            ' can cut the output every 18 characters; the last chunk keeps its own length.
            If PStr <> "" Then
                Do While Tstr.Length < 18
                    Tstr &= "0"
                Loop
            End If
            EncryptLicenseString &= Tstr
        Loop

    End Function
    ''' <summary>
    ''' Works back through the encoding: the input is cut into 18-character pieces plus a shorter
    ''' remainder, each piece is XORed with the mask whose digit count equals the piece's length,
    ''' and the first character of each result is dropped as the "1" prefix. Exceptions from
    ''' Convert.ToInt64 on input that is not digits are not caught here.
    ''' </summary>
    Friend Function DecryptLicenseString(ByVal InputString As String) As String
        Dim PStr As String
        Dim PInt As Long
        Dim SInt As Long
        Dim TInt As Long
        Dim Tstr As String
        Dim iSet As Integer
        Dim iStr As Integer

        SInt = 735925769315135742
        PStr = InputString
        DecryptLicenseString = ""
        Do Until PStr = ""
            If PStr.Length > 18 Then
                iSet = 18
                Tstr = PStr.Substring(0, 18)
                PStr = PStr.Remove(0, 18)
            Else
                iSet = PStr.Length
                Tstr = PStr
                PStr = ""
            End If
            TInt = Convert.ToInt64(Tstr)
            ' The mask is chosen by the piece's length alone; for example, a 14-character last
            ' piece uses the 14-digit mask.
            Select Case iSet
                Case 18 : SInt = 735925769315135742
                Case 17 : SInt = 73592576931513574
                Case 16 : SInt = 7359257693151357
                Case 15 : SInt = 735925769315135
                Case 14 : SInt = 73592576931513
                Case 13 : SInt = 7359257693151
                Case 12 : SInt = 735925769315
                Case 11 : SInt = 73592576931
                Case 10 : SInt = 7359257693
                Case 9 : SInt = 735925769
                Case 8 : SInt = 73592576
                Case 7 : SInt = 7359257
                Case 6 : SInt = 735925
                Case 5 : SInt = 73592
                Case 4 : SInt = 7359
                Case 3 : SInt = 735
                Case 2 : SInt = 73
                Case 1 : SInt = 7
                Case 0 : SInt = 0
                Case Else : SInt = 0
            End Select
            PInt = TInt Xor SInt
            Tstr = PInt.ToString
            Tstr = Tstr.Remove(0, 1)
            DecryptLicenseString &= Tstr
        Loop
    End Function
    ''' <summary>
    ''' Reads the host GUID file that SaveGUIDFile writes. When the board identifier stored in it
    ''' equals the current one, it sets InstanceGUID to the stored GUID joined with the current
    ''' identifier. On Windows only the copy under common application data is read; elsewhere only
    ''' the copy in ConfigFiles beside the executable is read. All errors are swallowed, and
    ''' InstanceGUID is left as it was unless the match is found.
    ''' </summary>
    Friend Sub LoadGUIDFile()
        Dim FileVersion As Integer
        Dim FileError As Boolean
        Dim NoPRogramDataFolder As Boolean
        Dim NoProgramDataFile As Boolean
        Dim ProgramDataFileExists As Boolean
        Dim PD_Folder As String
        Dim NonWin_Folder As String
        Dim TempMotherBoardSerialNumber As String
        Dim TempGUIDSerialNumber As String
        Dim TempNewStartInstanceGUID As String

        Try
            FileError = False
            Try
                NoPRogramDataFolder = False
                NoProgramDataFile = False
                ProgramDataFileExists = False
                PD_Folder = ""
                If WinOS Then
                    PD_Folder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles"
                End If

                ' BaseDirectory ends with a separator, so dropping the last character gives a
                ' folder to which one can be appended again.
                NonWin_Folder = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.Length - 1)

                If WinOS Then
                    If Directory.Exists(PD_Folder) Then
                        If File.Exists(PD_Folder & Path.DirectorySeparatorChar & OEM_Short_Product_Name & ".LicenseHostGUID") Then
                            ProgramDataFileExists = True
                        End If
                    End If
                End If

                TempNewStartInstanceGUID = ""

                Dim LicenseFile As FileStream
                Dim BF As New BinaryFormatter
                Dim FV As Integer
                BF.Binder = TypeOnlyBinder.Default

                ' Two attempts, and the first read that succeeds exits the loop. On Windows a file
                ' is opened only on the first pass and only if it was found; when neither branch
                ' opens a stream, the read fails and the catch moves on to the next pass.
                For iV = 0 To 1
                    Try
                        If iV = 0 And ProgramDataFileExists Then
                            LicenseFile = New FileStream(PD_Folder & Path.DirectorySeparatorChar & OEM_Short_Product_Name & ".LicenseHostGUID", FileMode.Open)
                        ElseIf iV = 0 And NoProgramDataFile Then
                        ElseIf WinOS = False Then
                            LicenseFile = New FileStream(NonWin_Folder & Path.DirectorySeparatorChar & "ConfigFiles" & Path.DirectorySeparatorChar & OEM_Short_Product_Name & ".LicenseHostGUID", FileMode.Open)
                        Else
                        End If

                        ' The order of reads must match SaveGUIDFile: version, board identifier,
                        ' GUID. Any version of 1 or more is read with this layout.
                        FV = BF.Deserialize(LicenseFile)

                        If FV >= 1 Then
                            TempMotherBoardSerialNumber = BF.Deserialize(LicenseFile)
                            TempNewStartInstanceGUID = BF.Deserialize(LicenseFile)
                            ' The flag is set when the stored identifier matches this machine, and
                            ' only in that case is InstanceGUID rebuilt below.
                            If TempMotherBoardSerialNumber = GetMotherBoardSerialNumber(True) Then
                                FileError = True
                            End If
                        End If
                        LicenseFile.Close()
                        Exit For
                    Catch
                        Try
                            LicenseFile.Close()
                        Catch
                        End Try

                    End Try
                Next

                If FileError Then
                    Try
                        TempGUIDSerialNumber = GetMotherBoardSerialNumber(True)
                        ' The two values are joined without a separator, so a stored GUID "G" and
                        ' an identifier "S" give "GS".
                        InstanceGUID = TempNewStartInstanceGUID & TempGUIDSerialNumber
                    Catch
                        ' If getting the identifier again fails, the stored GUID is used on its
                        ' own.
                        InstanceGUID = TempNewStartInstanceGUID
                    End Try
                End If
            Catch ex As Exception
            End Try
        Catch exx As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes version 1, the current full board identifier and NewStartInstanceGUID, in the order
    ''' that LoadGUIDFile reads them. On Windows with the ProgramData folder available, the first
    ''' pass writes there and the second writes a copy beside the executable; without that folder,
    ''' only the copy beside the executable is written. Elsewhere the single file goes into
    ''' ConfigFiles beside the executable. Errors are swallowed.
    ''' </summary>
    Friend Sub SaveGUIDFile()
        Dim NoPRogramDataFolder As Boolean

        Dim PD_Folder As String
        Dim NonWin_Folder As String

        Try
            Dim LicenseFile As FileStream
            Dim BF As New BinaryFormatter
            BF.Binder = TypeOnlyBinder.Default
            Dim FileVersion As Integer

            NoPRogramDataFolder = False

            PD_Folder = ""
            If WinOS Then
                PD_Folder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles"
            End If

            NonWin_Folder = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.Length - 1)

            If WinOS Then
                If Directory.Exists(PD_Folder) = False Then
                    Try
                        Directory.CreateDirectory(PD_Folder)
                        If Directory.Exists(PD_Folder) Then
                            ' The flag is True when the ProgramData folder exists or was just
                            ' created, and it decides whether the first pass writes there.
                            NoPRogramDataFolder = True
                        End If
                    Catch

                    End Try
                Else
                    NoPRogramDataFolder = True
                End If
            Else
                If Directory.Exists(NonWin_Folder & Path.DirectorySeparatorChar & "ConfigFiles") = False Then
                    Try
                        Directory.CreateDirectory(NonWin_Folder & Path.DirectorySeparatorChar & "ConfigFiles")
                    Catch
                    End Try
                End If


            End If

            For iV = 0 To 1
                Try
                    If iV = 0 And NoPRogramDataFolder Then
                        LicenseFile = New FileStream(PD_Folder & Path.DirectorySeparatorChar & OEM_Short_Product_Name & ".LicenseHostGUID", FileMode.Create)
                    ElseIf WinOS Then
                        LicenseFile = New FileStream(NonWin_Folder & Path.DirectorySeparatorChar & OEM_Short_Product_Name & ".LicenseHostGUID", FileMode.Create)
                    Else
                        LicenseFile = New FileStream(NonWin_Folder & Path.DirectorySeparatorChar & "ConfigFiles" & Path.DirectorySeparatorChar & OEM_Short_Product_Name & ".LicenseHostGUID", FileMode.Create)
                    End If

                    FileVersion = 1

                    Dim TempMotherBoardSerialNumber As String
                    Dim TempNewStartInstanceGUID As String
                    ' The full form, from True, is the same form that LoadGUIDFile compares
                    ' against.
                    TempMotherBoardSerialNumber = GetMotherBoardSerialNumber(True)
                    TempNewStartInstanceGUID = NewStartInstanceGUID

                    BF.Serialize(LicenseFile, FileVersion)
                    BF.Serialize(LicenseFile, TempMotherBoardSerialNumber)
                    BF.Serialize(LicenseFile, TempNewStartInstanceGUID)
                    LicenseFile.Close()
                    ' Without the ProgramData folder a single file is written and the loop ends;
                    ' with that folder the loop goes on to write the second copy.
                    If NoPRogramDataFolder = False Then Exit For
                Catch
                    Try
                        LicenseFile.Close()
                    Catch
                    End Try
                End Try
                ' Also ends the loop after a failed write when the ProgramData folder is not being
                ' used.
                If NoPRogramDataFolder = False Then Exit For

            Next

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Written into the host GUID file by SaveGUIDFile and read back by LoadGUIDFile to build
    ''' InstanceGUID.
    ''' </summary>
    Public NewStartInstanceGUID As String
    ''' <summary>
    ''' While this is True, SaveLicenseFile writes nothing unless it is called with the override
    ''' set.
    ''' </summary>
    Public SerialNumberExpired As Boolean
    ''' <summary>
    ''' Set by LoadGUIDFile to the stored GUID followed by the board identifier when the file
    ''' matches this machine.
    ''' </summary>
    Friend InstanceGUID As String
    ''' <summary>
    ''' Base name of the host GUID file, to which ".LicenseHostGUID" is appended.
    ''' </summary>
    Friend OEM_Short_Product_Name As String
    ''' <summary>
    ''' Name of the license file inside the ConfigFiles folder.
    ''' </summary>
    Friend OEM_LicenseFile As String
    ''' <summary>
    ''' Folder under common application data that holds ConfigFiles on Windows.
    ''' </summary>
    Friend OEM_ProgramData_Folder As String
    ''' <summary>
    ''' Builds a machine identifier. On Windows the source is the WMI Win32_BaseBoard serial number;
    ''' on Linux it is the hex digits of the disk-by-UUID listing followed by those of the first
    ''' lshw serial line; on any other system the source is empty. True returns the text passed
    ''' through ExtractCharsAndDigits and capped at 255 characters, while False turns it into
    ''' digits. Any exception yields an empty string.
    ''' </summary>
    Friend Function GetMotherBoardSerialNumber(ByVal GetFullSerialNumberAsHex As Boolean) As String
        Try
            Dim tStr As String = ""

            If WinOS Then
                tStr = identifier("Win32_BaseBoard", "SerialNumber")
            ElseIf (LinuxOS) Then
                Try
                    ' The two commands are guarded separately, so if one fails the other still
                    ' contributes its part.
                    tStr = ExtractHexDigits(_shell.Term("ls /dev/disk/by-uuid", ToolBox.Bridge.Output.False, "").stdout)
                Catch
                End Try

                Try
                    ' Appended after the disk part; the "serial:" label is removed before the
                    ' combined text goes through ExtractHexDigits once more.
                    tStr &= _shell.Term("lshw |grep -m1 'serial:'", ToolBox.Bridge.Output.False, "").stdout
                    If tStr.Contains("serial:") Then
                        tStr = tStr.Replace("serial:", "")
                    End If

                    tStr = ExtractHexDigits(tStr)
                Catch
                End Try

            End If
            Dim fStr As String
            If GetFullSerialNumberAsHex Then

                fStr = ExtractCharsAndDigits(tStr)

                ' For example, a 300-character source keeps only its first 255 characters.
                If fStr.Length > 255 Then
                    fStr = fStr.Substring(0, 255)
                End If
                Return fStr
            Else
                ' Short form: a character that CheckIfLong accepts is kept as it is, and any other
                ' character with code 65 to 122 (A to z, including the six symbols between the two
                ' cases) is replaced by its decimal code. For example, a rejected 'A' adds "65"
                ' and a rejected 'b' adds "98"; all other characters are dropped.
                Dim rStr As String = ""
                If tStr <> "" Then
                    Dim ch() As Char = New Char(tStr.Length - 1) {}
                    Dim ChIn() As Char = tStr.ToCharArray
                    Dim oneChar As Char
                    Dim aVal As Integer
                    For Each oneChar In ChIn
                        Try
                            If CheckIfLong(oneChar) Then
                                rStr = rStr & oneChar.ToString
                            Else
                                If oneChar <> "" Then
                                    aVal = Convert.ToInt32(oneChar)
                                    If aVal >= 65 And aVal <= 122 Then
                                        rStr = rStr & aVal.ToString
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                        End Try
                    Next
                End If

                Return rStr
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Lists the serial numbers of the WMI Win32_Volume entries that have a non-empty drive letter
    ''' and DriveType 3, a local disk in WMI's numbering, in the order WMI returns them. A volume
    ''' whose properties fail to read is skipped. If the query itself fails, an empty array is
    ''' returned, which SaveLicenseFile writes as a count of 0.
    ''' </summary>
    Friend Function identifierForDrives() As UInt32()
        Try
            Dim HDScoll As ManagementObjectCollection

            Dim AddSerialNumber As Boolean
            Dim DSerial As UInt32
            Dim DSerials As ArrayList = New ArrayList

            Dim mc As New ManagementClass("Win32_Volume")

            HDScoll = mc.GetInstances

            For Each LogicalDisk As ManagementObject In HDScoll
                Dim iStr As String
                Try
                    AddSerialNumber = False
                    If LogicalDisk IsNot Nothing Then
                        If LogicalDisk("DriveLetter") IsNot Nothing Then
                            iStr = LogicalDisk("DriveLetter").ToString
                            If iStr <> "" Then
                                If CInt(LogicalDisk("DriveType")) = 3 Then
                                    ' The value comes back as Object and is converted to UInt32 by
                                    ' late binding under Option Strict Off.
                                    DSerial = LogicalDisk("SerialNumber")
                                    DSerials.Add(DSerial)
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Dim ErrorString As String
                    ErrorString = ex.Message
                End Try
            Next

            ' ToArray with the element type gives a typed array, which is then cast to UInt32().
            Return DirectCast(DSerials.ToArray(GetType(UInt32)), UInt32())
        Catch ex As Exception
            Return New UInt32(-1) {}
        End Try
    End Function
#End Region
End Module
