' Reports service status and licence state to callers, and runs the periodic demo-licence check.
' GetServiceStatusAndErrorStatus returns either a protobuf class or a five-slot array, both built
' from GetLicenseString and the two system-error flags. ProcessDemoCheckAndStartRuntime compares
' UTC timestamps between calls to spot a clock set backwards and expires the demo once its date
' passes. It then scans the licence file on its first call and refreshes node lists when flags set
' elsewhere ask for it.
Imports OPCSystems
Imports System.IO.File
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports ProtoBuf

Partial Module ModuleCommon

    Private Function GetServiceStatusAndErrorStatus(ByVal UseProtobuf As Boolean) As Object
        ' The array starts with at least two slots, so the Catch path can always write the error
        ' tag and message, even if the failure came before the five-slot array was built.
        Dim ReturnArray(1) As Object
        Try
            If UseProtobuf Then
                Dim ReturnClass As New Service_Status_And_Error_Status
                With ReturnClass
                    .Runtime = True
                    .LicenseString = ModuleCommon.GetLicenseString()
                    .SystemErrorHasOccurredAndNotRead = SystemErrorHasOccurredAndNotRead
                    .SystemErrorExists = SystemErrorExists
                End With
                Return ReturnClass
            Else
                ' Slot 0 is the result tag, followed by the runtime flag, licence text,
                ' unread-error flag and error-exists flag.
                ReturnArray = New Object(4) {}
                ReturnArray(0) = "Success"
                ReturnArray(1) = True
                ReturnArray(2) = ModuleCommon.GetLicenseString()
                ReturnArray(3) = SystemErrorHasOccurredAndNotRead
                ReturnArray(4) = SystemErrorExists
                Return ReturnArray
            End If
        Catch ex As Exception
            If UseProtobuf Then
                ' On the protobuf path a failure returns a default-constructed object, so the
                ' caller gets no error text.
                Dim ReturnClass As New Service_Status_And_Error_Status
                Return ReturnClass
            Else
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Error Getting System Status and Error Status"
                Return ReturnArray
            End If
        End Try
    End Function

    Dim m_LastDateForDemoChanged As DateTime
    Dim m_LastTimeCheckingForCPCClockChangeDemo As DateTime

    Dim m_LicenseScanned As Boolean

    Private Function GetVersion() As Integer
        Return OPCSystemsVersionNumber
    End Function

    Private Function GetLicenseString() As String
        ' Example: with 3 entries in the container table and NumberOfContainers of 10, this gives
        ' "3 / 10 Containers - " followed by LicenseString.
        Return m_ListOfContainers.Count.ToString & " / " & NumberOfContainers.ToString & " Containers - " & LicenseString
    End Function

    Private Function GetMaintenanceExpirationString() As String
        If LicenseDemoMode Then
            Return ""
        End If
        ' The expiration fields start at 1/1/2000, so they form a valid date until a licence sets them.
        Dim ExpirationAsDate = New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)
        If DateTime.Now > ExpirationAsDate Then
            Return "Maintenance expired on " & ExpirationAsDate.ToLongDateString
        ElseIf DateTime.Now.AddDays(90) > ExpirationAsDate Then
            Return "Maintenance will expire on " & ExpirationAsDate.ToLongDateString
        End If
        Return ""
    End Function

    Friend SystemErrorExists As Boolean

    Public LicenseScanned As Boolean
    Private m_UpdateLicenses As Boolean

    Dim m_ListOfContainers As Hashtable
    Dim m_ContainerListModified As Boolean

    Private Function ProcessDemoCheckAndStartRuntime() As Boolean

        ' After a gap of more than two hours between calls, the reference time is reset to now, so
        ' a long pause is not read as a clock change.
        If m_LastTimeCheckingForCPCClockChangeDemo.AddHours(2) < DateTime.UtcNow Then
            m_LastDateForDemoChanged = DateTime.UtcNow
        End If
        m_LastTimeCheckingForCPCClockChangeDemo = DateTime.UtcNow
        ' The reference holds the previous call's UTC time. If it is more than two hours ahead of
        ' now, the clock was set back, and the demo date moved far into the past makes the check
        ' below stop runtime in this same call.
        If m_LastDateForDemoChanged.AddHours(-2) > DateTime.UtcNow AndAlso LicenseDemoMode Then
            'disable the demo license by setting date to a long time ago
            LicenseDemoDate = Now().AddYears(-1000)
        End If
        m_LastDateForDemoChanged = DateTime.UtcNow
        If LicenseDemoMode Then
            If LicenseDemoDate < Now() Then
                'disable run time
                DisableLicense()
                LicenseString = "Demo License Time Exceeded, Runtime Stopped.  Select Configure-License to Enable Demo."
                SaveLicenseFile(False, False)
            Else
                Dim RemainingDays As Integer
                Try
                    ' Days truncates partial days, so 2 days and 20 hours left reports 2.
                    RemainingDays = LicenseDemoDate.Subtract(Now()).Days
                Catch
                    RemainingDays = 0
                End Try
                LicenseString = "Demo License with " & RemainingDays.ToString & " days remaining"
            End If
        End If
        If Not m_LicenseScanned Then
            ScanLicense()
            m_LicenseScanned = True
        End If
        ' Each flag is cleared before its update runs, so a flag set again during the update
        ' triggers another pass on the next call.
        If m_ContainerListModified Then
            m_ContainerListModified = False
            UpdateListOfNodes()
        End If
        If m_UpdateLicenses Then
            m_UpdateLicenses = False
            UpdateLicenseNodes()
        End If
        Return True
    End Function

    Private Sub ReScanLicense()
        ScanLicense()
        Exit Sub
    End Sub

    Private Sub ScanLicense()
        Try
            Dim Resend As Boolean = False
            ' LoadLicenseFile may set Resend by reference to ask for one more load. The Resend
            ' result of the second load is ignored.
            Dim LoadedLicense As Boolean = LoadLicenseFile(Resend)
            If Resend Then
                LoadedLicense = LoadLicenseFile(Resend)
            End If
            If LoadedLicense Then
                Exit Sub
            End If

        Catch ex As Exception
        End Try
        ' Reached only when neither load succeeded or an exception was swallowed, because a
        ' successful load exits first.
        LicenseScanned = True
    End Sub

    Friend Function GetFullyLicensed() As Boolean
        Return FullyLicensed
    End Function

End Module
