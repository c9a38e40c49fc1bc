Imports System.Security.Cryptography

Partial Module ModuleCommon

    ''' <summary>
    ''' Checks a license activation payload step by step and changes the published license only
    ''' after every parsing check passes. Value must be an Object array: element 0 is a key format
    ''' number, element 1 is a fixed marker string and element 2 is the key text. On any failure it
    ''' returns a two-element array of "Error" and a message. On success it returns a one-element
    ''' array holding "Success", so callers must read element 0 before touching element 1.
    ''' </summary>
    Private Function localSetLicenseInfo2(SecUserName As String, SecPasswordEncrypted As String, Value As Object) As String()
        ' ReturnArray(1) declares indexes 0 and 1, so each error return carries a status in slot 0
        ' and a user-facing message in slot 1.
        Dim ReturnArray(1) As String
        '*****************************************************
        'This function describes the License keys to be used in authorizing the servers
        'There is one way the user can turn on a License - send an activation request
        'See if we exceeded the NumberOfTries to enter invalid Key codes
        If m_NumberOfInvalidCPUCodes > 5 Then
            ' This function adds to m_NumberOfInvalidCPUCodes and never lowers it, so once the
            ' count passes 5 every later call is refused here, before credentials are even
            ' checked. Only steps reached after the key is descrambled add to it; credential,
            ' payload-shape, marker, format and prefix failures do not.
            LogSystemError(0, True, "License", "Save Key", "Number Of Tries", 1, "Number of tries execeeded with Invalid License Key, restart " & OEM_Short_Product_Name & " Services to try again after saving all configurations.")
            ReturnArray(0) = "Error"
            ' The message repeats the log text, telling the user that a service restart is needed
            ' before another attempt.
            ReturnArray(1) = "Number of tries execeeded with Invalid License Key, restart " & OEM_Short_Product_Name & " Services to try again after saving all configurations."
            Return ReturnArray
        End If
        ' Credentials are checked against the "KillLicense" request. The same pattern repeats for
        ' every step below: a failure logs with True as the second LogSystemError argument, sets
        ' that step's m_SystemErrorLicenseNN flag and returns. A later pass through the step
        ' clears the flag and logs once with False, so a recovery is reported a single time rather
        ' than on every good call.
        If ValidUserID(SecUserName:=SecUserName, SecPasswordEncrypted:=SecPasswordEncrypted, Request:="KillLicense") = False Then
            LogSystemError(0, True, "License", "Save Key", "Security", 1, "Invalid Security Access for Killing License")
            m_SystemErrorLicense01 = True
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Invalid Security Access for Killing License"
            Return ReturnArray
        Else
            If m_SystemErrorLicense01 = True Then
                m_SystemErrorLicense01 = False
                LogSystemError(0, False, "License", "Save Key", "Security", 1, "Valid User Login")
            End If
        End If
        ' A missing payload is refused here. Without this check, DirectCast below would yield
        ' Nothing and GetLength would throw instead of returning an error array.
        If IsNothing(Value) Then
            LogSystemError(0, True, "License", "Save Key", "License Info 2", 2, "Error Saving License, License Information was Blank")
            m_SystemErrorLicense02 = True
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Saving License, License Information was Blank"
            Return ReturnArray
        Else
            If m_SystemErrorLicense02 = True Then
                m_SystemErrorLicense02 = False
                LogSystemError(0, False, "License", "Save Key", "License Info 2", 2, "License information OK")
            End If
        End If
        Dim License_Demo As Boolean
        ' DirectCast needs Value to be an Object array at runtime; any other type throws
        ' InvalidCastException, which this function does not catch.
        Dim ItemsArray() As Object = DirectCast(Value, Object())
        ' Indexes 0, 1 and 2 are all read below, so fewer than three elements is refused. Extra
        ' elements are ignored.
        If ItemsArray.GetLength(0) < 3 Then
            LogSystemError(0, True, "License", "Save Key", "License Info 3", 3, "Error Saving License, License Information was invalid")
            m_SystemErrorLicense03 = True
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Saving License, License Information was Blank"
            Return ReturnArray
        Else
            If m_SystemErrorLicense03 = True Then
                m_SystemErrorLicense03 = False
                LogSystemError(0, False, "License", "Save Key", "License Info 3", 3, "License information OK")
            End If
        End If
        ' Element 1 must match this fixed marker exactly. The comparison is case-sensitive and
        ' there is no trimming, so a single changed character fails step 4.
        If ItemsArray(1) <> "HEKWN37813" Then
            LogSystemError(0, True, "License", "Save Key", "License Info 4", 4, "Error Saving License, License Information was invalid")
            m_SystemErrorLicense04 = True
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Saving License, License Information was Blank"
            Return ReturnArray
        Else
            If m_SystemErrorLicense04 = True Then
                m_SystemErrorLicense04 = False
                LogSystemError(0, False, "License", "Save Key", "License Info 4", 4, "License information OK")
            End If
        End If
        'Overall Version No for License Key.  Anything we create below Version 2 will fail here.
        'Get the LicenseVersion No
        Dim LicenseKeyVersion As Integer = ItemsArray(0)
        ' ItemsArray(0) was converted to Integer on assignment above, so a value that cannot
        ' convert, such as a non-numeric string, throws rather than reaching this check. Format
        ' numbers 0 and 1 and any negative value are refused with step 5.
        If LicenseKeyVersion < 2 Then
            LogSystemError(0, True, "License", "Save Key", "License Version", 1, "Error Saving License, License Key version is invalid.")
            m_SystemErrorLicense05 = True
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Saving License, License Key version is invalid."
            Return ReturnArray
        Else
            If m_SystemErrorLicense05 = True Then
                m_SystemErrorLicense05 = False
                LogSystemError(0, False, "License", "Save Key", "License Version", 1, "Version OK")
            End If
        End If

        'Get the LicenseKey
        If LicenseKeyVersion >= 1 Then
            ' From here the key is parsed like a cursor: each field is read from the front with
            ' Substring and then cut off with Remove. The order of the reads below therefore is
            ' the key layout, and moving or skipping any read shifts every field after it.
            Dim LLicenseKey As String = ItemsArray(2)
            ' Trimming and then removing inner spaces makes pasted keys tolerant of spacing; for
            ' example, "  LIC 12 34 " becomes "LIC1234". StartsWith below is case-sensitive, so
            ' "lic" is refused.
            LLicenseKey = LLicenseKey.Trim
            LLicenseKey = LLicenseKey.Replace(" ", "")
            If Not LLicenseKey.StartsWith("LIC") Then
                LogSystemError(0, True, "License", "Save Key", "License Key", 1, "Error Saving License, License Key version is invalid.  The License Key should begin with LIC.")
                m_SystemErrorLicense06 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key version is invalid.  The License Key should begin with LIC."
                Return ReturnArray
            Else
                If m_SystemErrorLicense06 = True Then
                    m_SystemErrorLicense06 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key", 1, "License Key OK")
                End If
            End If
            ' The three-character prefix is dropped, and the remainder is descrambled as one
            ' string next. The motherboard, inet, instance, tag, client and container fields are
            ' then descrambled a second time on their own.
            LLicenseKey = LLicenseKey.Remove(0, 3)
            '*****************************************************
            Dim License_AlarmNET As Boolean = False
            Dim License_TrendNET As Boolean = False
            Dim License_DataLog As Boolean = False
            Dim License_Report As Boolean = False
            Dim License_WinFormHMI As Boolean = False
            Dim License_DataRoute As Boolean = False
            Dim License_WebHMI As Boolean = False
            Dim License_UIEngine As Boolean = False
            Dim License_Recipe As Boolean = False
            Dim License_WebAlarm As Boolean = False
            Dim License_WebTrend As Boolean = False
            Dim License_UseOPCClient As Boolean = False
            Dim License_UseOPCGauge As Boolean = False
            Dim License_NETDataConnector As Boolean = False
            Dim License_WPFHMI As Boolean = False
            Dim License_Excel As Boolean = False
            Dim License_Modbus As Boolean = False
            Dim License_ABLogix As Boolean = False
            Dim License_ABClassic As Boolean = False
            Dim License_Siemens As Boolean = False
            Dim License_MQTT As Boolean = False
            Dim License_Kafka As Boolean = False
            Dim License_AWSIoTGateway As Boolean = False
            Dim License_REST As Boolean = False
            Dim License_PCL As Boolean = False
            Dim License_Azure As Boolean = False
            Dim License_MTConnect As Boolean = False

            ' Filled from the raw serial field of the key; it becomes LicenseSerialNumber only
            ' when the whole key passes.
            Dim LSerialNumber As String = ""
            '*****************************************************
            'Now, decode the LicenseKey
            LLicenseKey = DescrambleCode(LLicenseKey)
            ' A Nothing result from DescrambleCode counts as a bad key. From this step through the
            ' bitmask step, each failure also adds to m_NumberOfInvalidCPUCodes.
            If LLicenseKey Is Nothing Then
                LogSystemError(0, True, "License", "Save Key", "License Key", 2, "Error Saving License, License Key was Blank.")
                m_SystemErrorLicense07 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Blank"
                Return ReturnArray
            Else
                If m_SystemErrorLicense07 = True Then
                    m_SystemErrorLicense07 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key", 2, "License Key OK")
                End If
            End If
            ' An empty descrambled key is refused here, since the first field read below needs two
            ' characters.
            If LLicenseKey.Length < 1 Then
                LogSystemError(0, True, "License", "Save Key", "License Key", 3, "Error Saving License, License Key as invalid length.")
                m_SystemErrorLicense08 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense08 = True Then
                    m_SystemErrorLicense08 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key", 3, "License Key length is OK.")
                End If
            End If
            '*****************************************************
            'LicenseKeyVersion
            Dim LLicenseKeyVersion As Integer = System.Convert.ToInt32(LLicenseKey.Substring(0, 2))
            ' The first two characters go through Convert.ToInt32, which parses decimal text;
            ' non-digit characters throw FormatException instead of failing this check. The later
            ' length fields go through ConvertHexToInt32 instead. A negative result needs a
            ' leading minus sign, such as "-1".
            If LLicenseKeyVersion < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key", 4, "Error Saving License, License Key as invalid length.")
                m_SystemErrorLicense09 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense09 = True Then
                    m_SystemErrorLicense09 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key", 4, "License Key length is OK.")
                End If
            End If
            ' As a worked example, if the descrambled text starts "08", the serial length is 8.
            ' These two characters are removed, and the next check needs at least 8 characters
            ' left.
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            If LLicenseKey.Length < LLicenseKeyVersion Then
                ' A key too short to hold the serial length it declares is refused with step 10.
                LogSystemError(0, True, "License", "Save Key", "License Key 10", 10, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense10 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense10 = True Then
                    m_SystemErrorLicense10 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 10", 10, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'Serial Number
            LSerialNumber = LLicenseKey.Substring(0, LLicenseKeyVersion)
            ' The serial characters were copied as they stand, with no second descramble, and are
            ' now cut off. LLicenseKeyVersion holds the serial length here, not a key format
            ' number.
            LLicenseKey = LLicenseKey.Remove(0, LLicenseKeyVersion)
            ' At least the two-character motherboard length must follow the serial number.
            If LLicenseKey.Length < 1 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 11", 11, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense11 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense11 = True Then
                    m_SystemErrorLicense11 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 11", 11, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'LicenseKeyLengthForMotherBoardCode
            Dim LicenseLengthForMotherBoardCode As Integer = ConvertHexToInt32(LLicenseKey.Substring(0, 2))
            ' A two-character length read with ConvertHexToInt32 gives the size of the scrambled
            ' motherboard code that follows; only a negative result is refused.
            If LicenseLengthForMotherBoardCode < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 12", 12, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense12 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense12 = True Then
                    m_SystemErrorLicense12 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 12", 12, "License Key is OK.")
                End If
            End If
            ' The length characters are consumed; the check below makes sure the whole motherboard
            ' code is present before Substring reads it.
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            If LLicenseKey.Length < LicenseLengthForMotherBoardCode Then
                LogSystemError(0, True, "License", "Save Key", "License Key 13", 13, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense13 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense13 = True Then
                    m_SystemErrorLicense13 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 13", 13, "License Key is OK.")
                End If
            End If
            'Motherboard Code
            Dim LCPUCode As String = DescrambleCode(LLicenseKey.Substring(0, LicenseLengthForMotherBoardCode))
            ' The motherboard code was descrambled on its own and is now cut off. Its comparison
            ' with GetMotherBoardSerialNumber(True) below is an exact string match, so a key made
            ' for another machine fails step 14.
            LLicenseKey = LLicenseKey.Remove(0, LicenseLengthForMotherBoardCode)
            '*****************************************************
            'Test if there is a MotherBoarCode - this is to detect a license copy from a different computer
            Dim CurrentCPUCode As String = GetMotherBoardSerialNumber(True)
            If LCPUCode <> CurrentCPUCode Then
                LogSystemError(0, True, "License", "Save Key", "License Key 14", 14, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense14 = True
                ' This failure adds two to the counter. Starting from zero, three mismatches add
                ' 6, which passes the limit of 5 tested at the top and blocks all further calls.
                m_NumberOfInvalidCPUCodes += 1
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense14 = True Then
                    m_SystemErrorLicense14 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 14", 14, "License Key is OK.")
                End If
            End If
            '*****************************************************
            If LLicenseKey.Length < 1 Then
                ' At least the two-character inet code length must follow the motherboard code.
                LogSystemError(0, True, "License", "Save Key", "License Key 15", 15, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense15 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense15 = True Then
                    m_SystemErrorLicense15 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 15", 15, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'LicenseKeyLengthForInetCode
            Dim LLicenseKeyForInetCode As Integer = ConvertHexToInt32(LLicenseKey.Substring(0, 2))
            ' The inet code uses the same length-then-body layout as the motherboard code, with
            ' its length read by ConvertHexToInt32.
            If LLicenseKeyForInetCode < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 16", 16, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense16 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense16 = True Then
                    m_SystemErrorLicense16 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 16", 16, "License Key is OK.")
                End If
            End If
            ' The length characters are consumed; the next check makes sure the declared number of
            ' characters is present.
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            If LLicenseKey.Length < LLicenseKeyForInetCode Then
                LogSystemError(0, True, "License", "Save Key", "License Key 17", 17, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense17 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense17 = True Then
                    m_SystemErrorLicense17 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 17", 17, "License Key is OK.")
                End If
            End If
            ' The inet code body is descrambled on its own; the cursor then moves past it so the
            ' instance code length comes next.
            Dim LInetCode = DescrambleCode(LLicenseKey.Substring(0, LLicenseKeyForInetCode))
            '*****************************************************

            LLicenseKey = LLicenseKey.Remove(0, LLicenseKeyForInetCode)
            If LLicenseKey.Length < 1 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 19", 19, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense19 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense19 = True Then
                    m_SystemErrorLicense19 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 19", 19, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'LicenseLengthForInstanceCode
            Dim LLicenseKeyForInstanceCode As Integer = ConvertHexToInt32(LLicenseKey.Substring(0, 2))
            ' The instance code uses the same length-then-body layout and checks as the inet code,
            ' under steps 20 and 21.
            If LLicenseKeyForInstanceCode < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 20", 20, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense20 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense20 = True Then
                    m_SystemErrorLicense20 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 20", 20, "License Key is OK.")
                End If
            End If
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            If LLicenseKey.Length < LLicenseKeyForInstanceCode Then
                LogSystemError(0, True, "License", "Save Key", "License Key 21", 21, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense21 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense21 = True Then
                    m_SystemErrorLicense21 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 21", 21, "License Key is OK.")
                End If
            End If
            ' The instance code body is descrambled on its own before the cursor moves past it.
            Dim LInstanceCode = DescrambleCode(LLicenseKey.Substring(0, LLicenseKeyForInstanceCode))
            '*****************************************************
            LLicenseKey = LLicenseKey.Remove(0, LLicenseKeyForInstanceCode)
            ' At least the two-character count of drive entries must follow the instance code.
            If LLicenseKey.Length < 1 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 23", 23, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense23 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense23 = True Then
                    m_SystemErrorLicense23 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 23", 23, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'Create the License Key HexDigest
            Dim LLicenseHexDigestStoredLength As Integer = ConvertHexToInt32(LLicenseKey.Substring(0, 2))
            Dim LDrivesCount As Integer = 0
            ' LCPUArray starts empty and is filled from identifierForDrives only when WinOS is
            ' set. On other systems it stays empty, so the comparison loop below never finds a
            ' match there.
            Dim LCPUArray() As UInteger = {}
            If WinOS Then LCPUArray = identifierForDrives()
            LDrivesCount = LCPUArray.GetLength(0)
            '*****************************************************
            LLicenseKey = LLicenseKey.Remove(0, 2)
            Dim LFoundCPU As Boolean = False
            ' LLicenseHexDigestStoredLength is a count of entries, not a length. Each entry is one
            ' character read with ConvertHexToInt32 as a digit count, followed by that many
            ' characters read with ConvertHexToUInt32. For example, with a count of 2 and entries
            ' "3123" then "0", the first entry consumes four characters and the second consumes
            ' one. A zero count reads no digest.
            For I = 0 To LLicenseHexDigestStoredLength - 1
                Dim TypeCodeLength = ConvertHexToInt32(LLicenseKey.Substring(0, 1))
                LLicenseKey = LLicenseKey.Remove(0, 1)
                If TypeCodeLength > 0 Then
                    ' Every entry is consumed even after a match is found, which keeps the cursor
                    ' aligned for the session field that follows the loop.
                    Dim LHexDigestStored As UInteger = ConvertHexToUInt32(LLicenseKey.Substring(0, TypeCodeLength))
                    For K = 0 To LCPUArray.GetLength(0) - 1
                        If LCPUArray(K) = LHexDigestStored Then
                            LFoundCPU = True
                            ' Exit For leaves only the inner K loop; the outer loop continues, so
                            ' remaining entries are still removed from the key.
                            Exit For
                        End If
                    Next
                    LLicenseKey = LLicenseKey.Remove(0, TypeCodeLength)
                End If
            Next
            ' When LinuxOS is set, the drive test passes regardless of the entries. They were
            ' still consumed above, so the layout is the same on every system.
            If LinuxOS Then LFoundCPU = True
            If LFoundCPU = False Then
                LogSystemError(0, True, "License", "Save Key", "License Key 24", 24, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense24 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense24 = True Then
                    m_SystemErrorLicense24 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 24", 24, "License Key is OK.")
                End If
            End If
            '===============================================================
            Dim LSessionGUIDEncodedLength As String = LLicenseKey.Substring(0, 2)
            ' The session field is a two-character length followed by raw characters that are not
            ' descrambled. They must equal SessionGUIDForLicenseCode exactly, and the demo branch
            ' below replaces that value after a successful demo activation.
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            Dim LSessionGUIDEncodedLength2 As Integer = ConvertHexToInt32(LSessionGUIDEncodedLength)
            '*****************************************************
            Dim LSessionGUIDEncoded As String = LLicenseKey.Substring(0, LSessionGUIDEncodedLength2)
            LLicenseKey = LLicenseKey.Remove(0, LSessionGUIDEncodedLength2)
            If LSessionGUIDEncoded <> SessionGUIDForLicenseCode Then
                ' The text tells the user to request manual activation again and not to restart
                ' services in between; the same text is logged and returned.
                LogSystemError(0, True, "License", "Save Key", "License Activation", 1, "Error Saving License." & vbCrLf & "Do not restart services after requesting a manual activation." & vbCrLf & "Please process manual activation again.")
                m_SystemErrorLicense25 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License." & vbCrLf & "Do not restart services after requesting a manual activation." & vbCrLf & "Please process manual activation again."
                Return ReturnArray
            Else
                If m_SystemErrorLicense25 = True Then
                    m_SystemErrorLicense25 = False
                    LogSystemError(0, False, "License", "Save Key", "License Activation", 1, "License activation instance OK")
                End If
            End If
            '===============================================================
            If LLicenseKey.Length < 2 Then
                ' At least the two-character bitmask length must remain after the session field.
                LogSystemError(0, True, "License", "Save Key", "License Key 26", 26, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense26 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense26 = True Then
                    m_SystemErrorLicense26 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 26", 26, "License Key is OK.")
                End If
            End If
            '*****************************************************
            Dim LDateCodeLength As Integer = ConvertHexToInt32(LLicenseKey.Substring(0, 2))
            ' This length, read with ConvertHexToInt32, sizes the feature bitmask despite the name
            ' LDateCodeLength; only a negative result is refused.
            If LDateCodeLength < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 27", 27, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense27 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense27 = True Then
                    m_SystemErrorLicense27 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 27", 27, "License Key is OK.")
                End If
            End If
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            If LLicenseKey.Length < LDateCodeLength Then
                LogSystemError(0, True, "License", "Save Key", "License Key 28", 28, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense28 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense28 = True Then
                    m_SystemErrorLicense28 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 28", 28, "License Key is OK.")
                End If
            End If
            'The LicenseInt64 will denote which programs to license
            Dim LicenseInt64 As String = LLicenseKey.Substring(0, LDateCodeLength)
            ' The bitmask text, LicenseInt64, is cut off and converted with ConvertHexToInt64; a
            ' negative result is refused with step 29.
            LLicenseKey = LLicenseKey.Remove(0, LDateCodeLength)
            Dim LLicenseInt64 As Int64 = ConvertHexToInt64(LicenseInt64)
            If LLicenseInt64 < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 29", 29, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense29 = True
                m_NumberOfInvalidCPUCodes += 1
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense29 = True Then
                    m_SystemErrorLicense29 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 29", 29, "License Key is OK.")
                End If
            End If
            '*****************************************************
            Dim Temp10 As Int64 = 1
            ' Each line tests one bit by And-ing it with Temp10. As a worked example, 65541 is
            ' 65536 + 4 + 1, which sets License_Demo, License_DataLog and License_AlarmNET and
            ' leaves every other flag False.
            If (LLicenseInt64 And Temp10) <> 0 Then License_AlarmNET = True '1
            Temp10 = 2
            If (LLicenseInt64 And Temp10) <> 0 Then License_TrendNET = True '2
            Temp10 = 4
            If (LLicenseInt64 And Temp10) <> 0 Then License_DataLog = True '4
            Temp10 = 8
            If (LLicenseInt64 And Temp10) <> 0 Then License_Report = True '8
            Temp10 = 16
            ' Bit 16 sets two flags. License_UseOPCGauge is also set by bit 4096, so either bit
            ' enables it.
            If (LLicenseInt64 And Temp10) <> 0 Then
                License_WinFormHMI = True '16
                License_UseOPCGauge = True
            End If
            Temp10 = 32
            If (LLicenseInt64 And Temp10) <> 0 Then License_DataRoute = True '32
            Temp10 = 64
            If (LLicenseInt64 And Temp10) <> 0 Then License_WebHMI = True '64
            Temp10 = 128
            If (LLicenseInt64 And Temp10) <> 0 Then License_Recipe = True '128
            Temp10 = 256
            If (LLicenseInt64 And Temp10) <> 0 Then License_NETDataConnector = True '256
            Temp10 = 512
            If (LLicenseInt64 And Temp10) <> 0 Then License_WebAlarm = True  ' 512
            Temp10 = 1024
            If (LLicenseInt64 And Temp10) <> 0 Then License_WebTrend = True  ' 1024
            Temp10 = 2048
            If (LLicenseInt64 And Temp10) <> 0 Then License_UseOPCClient = True  ' 2048
            Temp10 = 4096
            If (LLicenseInt64 And Temp10) <> 0 Then License_UseOPCGauge = True  '4096
            Temp10 = 8192
            If (LLicenseInt64 And Temp10) <> 0 Then License_WPFHMI = True  ' 8192
            Temp10 = 16384
            If (LLicenseInt64 And Temp10) <> 0 Then License_Excel = True  ' 16384
            Temp10 = 32768
            Temp10 = 65536
            ' License_Demo decides which branch runs further down: with this bit set the key is
            ' treated as a dated demo, and without it as a full license.
            If (LLicenseInt64 And Temp10) <> 0 Then License_Demo = True Else License_Demo = False '65536
            Temp10 = 131072
            If (LLicenseInt64 And Temp10) <> 0 Then License_Modbus = True Else License_Modbus = False '131072
            Temp10 = 262144
            If (LLicenseInt64 And Temp10) <> 0 Then License_ABLogix = True Else License_ABLogix = False '262144
            Temp10 = 524288
            If (LLicenseInt64 And Temp10) <> 0 Then License_ABClassic = True Else License_ABClassic = False '524288
            Temp10 = 1048576
            If (LLicenseInt64 And Temp10) <> 0 Then License_Siemens = True Else License_Siemens = False '1048576
            Temp10 = 2097152
            If (LLicenseInt64 And Temp10) <> 0 Then License_MQTT = True Else License_MQTT = False '2097152
            Temp10 = 4194304
            If (LLicenseInt64 And Temp10) <> 0 Then License_AWSIoTGateway = True Else License_AWSIoTGateway = False '4194304
            Temp10 = 8388608
            If (LLicenseInt64 And Temp10) <> 0 Then License_REST = True Else License_REST = False '8388608
            Temp10 = 16777216
            If (LLicenseInt64 And Temp10) <> 0 Then License_PCL = True Else License_PCL = False '16777216
            Temp10 = 33554432
            If (LLicenseInt64 And Temp10) <> 0 Then License_Azure = True Else License_Azure = False '33554432
            Temp10 = 67108864
            If (LLicenseInt64 And Temp10) <> 0 Then License_MTConnect = True Else License_MTConnect = False '67108864
            Temp10 = 134217728
            If (LLicenseInt64 And Temp10) <> 0 Then License_Kafka = True Else License_Kafka = False '134217728
            Temp10 = 268435456
            ' Bit 268435456 is the highest bit tested, so higher bits in the value change no flag.
            If (LLicenseInt64 And Temp10) <> 0 Then License_UIEngine = True  ' 268435456
            '*****************************************************
            If LLicenseKey.Length < 1 Then
                ' From this step to the end, failures no longer add to m_NumberOfInvalidCPUCodes;
                ' only the matching m_SystemErrorLicenseNN flag records them.
                LogSystemError(0, True, "License", "Save Key", "License Key 30", 30, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense30 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense30 = True Then
                    m_SystemErrorLicense30 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 30", 30, "License Key is OK.")
                End If
            End If
            '*****************************************************
            Dim LRestrictedNumberOfTagLengthCode As Integer = ConvertHexToInt32(LLicenseKey.Substring(0, 2))
            ' The tag length must be at least 1, unlike the earlier length fields, which only
            ' refuse negative values.
            If LRestrictedNumberOfTagLengthCode < 1 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 31", 31, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense31 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense31 = True Then
                    m_SystemErrorLicense31 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 31", 31, "License Key is OK.")
                End If
            End If
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            If LLicenseKey.Length < LRestrictedNumberOfTagLengthCode Then
                LogSystemError(0, True, "License", "Save Key", "License Key 32", 32, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense32 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense32 = True Then
                    m_SystemErrorLicense32 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 32", 32, "License Key is OK.")
                End If
            End If
            ' The scrambled tag-limit code is cut off here and descrambled on its own next.
            Dim LRestrictedNumberOfTagCode As String = LLicenseKey.Substring(0, LRestrictedNumberOfTagLengthCode)
            LLicenseKey = LLicenseKey.Remove(0, LRestrictedNumberOfTagLengthCode)
            '*****************************************************
            RestrictedNumberOfTags = ConvertHexToInt32(DescrambleCode(LRestrictedNumberOfTagCode))
            ' RestrictedNumberOfTags is module state and is written before this check. A negative
            ' value still stays stored after the error return, and so does any accepted value if a
            ' later step fails.
            If RestrictedNumberOfTags < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 33", 33, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense33 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense33 = True Then
                    m_SystemErrorLicense33 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 33", 33, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'RestrictedNumberOfClientsLengthCode
            Dim LRestrictedNumberOfClientsLengthCode As String = LLicenseKey.Substring(0, 2)
            ' The client limit uses the same two-character length and scrambled body as the tag
            ' limit, without a minimum-length check on the length itself.
            LLicenseKey = LLicenseKey.Remove(0, 2)
            '*****************************************************
            Dim LRestrictedNumberOfClientsLengthCode2 As Integer = ConvertHexToInt32(LRestrictedNumberOfClientsLengthCode)
            '*****************************************************
            'RestrictedNumberOfClientsCode
            Dim LRestrictedNumberOfClientsCode As String = LLicenseKey.Substring(0, LRestrictedNumberOfClientsLengthCode2)
            LLicenseKey = LLicenseKey.Remove(0, LRestrictedNumberOfClientsLengthCode2)
            '*****************************************************
            RestrictedNumberOfClients = ConvertHexToInt32(DescrambleCode(LRestrictedNumberOfClientsCode))
            ' RestrictedNumberOfClients, like the tag limit, is written to module state before it
            ' is checked.
            If RestrictedNumberOfClients < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 34", 34, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense34 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense34 = True Then
                    m_SystemErrorLicense34 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 34", 34, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'NumberOfContainerCodeLength
            Dim LNumberOfContainerCodeLength As String = LLicenseKey.Substring(0, 2)
            ' The container count uses the same two-character length and scrambled body layout as
            ' the client limit.
            LLicenseKey = LLicenseKey.Remove(0, 2)
            Dim LNumberOfContainerCodeLength2 As Integer = ConvertHexToInt32(LNumberOfContainerCodeLength)
            '*****************************************************
            'NumberOfContainerCode
            Dim LNumberOfContainerCode As String = LLicenseKey.Substring(0, LNumberOfContainerCodeLength2)
            LLicenseKey = LLicenseKey.Remove(0, LNumberOfContainerCodeLength2)
            '*****************************************************
            NumberOfContainers = ConvertHexToInt32(DescrambleCode(LNumberOfContainerCode))
            ' NumberOfContainers is module state and is written before its check; the demo branch
            ' may later replace it.
            If NumberOfContainers < 0 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 41", 41, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense41 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense41 = True Then
                    m_SystemErrorLicense41 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 41", 41, "License Key is OK.")
                End If
            End If
            'We must clear this variable after use
            RestrictedNumberOfClientsToUse = 0
            ' These usage limits are zeroed once the container count passes. This happens before
            ' the expiry and activation checks, so a failure in those later checks still leaves
            ' them at zero.
            RestrictedNumberOfAlarmWindows = 0
            RestrictedNumberOfDataLoggingGroups = 0
            RestrictedNumberOfAlarmLoggingGroups = 0
            RestrictedNumberOfAlarmNotificationGroups = 0
            RestrictedNumberOfRecipes = 0
            RestrictedNumberOfReports = 0
            '*****************************************************
            'LicenseExpirationCode
            If LLicenseKey.Length < 6 Then
                ' Six characters are needed for the fixed-width expiry fields read next.
                LogSystemError(0, True, "License", "Save Key", "License Key 35", 35, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense35 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License, License Key was Invalid"
                Return ReturnArray
            Else
                If m_SystemErrorLicense35 = True Then
                    m_SystemErrorLicense35 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 35", 35, "License Key is OK.")
                End If
            End If
            ' The expiry fields have fixed widths with no length prefix: 1 character for the
            ' month, 2 for the day and 3 for the year, each read with ConvertHexToInt32.
            ' ExpirationMonth, ExpirationDay and ExpirationYear are module state and are set even
            ' if a later step fails.
            Dim LMonth As String = LLicenseKey.Substring(0, 1)
            LLicenseKey = LLicenseKey.Remove(0, 1)
            ExpirationMonth = ConvertHexToInt32(LMonth)
            Dim LDay As String = LLicenseKey.Substring(0, 2)
            LLicenseKey = LLicenseKey.Remove(0, 2)
            ExpirationDay = ConvertHexToInt32(LDay)
            Dim LYear As String = LLicenseKey.Substring(0, 3)
            LLicenseKey = LLicenseKey.Remove(0, 3)
            ExpirationYear = ConvertHexToInt32(LYear)
            Dim LDateCodes As String = ""
            '*****************************************************
            'Check Activation time to see if its greater than 14 days or negative 14 days wrt to server date
            'This is to prevent anyone from re-activating their Trail key past 14 days
            Dim LActivationDateLength As Integer = ConvertHexToInt32(LLicenseKey.Substring(0, 2))
            ' The activation field is a two-character length followed by that many characters,
            ' read with ConvertHexToInt64.
            LLicenseKey = LLicenseKey.Remove(0, 2)
            Dim LActivationDate As Int64 = ConvertHexToInt64(LLicenseKey.Substring(0, LActivationDateLength))
            ' The DateTime(Int64) constructor treats the number as 100-nanosecond ticks; a value
            ' outside the DateTime range throws ArgumentOutOfRangeException, which is not caught
            ' here.
            Dim UTCActivationDate As New System.DateTime(LActivationDate)
            Dim DateNow As DateTime = System.DateTime.UtcNow

            ' The activation time must be within 14 days of the current UTC time in either
            ' direction. For example, an activation 20 days ago gives TotalDays of 20 and is
            ' refused, while one 3 days ahead gives -3 and passes. Exactly 14 passes.
            Dim UTCDateDiff As TimeSpan = DateNow.Subtract(UTCActivationDate)
            '*****************************************************
            If UTCDateDiff.TotalDays > 14 Or UTCDateDiff.TotalDays < -14 Then
                LogSystemError(0, True, "License", "Save Key", "License Key 36", 36, "Error Saving License, License Key as invalid.")
                m_SystemErrorLicense36 = True
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Saving License - Invalid Key"
                Return ReturnArray
            Else
                If m_SystemErrorLicense36 = True Then
                    m_SystemErrorLicense36 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 36", 36, "License Key is OK.")
                End If
            End If
            '*****************************************************
            'The Year becomes the License expiration date
            If License_Demo = True Then
                ' The Try covers only the demo branch. New Date throws for an impossible date,
                ' such as month 13 or day 31 in a 30-day month, and the Catch turns that into step
                ' 39.
                Try
                    LicenseDemoDate = New Date(ExpirationYear, ExpirationMonth, ExpirationDay)
                    ' The demo date is compared with local time, while the activation check above
                    ' used UTC; a demo date of today or earlier fails step 37.
                    If LicenseDemoDate > System.DateTime.Now Then
                        If m_SystemErrorLicense37 = True Then
                            m_SystemErrorLicense37 = False
                            LogSystemError(0, False, "License", "Save Key", "License Key 37", 37, "License Key is OK.")
                        End If
                        UTCDateDiff = LicenseDemoDate.Subtract(System.DateTime.Now)
                        ' 365 * 2 + 3 is 733 days. A demo expiring 800 days from now is refused
                        ' and the license disabled, while one expiring 700 days from now is
                        ' accepted.
                        If UTCDateDiff.TotalDays > 365 * 2 + 3 Then
                            LogSystemError(0, True, "License", "Save Key", "License Key 38", 38, "Error Saving License, License Key as invalid.")
                            m_SystemErrorLicense38 = True
                            ' Only the demo-date failures and the final serial check call
                            ' DisableLicense. Every earlier failure returns without touching the
                            ' license already in effect.
                            DisableLicense()
                            ReturnArray(0) = "Error"
                            ReturnArray(1) = "Error Saving License, License Key was Invalid"
                            Return ReturnArray
                        Else
                            If m_SystemErrorLicense38 = True Then
                                m_SystemErrorLicense38 = False
                                LogSystemError(0, False, "License", "Save Key", "License Key 38", 38, "License Key is OK.")
                            End If
                        End If
                        ' A valid demo turns on every flag listed here regardless of the bitmask;
                        ' flags not listed keep their decoded bits. The container count becomes
                        ' Int32.MaxValue, and the tag and client limits are stored as 0.
                        LicenseDemoMode = True
                        NumberOfContainers = Int32.MaxValue
                        RestrictedNumberOfTags = 0 '-1
                        RestrictedNumberOfClients = 0 '-1
                        License_AlarmNET = True '1
                        License_TrendNET = True '2
                        License_DataLog = True '4
                        License_Report = True '8
                        License_WinFormHMI = True '16
                        License_WebHMI = True '64
                        License_DataRoute = True '32
                        License_Recipe = True '128
                        License_WebAlarm = True  ' 512
                        License_WebTrend = True  ' 1024
                        License_UseOPCClient = True  ' 2048
                        License_UseOPCGauge = True  '4096
                        License_NETDataConnector = True  ' 256
                        License_WPFHMI = True  ' 8192
                        License_Excel = True '16384
                        License_Modbus = True '131072
                        License_ABLogix = True '262144
                        License_ABClassic = True '524288
                        License_Siemens = True '1048576
                        License_MQTT = True '2097152
                        License_AWSIoTGateway = True '4194304
                        License_REST = True '8388608
                        License_PCL = True '16777216
                        License_Azure = True '33554432
                        License_MTConnect = True '67108864
                        ' A new session value is built from 16 cryptographically random bytes
                        ' formed into a Guid, passed through ExtractCharsAndDigits and
                        ' upper-cased. After this, a key carrying the previous session value fails
                        ' the session step.
                        Dim CryptRNG As New RNGCryptoServiceProvider
                        Dim Buffer(15) As Byte
                        CryptRNG.GetBytes(Buffer)
                        Dim NewGUID As System.Guid = New Guid(Buffer)
                        Dim GUIDString As String = NewGUID.ToString()
                        SessionGUIDForLicenseCode = ExtractCharsAndDigits(GUIDString).ToUpper
                    Else
                        LogSystemError(0, True, "License", "Save Key", "License Key 37", 37, "Error Saving License, License Key as invalid.")
                        m_SystemErrorLicense37 = True
                        DisableLicense()
                        ReturnArray(0) = "Error"
                        ReturnArray(1) = "Error Saving License, License Key was Invalid"
                        Return ReturnArray
                    End If
                    ' Reached only for a demo date that is in the future and within range, so an
                    ' earlier step 39 error is cleared here.
                    If m_SystemErrorLicense39 = True Then
                        m_SystemErrorLicense39 = False
                        LogSystemError(0, False, "License", "Save Key", "License Key 39", 39, "License Key is OK.")
                    End If
                Catch ex As Exception
                    LogSystemError(0, True, "License", "Save Key", "License Key 39", 39, "Error Saving License, License Key as invalid. Exception: " & ex.Message, False)
                    m_SystemErrorLicense39 = True
                    ' On an invalid date, LicenseDemoDate is pushed a thousand years into the
                    ' past, so any later comparison with the current time treats the demo as
                    ' already expired.
                    LicenseDemoDate = System.DateTime.Now.AddYears(-1000)
                    ReturnArray(0) = "Error"
                    ReturnArray(1) = "Error Saving License, License Key was Invalid"
                    Return ReturnArray
                End Try
            Else
                ' A full license clears all three demo-date flags. FullyLicensed is set True
                ' before the serial check near the end and is not set back to False in this
                ' function if that check fails.
                If m_SystemErrorLicense37 = True Then
                    m_SystemErrorLicense37 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 37", 37, "License Key is OK.")
                End If
                If m_SystemErrorLicense38 = True Then
                    m_SystemErrorLicense38 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 38", 38, "License Key is OK.")
                End If
                If m_SystemErrorLicense39 = True Then
                    m_SystemErrorLicense39 = False
                    LogSystemError(0, False, "License", "Save Key", "License Key 39", 39, "License Key is OK.")
                End If
                LicenseDemoMode = False
                FullyLicensed = True
            End If
            '*****************************************************
            'If we get here, then all good.
            LicenseKey = ItemsArray(2)
            '*****************************************************
            'Set all of the values
            AlarmNET_License = License_AlarmNET
            ' Flags reach module state only here, after every parsing check has passed.
            ' LicenseKey, assigned just above, keeps element 2 as supplied, untrimmed and still
            ' scrambled, rather than the parsed text.
            TrendNET_License = License_TrendNET
            DataLog_License = License_DataLog
            Report_License = License_Report
            WinFormHMI_License = License_WinFormHMI
            DataRoute_License = License_DataRoute
            WebHMI_License = License_WebHMI
            UIEngine_License = License_UIEngine
            Recipe_License = License_Recipe
            WebAlarm_License = License_WebAlarm
            WebTrend_License = License_WebTrend
            OPCClient_License = License_UseOPCClient
            OPCGauge_License = License_UseOPCGauge
            NETDataConnector_License = License_NETDataConnector
            WPFHMI_License = License_WPFHMI
            Excel_License = License_Excel
            Modbus_License = License_Modbus
            ABLogix_License = License_ABLogix
            ABClassic_License = License_ABClassic
            Siemens_License = License_Siemens
            MQTT_License = License_MQTT
            Kafka_License = License_Kafka
            AWSIoTGateway_License = License_AWSIoTGateway
            REST_License = License_REST
            PCL_License = License_PCL
            Azure_License = License_Azure
            MTConnect_License = License_MTConnect

            ' LicenseSerialNumber receives the serial characters exactly as cut from the
            ' descrambled key.
            LicenseSerialNumber = LSerialNumber

            ' The license file is written, then read back by LoadLicenseFile with NeedsAlarmSync
            ' starting False; both happen before VerifyValidSerialNumber runs.
            SaveLicenseFile(True, LicenseDemoMode)
            Dim NeedsAlarmSync As Boolean = False
            LoadLicenseFile(NeedsAlarmSync)
            '*****************************************************
            If VerifyValidSerialNumber() = False Then
                ' When the serial check fails, DisableLicense runs even though the file has
                ' already been saved, and the message names the serial number along with the OEM
                ' renewal contact text.
                DisableLicense()
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error saving license, Software Maintenance for Serial Number " & LicenseSerialNumber & " has expired.  " & OEM_Contact_Company_for_Maintenance_Renewal
                Return ReturnArray
            End If
            '*****************************************************
            Dim StoreReturn(0) As String
            ' The success array has only index 0, so a caller that reads index 1 after success
            ' gets an IndexOutOfRangeException.
            StoreReturn(0) = "Success"
            Return StoreReturn
        End If
    End Function

End Module
