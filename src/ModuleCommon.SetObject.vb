Partial Module ModuleCommon

#Region "Security and Properties"

    ''' <summary>
    ''' Validates a license key or a maintenance expiry update, and applies it to the module-wide
    ''' license state, chosen by ObjectName. For "LicenseInfo02", it checks the caller and the array
    ''' in Value, then reads the key text left to right as a series of length-prefixed segments,
    ''' comparing them with this machine, the current license session and the clock. Feature flags,
    ''' limits and expiry values go into ModuleCommon fields, and the result is persisted with
    ''' SaveLicenseFile and read back with LoadLicenseFile. Shared state across calls is
    ''' m_NumberOfInvalidCPUCodes, which locks out both cases once it passes 5, and the
    ''' m_SystemErrorLicenseNN latches, each logged once when it is set and once when it clears.
    ''' Failures return a two-element array ("Error", message); success returns a one-element array
    ''' holding "Success", so callers should test element 0 before reading element 1.
    ''' </summary>
    Friend Function SecureSetOPCSystemsObject(ByVal SecUserName As String _
                    , ByVal SecPasswordEncrypted As String _
                    , ByVal ObjectName As String _
                    , ByVal Value As Object _
                    ) As String()

        ' Shared by every failure path. Index 0 always holds "Error" and index 1 the message shown
        ' to the caller, so every early Return hands back exactly two strings.
        Dim returnbuf(1) As String

        ' The inner Try below returns from its own Catch, so this outer handler only answers
        ' errors raised outside it. Its reply carries a fixed message without the exception text.
        Try
            ' The success reply has a single element, unlike the two-element error reply. A caller
            ' that reads index 1 unconditionally would fail on success.
            Dim retval(0) As String
            Try
                ' ObjectName is matched against the literal case labels only. Any other name falls
                ' to Case Else and gets "Invalid Parameter Name" without touching license state.
                Select Case ObjectName
                    Case "LicenseInfo02"

                        ' The lockout counter is checked before anything else, including user
                        ' validation. Once more than five failed attempts have been counted, every
                        ' call is refused. Nothing in this method lowers the counter, so it stays
                        ' refused for as long as the counter keeps its value.
                        If m_NumberOfInvalidCPUCodes > 5 Then
                            LogSystemError(0, True, "License", "Save Key", "Number Of Tries", 1, "Number of tries execeeded with Invalid License Key, restart " & OEM_Short_Product_Name & " Services to try again after saving all configurations.", False, False, "")
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Number of tries execeeded with Invalid License Key, restart " & OEM_Short_Product_Name & " Services to try again after saving all configurations."
                            Return returnbuf
                        End If

                        ' The caller must hold the "KillLicense" right as checked by ValidUserID.
                        ' A failed check sets latch 01 but does not add to the invalid-attempt
                        ' counter, so wrong credentials alone never cause the lockout.
                        If Not ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense") Then
                            LogSystemError(0, True, "License", "Save Key", "Security", 1, "Invalid Security Access for Killing License", False, False, "")
                            m_SystemErrorLicense01 = True
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Invalid Security Access for Killing License"
                            Return returnbuf
                        End If

                        ' Latch pattern used for every check below: a failure sets its
                        ' m_SystemErrorLicenseNN flag and logs with the second argument True. The
                        ' next call that passes the same check clears the flag and logs once with
                        ' False, so repeated passes do not flood the log.
                        If m_SystemErrorLicense01 Then
                            m_SystemErrorLicense01 = False
                            LogSystemError(0, False, "License", "Save Key", "Security", 1, "Valid User Login", False, False, "")
                        End If

                        ' A Nothing Value is rejected here, before the cast to Object(), so it
                        ' produces a clean error reply rather than an exception message.
                        If Value Is Nothing Then
                            LogSystemError(0, True, "License", "Save Key", "License Info 2", 2, "Error Saving License, License Information was Blank", False, False, "")
                            m_SystemErrorLicense02 = True
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Error Saving License, License Information was Blank"
                            Return returnbuf
                        End If

                        If m_SystemErrorLicense02 Then
                            m_SystemErrorLicense02 = False
                            LogSystemError(0, False, "License", "Save Key", "License Info 2", 2, "License information OK", False, False, "")
                        End If

                        ' Set only from feature bit &H10000 further down. It decides between the
                        ' expiring branch, which turns on every feature, and the permanent branch.
                        Dim LicenseTimeLimited As Boolean
                        ' If Value is not an object array, CType throws InvalidCastException. The
                        ' inner Catch then returns "Cannot Set Object: Exception: ..." instead of
                        ' one of the logged license errors.
                        Dim buf() As Object = CType(Value, Object())

                        ' Elements 0, 1 and 2 are all read below (version, marker, key text), so
                        ' fewer than three elements is rejected before any indexing.
                        If buf.GetLength(0) < 3 Then
                            LogSystemError(0, True, "License", "Save Key", "License Info 3", 3, "Error Saving License, License Information was invalid", False, False, "")
                            m_SystemErrorLicense03 = True
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Error Saving License, License Information was Blank"
                            Return returnbuf
                        End If

                        If m_SystemErrorLicense03 Then
                            m_SystemErrorLicense03 = False
                            LogSystemError(0, False, "License", "Save Key", "License Info 3", 3, "License information OK", False, False, "")
                        End If

                        ' Element 1 must equal a fixed marker string, compared through late
                        ' binding as Object against String. A mismatch is logged under latch 04
                        ' and refused without touching the attempt counter.
                        If buf(1) <> "HEKWN37813" Then
                            LogSystemError(0, True, "License", "Save Key", "License Info 4", 4, "Error Saving License, License Information was invalid", False, False, "")
                            m_SystemErrorLicense04 = True
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Error Saving License, License Information was Blank"
                            Return returnbuf
                        End If

                        If m_SystemErrorLicense04 Then
                            m_SystemErrorLicense04 = False
                            LogSystemError(0, False, "License", "Save Key", "License Info 4", 4, "License information OK", False, False, "")
                        End If

                        Dim keyStringWithMail As String
                        ' The implicit conversion from Object throws for non-numeric content,
                        ' which lands in the inner Catch. A numeric value below 2 is refused by
                        ' the version check that follows.
                        Dim keyVersion As Integer = buf(0)

                        If keyVersion < 2 Then
                            LogSystemError(0, True, "License", "Save Key", "License Version", 1, "Error Saving License, License Key version is invalid.", False, False, "")
                            m_SystemErrorLicense05 = True
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Error Saving License, License Key version is invalid."
                            Return returnbuf
                        End If

                        If m_SystemErrorLicense05 Then
                            m_SystemErrorLicense05 = False
                            LogSystemError(0, False, "License", "Save Key", "License Version", 1, "Version OK", False, False, "")
                        End If


                        If keyVersion >= 1 Then

                            ' From here keyStringWithMail works as a cursor: each field is read
                            ' from index 0 and then removed. Every parsing step therefore depends
                            ' on all earlier segments having been consumed with exactly the right
                            ' widths, and adding or reordering a field shifts everything after it.
                            keyStringWithMail = buf(2)

                            ' The raw key must carry the three-character "LIC" prefix, which is
                            ' stripped just below before descrambling. StartsWith here uses the
                            ' current culture's comparison rules.
                            If Not keyStringWithMail.StartsWith("LIC") Then
                                LogSystemError(0, True, "License", "Save Key", "License Key", 1, "Error Saving License, License Key version is invalid.  The License Key should begin with LIC.", False, False, "")
                                m_SystemErrorLicense06 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key version is invalid.  The Licesne Key should begin with LIC."
                                Return returnbuf
                            End If
                            If m_SystemErrorLicense06 Then
                                m_SystemErrorLicense06 = False
                                LogSystemError(0, False, "License", "Save Key", "License Key", 1, "License Key OK", False, False, "")
                            End If

                            ' Only this working copy loses the prefix. buf(2) keeps the full text,
                            ' and that full text is what gets stored in LicenseKey at the end.
                            keyStringWithMail = keyStringWithMail.Remove(0, 3)

                            ' Feature flags are collected in locals, all starting False, and
                            ' copied to the same-named module fields only after every check has
                            ' passed. A rejected key therefore leaves the previously active
                            ' feature set in place.
                            Dim AlarmNET_License As Boolean = False
                            Dim TrendNET_License As Boolean = False
                            Dim DataLog_License As Boolean = False
                            Dim Report_License As Boolean = False
                            Dim WinFormHMI_License As Boolean = False
                            Dim DataRoute_License As Boolean = False
                            Dim WebHMI_License As Boolean = False
                            Dim Recipe_License As Boolean = False
                            Dim AWSIoTGateway_License As Boolean = False
                            Dim WebTrend_License As Boolean = False
                            Dim OPCClient_License As Boolean = False
                            Dim OPCGauge_License As Boolean = False
                            Dim NETDataConnector_License As Boolean = False
                            Dim WPFHMI_License As Boolean = False
                            Dim Excel_License As Boolean = False
                            Dim Modbus_License As Boolean = False
                            Dim ABLogix_License As Boolean = False
                            Dim ABClassic_License As Boolean = False
                            Dim Siemens_License As Boolean = False
                            Dim MQTT_License As Boolean = False
                            Dim WebAlarm_License As Boolean = False
                            Dim REST_License As Boolean = False
                            Dim PCL_License As Boolean = False
                            Dim Azure_License As Boolean = False
                            Dim MTConnect_License As Boolean = False


                            ' Filled from the serial-number segment and published to
                            ' ModuleCommon.LicenseSerialNumber together with the feature flags.
                            Dim LicenseSerialNumber As String = ""

                            ' Every check from here on that fails also adds to
                            ' m_NumberOfInvalidCPUCodes. A Nothing result from DescrambleCode is
                            ' treated as a blank key.
                            keyStringWithMail = DescrambleCode(keyStringWithMail)

                            If keyStringWithMail Is Nothing Then
                                LogSystemError(0, True, "License", "Save Key", "License Key", 2, "Error Saving License, License Key was Blank.", False, False, "")
                                m_SystemErrorLicense07 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Blank"
                                Return returnbuf
                            End If

                            If m_SystemErrorLicense07 Then
                                m_SystemErrorLicense07 = False
                                LogSystemError(0, False, "License", "Save Key", "License Key", 2, "License Key OK", False, False, "")
                            End If

                            ' An empty descrambled string would make the two-character Substring
                            ' below throw. Checking here gives a logged, counted failure instead.
                            If keyStringWithMail.Length < 1 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key", 3, "Error Saving License, License Key as invalid length.", False, False, "")
                                m_SystemErrorLicense08 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            End If

                            If m_SystemErrorLicense08 Then
                                m_SystemErrorLicense08 = False
                                LogSystemError(0, False, "License", "Save Key", "License Key", 3, "License Key length is OK.", False, False, "")
                            End If

                            ' The serial-number length is parsed with Convert.ToInt32, a plain
                            ' decimal parse, while later length fields go through
                            ' ConvertHexToInt32. Example: a leading "07" gives 7, so the next
                            ' seven characters become LicenseSerialNumber. A one-character
                            ' remainder makes Substring(0, 2) throw into the inner Catch without
                            ' being counted.
                            Dim CopiedLength As Integer = Convert.ToInt32(keyStringWithMail.Substring(0, 2))

                            If CopiedLength < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key", 4, "Error Saving License, License Key as invalid length.", False, False, "")
                                m_SystemErrorLicense09 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            End If

                            If m_SystemErrorLicense09 Then
                                m_SystemErrorLicense09 = False
                                LogSystemError(0, False, "License", "Save Key", "License Key", 4, "License Key length is OK.", False, False, "")
                            End If

                            keyStringWithMail = keyStringWithMail.Remove(0, 2)

                            ' After the two length characters are removed, at least CopiedLength
                            ' characters must remain. Otherwise Substring would throw instead of
                            ' giving a counted rejection.
                            If keyStringWithMail.Length < CopiedLength Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 10", 10, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense10 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            End If

                            If m_SystemErrorLicense10 Then
                                m_SystemErrorLicense10 = False
                                LogSystemError(0, False, "License", "Save Key", "License Key 10", 10, "License Key is OK.", False, False, "")
                            End If

                            ' The serial number is taken as-is, with no descrambling, and removed
                            ' from the cursor so that the next field starts at index 0.
                            LicenseSerialNumber = keyStringWithMail.Substring(0, CopiedLength)
                            keyStringWithMail = keyStringWithMail.Remove(0, CopiedLength)

                            If keyStringWithMail.Length < 1 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 11", 11, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense11 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense11 Then
                                    m_SystemErrorLicense11 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 11", 11, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' First machine-bound segment: a two-character count N, then N
                            ' scrambled characters. The same length-then-body layout repeats for
                            ' the next two segments.
                            Dim NumberOfCPUIdentifiers As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 2))

                            If NumberOfCPUIdentifiers < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 12", 12, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense12 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense12 Then
                                    m_SystemErrorLicense12 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 12", 12, "License Key is OK.", False, False, "")
                                End If
                            End If

                            keyStringWithMail = keyStringWithMail.Remove(0, 2)
                            If keyStringWithMail.Length < NumberOfCPUIdentifiers Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 13", 13, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense13 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense13 Then
                                    m_SystemErrorLicense13 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 13", 13, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Only this segment's descrambled text is compared, against
                            ' GetMotherBoardSerialNumber(True). The two following segments are
                            ' parsed with the same layout, which moves the cursor past them.
                            Dim tmp As String = DescrambleCode(keyStringWithMail.Substring(0, NumberOfCPUIdentifiers))
                            keyStringWithMail = keyStringWithMail.Remove(0, NumberOfCPUIdentifiers)

                            Dim MotherboardSerialNumber As String = GetMotherBoardSerialNumber(True)

                            ' A mismatch adds two to the attempt counter instead of one. Starting
                            ' from 0, three mismatches reach 6, which is above 5, so the fourth
                            ' call is refused at the top of the case.
                            If tmp <> MotherboardSerialNumber Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 14", 14, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense14 = True
                                m_NumberOfInvalidCPUCodes += 1
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense14 Then
                                    m_SystemErrorLicense14 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 14", 14, "License Key is OK.", False, False, "")
                                End If
                            End If

                            If keyStringWithMail.Length < 1 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 15", 15, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense15 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense15 Then
                                    m_SystemErrorLicense15 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 15", 15, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Second length-prefixed segment, with the same count-check-descramble
                            ' sequence as the first and its own latches 15 to 17. It must be
                            ' consumed exactly so that the drive-identifier list lines up.
                            Dim NumberOfCPUIdentifiers2 As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 2))

                            If NumberOfCPUIdentifiers2 < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 16", 16, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense16 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense16 Then
                                    m_SystemErrorLicense16 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 16", 16, "License Key is OK.", False, False, "")
                                End If
                            End If

                            keyStringWithMail = keyStringWithMail.Remove(0, 2)
                            If keyStringWithMail.Length < NumberOfCPUIdentifiers2 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 17", 17, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense17 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense17 Then
                                    m_SystemErrorLicense17 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 17", 17, "License Key is OK.", False, False, "")
                                End If
                            End If

                            tmp = DescrambleCode(keyStringWithMail.Substring(0, NumberOfCPUIdentifiers2))
                            keyStringWithMail = keyStringWithMail.Remove(0, NumberOfCPUIdentifiers2)

                            If keyStringWithMail.Length < 1 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 19", 19, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense19 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense19 Then
                                    m_SystemErrorLicense19 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 19", 19, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Third length-prefixed segment, guarded by latches 19 to 21. After it
                            ' is removed, the cursor sits on the two-character count of drive
                            ' identifiers.
                            Dim NumberOfCPUIdentifiers3 As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 2))

                            If NumberOfCPUIdentifiers3 < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 20", 20, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense20 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense20 Then
                                    m_SystemErrorLicense20 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 20", 20, "License Key is OK.", False, False, "")
                                End If
                            End If

                            keyStringWithMail = keyStringWithMail.Remove(0, 2)
                            If keyStringWithMail.Length < NumberOfCPUIdentifiers3 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 21", 21, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense21 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense21 Then
                                    m_SystemErrorLicense21 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 21", 21, "License Key is OK.", False, False, "")
                                End If
                            End If

                            tmp = DescrambleCode(keyStringWithMail.Substring(0, NumberOfCPUIdentifiers3))
                            keyStringWithMail = keyStringWithMail.Remove(0, NumberOfCPUIdentifiers3)

                            If keyStringWithMail.Length < 1 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 23", 23, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense23 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense23 Then
                                    m_SystemErrorLicense23 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 23", 23, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Count of drive identifiers in the key. It is not range-checked. A
                            ' count larger than the entries actually present makes a Substring in
                            ' the loop throw into the inner Catch.
                            Dim numberOfIdentifiers As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 2))

                            ' tmp2 starts as an empty array and is filled from identifierForDrives
                            ' only when WinOS is set. On other systems no key entry can match in
                            ' the loop.
                            Dim tmp2() As UInteger = {}
                            If WinOS Then
                                tmp2 = identifierForDrives()
                            End If
                            Dim LengthtOfID As Integer = tmp2.GetLength(0)

                            keyStringWithMail = keyStringWithMail.Remove(0, 2)

                            Dim validDriveIDFound As Boolean = False
                            ' Each entry is a one-character length L followed by L characters
                            ' parsed with ConvertHexToUInt32. Example: with L = 3, three
                            ' characters form the ID and are compared with every local drive ID.
                            ' Exit For leaves only the inner comparison loop, so all entries are
                            ' still consumed and the cursor always ends past the whole list. L = 0
                            ' consumes just the length character.
                            For ctr As Integer = 0 To numberOfIdentifiers - 1
                                Dim tmpLength As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 1))
                                keyStringWithMail = keyStringWithMail.Remove(0, 1)

                                If tmpLength > 0 Then
                                    Dim ID As UInteger = ConvertHexToUInt32(keyStringWithMail.Substring(0, tmpLength))

                                    For ctr2 As Integer = 0 To tmp2.GetLength(0) - 1
                                        If tmp2(ctr2) = ID Then
                                            validDriveIDFound = True
                                            Exit For
                                        End If
                                    Next
                                    keyStringWithMail = keyStringWithMail.Remove(0, tmpLength)
                                End If
                            Next
                            ' On LinuxOS the drive match is not required. The entries above are
                            ' still parsed so the cursor stays aligned.
                            If LinuxOS Then
                                validDriveIDFound = True
                            End If

                            ' Counted failure when no key entry matched any local drive ID, which
                            ' always happens on Windows if identifierForDrives returned nothing.
                            If Not validDriveIDFound Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 24", 24, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense24 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense24 Then
                                    m_SystemErrorLicense24 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 24", 24, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Two-character length, then the instance identifier of that many
                            ' characters. It must equal SessionGUIDForLicenseCode exactly. The
                            ' length is not checked against the remaining text, so a short key
                            ' throws here into the inner Catch.
                            Dim MarkerLength As String = keyStringWithMail.Substring(0, 2)
                            keyStringWithMail = keyStringWithMail.Remove(0, 2)
                            Dim NumberOfCharacters As Integer = ConvertHexToInt32(MarkerLength)
                            Dim InstanceGUID As String = keyStringWithMail.Substring(0, NumberOfCharacters)
                            keyStringWithMail = keyStringWithMail.Remove(0, NumberOfCharacters)

                            'GUID tests here
                            If InstanceGUID <> SessionGUIDForLicenseCode Then
                                ' The message tells the user to redo activation.
                                ' SessionGUIDForLicenseCode is replaced (see the demo branch
                                ' below), and a key built for an earlier value of it no longer
                                ' passes.
                                LogSystemError(0, True, "License", "Save Key", "License Activation", 1, "Error Saving License." & vbCrLf & "Do not restart services after requesting a manual activation." & vbCrLf & "Please process manual activation again.", False, False, "")
                                m_SystemErrorLicense25 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License." & vbCrLf & "Do not restart services after requesting a manual activation." & vbCrLf & "Please process manual activation again."
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense25 Then
                                    m_SystemErrorLicense25 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Activation", 1, "License activation instance OK", False, False, "")
                                End If
                            End If

                            ' Two characters are needed for the feature-mask length field.
                            ' Checking first turns a truncated key into a counted rejection
                            ' instead of an exception.
                            If keyStringWithMail.Length < 2 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 26", 26, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense26 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense26 Then
                                    m_SystemErrorLicense26 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 26", 26, "License Key is OK.", False, False, "")
                                End If
                            End If

                            Dim CopiedLength2 As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 2))

                            If CopiedLength2 < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 27", 27, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense27 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense27 Then
                                    m_SystemErrorLicense27 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 27", 27, "License Key is OK.", False, False, "")
                                End If
                            End If

                            keyStringWithMail = keyStringWithMail.Remove(0, 2)

                            If keyStringWithMail.Length < CopiedLength2 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 28", 28, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense28 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense28 Then
                                    m_SystemErrorLicense28 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 28", 28, "License Key is OK.", False, False, "")
                                End If
                            End If

                            Dim tmp3 As String = keyStringWithMail.Substring(0, CopiedLength2)
                            keyStringWithMail = keyStringWithMail.Remove(0, CopiedLength2)
                            ' The feature mask is parsed as a 64-bit value. A negative result is
                            ' rejected, so a mask with the top bit set cannot be applied.
                            Dim licenseBools As Long = ConvertHexToInt64(tmp3)
                            If licenseBools < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 29", 29, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense29 = True
                                m_NumberOfInvalidCPUCodes += 1
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense29 Then
                                    m_SystemErrorLicense29 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 29", 29, "License Key is OK.", False, False, "")
                                End If
                            End If


                            ' Each bit of licenseBools enables one local feature flag. Example: a
                            ' mask of &H30 (48) has bits &H10 and &H20 set, which enables
                            ' WinFormHMI_License, OPCGauge_License and DataRoute_License and
                            ' leaves the rest False.
                            Dim flagToCheck As Long = &H1L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                AlarmNET_License = True
                            End If

                            flagToCheck = &H2L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                TrendNET_License = True
                            End If

                            flagToCheck = &H4L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                DataLog_License = True
                            End If

                            flagToCheck = &H8L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                Report_License = True
                            End If

                            ' Bit &H10 turns on two flags at once. OPCGauge_License can also come
                            ' from bit &H1000 on its own, so clearing &H10 does not necessarily
                            ' remove it.
                            flagToCheck = &H10L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                WinFormHMI_License = True

                                OPCGauge_License = True
                            End If

                            flagToCheck = &H20L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                DataRoute_License = True
                            End If

                            flagToCheck = &H40L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                WebHMI_License = True
                            End If

                            flagToCheck = &H80L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                Recipe_License = True
                            End If

                            flagToCheck = &H100L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                NETDataConnector_License = True
                            End If

                            flagToCheck = &H200L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                WebAlarm_License = True
                            End If


                            flagToCheck = &H400L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                WebTrend_License = True
                            End If

                            flagToCheck = &H800L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                OPCClient_License = True
                            End If

                            flagToCheck = &H1000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                OPCGauge_License = True
                            End If

                            flagToCheck = &H2000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                WPFHMI_License = True
                            End If

                            flagToCheck = &H4000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                Excel_License = True
                            End If

                            flagToCheck = &H8000L

                            ' Bit &H10000 is not a feature. It selects time-limited handling
                            ' below, where the expiry date is checked and every feature is
                            ' enabled.
                            flagToCheck = &H10000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                LicenseTimeLimited = True
                            Else
                                LicenseTimeLimited = False
                            End If

                            ' Bits &H20000 through &H4000000 follow the same pattern, and each
                            ' also assigns False explicitly when its bit is clear.
                            flagToCheck = &H20000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                Modbus_License = True
                            Else
                                Modbus_License = False
                            End If

                            flagToCheck = &H40000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                ABLogix_License = True
                            Else
                                ABLogix_License = False
                            End If

                            flagToCheck = &H80000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                ABClassic_License = True
                            Else
                                ABClassic_License = False
                            End If

                            flagToCheck = &H100000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                Siemens_License = True
                            Else
                                Siemens_License = False
                            End If

                            flagToCheck = &H200000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                MQTT_License = True
                            Else
                                MQTT_License = False
                            End If

                            flagToCheck = &H400000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                AWSIoTGateway_License = True
                            Else
                                AWSIoTGateway_License = False
                            End If

                            flagToCheck = &H800000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                REST_License = True
                            Else
                                REST_License = False
                            End If

                            flagToCheck = &H1000000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                PCL_License = True
                            Else
                                PCL_License = False
                            End If

                            flagToCheck = &H2000000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                Azure_License = True
                            Else
                                Azure_License = False
                            End If

                            flagToCheck = &H4000000L
                            If ((licenseBools And flagToCheck) = flagToCheck) Then
                                MTConnect_License = True
                            Else
                                MTConnect_License = False
                            End If

                            ' From here to the end, failures set their latch but do not add to
                            ' m_NumberOfInvalidCPUCodes, so malformed tails of an otherwise
                            ' matching key never cause lockout.
                            If keyStringWithMail.Length < 1 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 30", 30, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense30 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense30 Then
                                    m_SystemErrorLicense30 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 30", 30, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Length of the scrambled tag-limit field. It must be at least 1, and
                            ' at least that many characters must remain after the two length
                            ' characters are removed.
                            Dim bufLen As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 2))

                            If bufLen < 1 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 31", 31, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense31 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense31 Then
                                    m_SystemErrorLicense31 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 31", 31, "License Key is OK.", False, False, "")
                                End If
                            End If

                            keyStringWithMail = keyStringWithMail.Remove(0, 2)

                            If keyStringWithMail.Length < bufLen Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 32", 32, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense32 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense32 Then
                                    m_SystemErrorLicense32 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 32", 32, "License Key is OK.", False, False, "")
                                End If
                            End If

                            Dim tmp4 As String = keyStringWithMail.Substring(0, bufLen)
                            keyStringWithMail = keyStringWithMail.Remove(0, bufLen)
                            ' RestrictedNumberOfTags is written straight to module state before
                            ' the remaining checks run. It keeps this value even if a later check
                            ' rejects the key. The same holds for RestrictedNumberOfClients,
                            ' NumberOfContainers and the expiration fields below.
                            RestrictedNumberOfTags = ConvertHexToInt32(DescrambleCode(tmp4))
                            If RestrictedNumberOfTags < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 33", 33, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense33 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense33 Then
                                    m_SystemErrorLicense33 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 33", 33, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' The client-limit field uses the same length-then-scrambled-body
                            ' layout but has no length checks before its Substring calls. A
                            ' truncated key throws into the inner Catch.
                            Dim tmp5 As String = keyStringWithMail.Substring(0, 2)
                            keyStringWithMail = keyStringWithMail.Remove(0, 2)

                            Dim binlen As Integer = ConvertHexToInt32(tmp5)
                            Dim tmp6 As String = keyStringWithMail.Substring(0, binlen)
                            keyStringWithMail = keyStringWithMail.Remove(0, binlen)
                            RestrictedNumberOfClients = ConvertHexToInt32(DescrambleCode(tmp6))
                            If RestrictedNumberOfClients < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 34", 34, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense34 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense34 Then
                                    m_SystemErrorLicense34 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 34", 34, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Container count, with the same layout as the client limit and the
                            ' same absence of length checks. Only a negative descrambled value is
                            ' logged, under latch 41.
                            Dim tmp7 As String = keyStringWithMail.Substring(0, 2)
                            keyStringWithMail = keyStringWithMail.Remove(0, 2)

                            Dim binlen2 As Integer = ConvertHexToInt32(tmp7)
                            Dim tmp8 As String = keyStringWithMail.Substring(0, binlen2)
                            keyStringWithMail = keyStringWithMail.Remove(0, binlen2)
                            NumberOfContainers = ConvertHexToInt32(DescrambleCode(tmp8))
                            If NumberOfContainers < 0 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 41", 41, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense41 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense41 Then
                                    m_SystemErrorLicense41 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 41", 41, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' These limits are reset to 0 on every key that gets this far,
                            ' whatever the previous values were.
                            RestrictedNumberOfClientsToUse = 0

                            RestrictedNumberOfAlarmWindows = 0
                            RestrictedNumberOfDataLoggingGroups = 0
                            RestrictedNumberOfAlarmLoggingGroups = 0
                            RestrictedNumberOfAlarmNotificationGroups = 0
                            RestrictedNumberOfRecipes = 0
                            RestrictedNumberOfReports = 0

                            ' The three date fields take 1 + 2 + 3 = 6 characters, so at least six
                            ' must remain before they are read.
                            If keyStringWithMail.Length < 6 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 35", 35, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense35 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License, License Key was Invalid"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense35 Then
                                    m_SystemErrorLicense35 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 35", 35, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' Fixed widths with no length prefixes: month from one character, day
                            ' from two, year from three. Values are not range-checked here. An
                            ' impossible date only fails later, when the time-limited branch
                            ' builds a DateTime from them.
                            Dim tmp9 As String = keyStringWithMail.Substring(0, 1)
                            keyStringWithMail = keyStringWithMail.Remove(0, 1)
                            ExpirationMonth = ConvertHexToInt32(tmp9)

                            Dim tmp10 As String = keyStringWithMail.Substring(0, 2)
                            keyStringWithMail = keyStringWithMail.Remove(0, 2)
                            ExpirationDay = ConvertHexToInt32(tmp10)

                            Dim tmp11 As String = keyStringWithMail.Substring(0, 3)
                            keyStringWithMail = keyStringWithMail.Remove(0, 3)
                            ExpirationYear = ConvertHexToInt32(tmp11)

                            ' The key carries its creation time as DateTime ticks behind a
                            ' two-character length. The Date built from it has an unspecified
                            ' Kind, and Subtract compares the raw ticks against UtcNow.
                            Dim binLen3 As Integer = ConvertHexToInt32(keyStringWithMail.Substring(0, 2))
                            keyStringWithMail = keyStringWithMail.Remove(0, 2)
                            Dim LicenseWrittenCheck As Long = ConvertHexToInt64(keyStringWithMail.Substring(0, binLen3))
                            Dim dt1 As New Date(LicenseWrittenCheck)
                            Dim dt2 As DateTime = DateTime.UtcNow
                            Dim tspn As TimeSpan = dt2.Subtract(dt1)
                            ' The key must have been written within 14 days of now, in either
                            ' direction. Example: a key stamped 20 days ago gives TotalDays of
                            ' about 20, above 14, so it is refused with a shorter message.
                            If tspn.TotalDays > 14 Or tspn.TotalDays < -14 Then
                                LogSystemError(0, True, "License", "Save Key", "License Key 36", 36, "Error Saving License, License Key as invalid.", False, False, "")
                                m_SystemErrorLicense36 = True
                                returnbuf(0) = "Error"
                                returnbuf(1) = "Error Saving License - Invalid Key"
                                Return returnbuf
                            Else
                                If m_SystemErrorLicense36 Then
                                    m_SystemErrorLicense36 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 36", 36, "License Key is OK.", False, False, "")
                                End If
                            End If

                            ' In the time-limited case, New DateTime throws
                            ' ArgumentOutOfRangeException for impossible values such as month 13
                            ' or day 31 in a 30-day month. That exception is caught at the handler
                            ' below, not by the outer one.
                            If LicenseTimeLimited Then
                                Try
                                    LicenseDemoDate = New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)
                                    ' The expiry must be strictly later than the local current
                                    ' time. A date today or earlier goes to the Else branch, which
                                    ' calls DisableLicense and refuses the key.
                                    If LicenseDemoDate > DateTime.Now Then
                                        If m_SystemErrorLicense37 Then
                                            m_SystemErrorLicense37 = False
                                            LogSystemError(0, False, "License", "Save Key", "License Key 37", 37, "License Key is OK.", False, False, "")
                                        End If

                                        tspn = LicenseDemoDate.Subtract(DateTime.Now)
                                        ' The expiry may be at most 733 days ahead. Example: an
                                        ' expiry 800 days away gives TotalDays of about 800, so
                                        ' DisableLicense is called and the key is refused, which
                                        ' also withdraws any license in force before the call.
                                        If tspn.TotalDays > 733 Then
                                            LogSystemError(0, True, "License", "Save Key", "License Key 38", 38, "Error Saving License, License Key as invalid.", False, False, "")
                                            m_SystemErrorLicense38 = True
                                            DisableLicense()
                                            returnbuf(0) = "Error"
                                            returnbuf(1) = "Error Saving License, License Key was Invalid"
                                            Return returnbuf
                                        Else
                                            If m_SystemErrorLicense38 Then
                                                m_SystemErrorLicense38 = False
                                                LogSystemError(0, False, "License", "Save Key", "License Key 38", 38, "License Key is OK.", False, False, "")
                                            End If

                                            ' An accepted time-limited key ignores the feature
                                            ' bits and the scrambled counts. Every feature flag is
                                            ' forced True, NumberOfContainers becomes
                                            ' Integer.MaxValue and the tag and client limits
                                            ' become 0.
                                            LicenseDemoMode = True
                                            NumberOfContainers = Integer.MaxValue
                                            RestrictedNumberOfTags = 0
                                            RestrictedNumberOfClients = 0
                                            AlarmNET_License = True
                                            TrendNET_License = True
                                            DataLog_License = True
                                            Report_License = True
                                            WinFormHMI_License = True
                                            DataRoute_License = True
                                            WebHMI_License = True
                                            Recipe_License = True
                                            OPCClient_License = True
                                            WebTrend_License = True
                                            WebAlarm_License = True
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
                                            ' Sixteen bytes from the cryptographic random
                                            ' generator form a new Guid. Its letters and digits,
                                            ' upper-cased, replace SessionGUIDForLicenseCode, so
                                            ' any key containing the old session value fails the
                                            ' instance check from now on.
                                            Dim RandomNumber(15) As Byte
                                            Dim random As New System.Security.Cryptography.RNGCryptoServiceProvider()
                                            random.GetBytes(RandomNumber)
                                            Dim guidRandom As New Guid(RandomNumber)
                                            SessionGUIDForLicenseCode = ExtractCharsAndDigits(guidRandom.ToString).ToUpper
                                        End If
                                    Else
                                        LogSystemError(0, True, "License", "Save Key", "License Key 37", 37, "Error Saving License, License Key as invalid.", False, False, "")
                                        m_SystemErrorLicense37 = True
                                        DisableLicense()
                                        returnbuf(0) = "Error"
                                        returnbuf(1) = "Error Saving License, License Key was Invalid"
                                        Return returnbuf
                                    End If
                                    ' Latch 39 marks a failure to build or check the expiry date.
                                    ' It is cleared only after both date checks have passed
                                    ' without an exception.
                                    If m_SystemErrorLicense39 Then
                                        m_SystemErrorLicense39 = False
                                        LogSystemError(0, False, "License", "Save Key", "License Key 39", 39, "License Key is OK.", False, False, "")
                                    End If
                                Catch ex As Exception
                                    ' The exception text is logged. LicenseDemoDate is then set a
                                    ' thousand years back, so any later comparison with the
                                    ' current time treats the time-limited license as long
                                    ' expired.
                                    LogSystemError(0, True, "License", "Save Key", "License Key 39", 39, "Error Saving License, License Key as invalid. Exception: " & ex.Message, False, False, "")
                                    m_SystemErrorLicense39 = True

                                    'disable everythin
                                    LicenseDemoDate = DateTime.Now.AddYears(-1000)
                                    returnbuf(0) = "Error"
                                    returnbuf(1) = "Error Saving License, License Key was Invalid"
                                    Return returnbuf

                                End Try

                            Else
                                ' A permanent key clears any latches left by earlier time-limited
                                ' attempts, because those checks are skipped on this path.
                                If m_SystemErrorLicense37 Then
                                    m_SystemErrorLicense37 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 37", 37, "License Key is OK.", False, False, "")
                                End If
                                If m_SystemErrorLicense38 Then
                                    m_SystemErrorLicense38 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 38", 38, "License Key is OK.", False, False, "")
                                End If
                                If m_SystemErrorLicense39 Then
                                    m_SystemErrorLicense39 = False
                                    LogSystemError(0, False, "License", "Save Key", "License Key 39", 39, "License Key is OK.", False, False, "")
                                End If

                                ' Only the permanent branch sets FullyLicensed. The time-limited
                                ' branch leaves it as it was and sets LicenseDemoMode instead.
                                LicenseDemoMode = False
                                FullyLicensed = True

                            End If

                            ' The stored key is the original buf(2) text, still with its "LIC"
                            ' prefix. keyStringWithMail was only a working copy that has been
                            ' consumed.
                            LicenseKey = buf(2)

                            ' Publication point: the local feature flags and the serial number
                            ' reach ModuleCommon only here, after every check has passed. The
                            ' module name is spelled out because each local has the same name as
                            ' its field and would otherwise hide it.
                            ModuleCommon.AlarmNET_License = AlarmNET_License
                            ModuleCommon.TrendNET_License = TrendNET_License
                            ModuleCommon.DataLog_License = DataLog_License
                            ModuleCommon.Report_License = Report_License
                            ModuleCommon.WinFormHMI_License = WinFormHMI_License
                            ModuleCommon.DataRoute_License = DataRoute_License
                            ModuleCommon.WebHMI_License = WebHMI_License
                            ModuleCommon.Recipe_License = Recipe_License
                            ModuleCommon.WebAlarm_License = WebAlarm_License
                            ModuleCommon.WebTrend_License = WebTrend_License
                            ModuleCommon.OPCClient_License = OPCClient_License
                            ModuleCommon.OPCGauge_License = OPCGauge_License
                            ModuleCommon.NETDataConnector_License = NETDataConnector_License
                            ModuleCommon.WPFHMI_License = WPFHMI_License
                            ModuleCommon.Excel_License = Excel_License
                            ModuleCommon.Modbus_License = Modbus_License
                            ModuleCommon.ABLogix_License = ABLogix_License
                            ModuleCommon.ABClassic_License = ABClassic_License
                            ModuleCommon.Siemens_License = Siemens_License
                            ModuleCommon.MQTT_License = MQTT_License
                            ModuleCommon.AWSIoTGateway_License = AWSIoTGateway_License
                            ModuleCommon.REST_License = REST_License
                            ModuleCommon.PCL_License = PCL_License
                            ModuleCommon.Azure_License = Azure_License
                            ModuleCommon.MTConnect_License = MTConnect_License
                            ModuleCommon.LicenseSerialNumber = LicenseSerialNumber


                            ' The new state is written with the current LicenseDemoMode and then
                            ' read back through LoadLicenseFile. The reply is "Success" only if
                            ' neither call throws; an exception in either is reported through the
                            ' inner Catch.
                            SaveLicenseFile(True, LicenseDemoMode)

                            Dim Repair As Boolean = False
                            LoadLicenseFile(Repair)

                            retval(0) = "Success"
                            Return retval

                        End If

                    ' Maintenance update replaces only the expiration fields. It applies the same
                    ' lockout, permission and marker gates as the key case but logs nothing and
                    ' sets no latches.
                    Case "MaintenanceUpdate"

                        If m_NumberOfInvalidCPUCodes > 5 Then
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Number of tries execeeded with Invalid License Key"
                            Return returnbuf
                        End If

                        If Not ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense") Then
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Invalid Security Access for Killing License"
                            Return returnbuf
                        End If

                        If Value Is Nothing Then
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Error Saving License, License Information was Blank"
                            Return returnbuf
                        End If

                        Dim buf() As Object = CType(Value, Object())

                        ' Only three elements are required here, but elements 2 to 4 are read
                        ' below. With three or four elements, reading buf(3) or buf(4) throws and
                        ' the inner Catch returns the exception message.
                        If buf.GetLength(0) < 3 Then
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Error Saving License, License Information was Blank"
                            Return returnbuf
                        End If

                        If buf(1) <> "HEKWN37813" Then
                            returnbuf(0) = "Error"
                            returnbuf(1) = "Error Saving License, License Information was Blank"
                            Return returnbuf
                        End If

                        ' The version in buf(0) is compared through late binding. Below 1, the
                        ' block is skipped and control falls through to the generic "Invalid
                        ' Parameter Name for Set OPC Systems Object" reply after the Try.
                        If buf(0) >= 1 Then

                            Dim tmp1 As String = buf(2)
                            Dim tmp2 As String = buf(3)
                            Dim tmp3 As String = buf(4)

                            ' Month, day and year are plain decimal strings, unlike the key
                            ' fields. Example: "15" gives 15. They are not validated here, and the
                            ' values are persisted exactly as given.
                            ExpirationMonth = Convert.ToInt32(tmp1)
                            ExpirationDay = Convert.ToInt32(tmp2)
                            ExpirationYear = Convert.ToInt32(tmp3)

                            ' The current LicenseDemoMode is kept. Only the expiration fields
                            ' change before the license file is saved and reloaded.
                            SaveLicenseFile(True, LicenseDemoMode)
                            Dim Repair As Boolean = False
                            LoadLicenseFile(Repair)
                            retval(0) = "Success"
                            Return retval

                        End If

                    Case Else
                        returnbuf(0) = "Error"
                        returnbuf(1) = "Invalid Parameter Name"
                        Return returnbuf
                End Select

            Catch ex As Exception
                ' Any exception inside the Select, from casts, Substring on a short key or file
                ' access, is reported here with its message. It neither touches the attempt
                ' counter nor sets any latch.
                returnbuf(0) = "Error"
                returnbuf(1) = "Cannot Set Object: Exception: " & ex.Message
                Return returnbuf
            End Try

            ' Reached only when a case block ends without returning, such as MaintenanceUpdate
            ' with a version below 1.
            returnbuf(0) = "Error"
            returnbuf(1) = "Invalid Parameter Name for Set OPC Systems Object"
            Return returnbuf

        Catch ex As Exception
            returnbuf(0) = "Error"
            returnbuf(1) = "Error obtaining value"
            Return returnbuf
        End Try

    End Function

#End Region

End Module
