' Applies a maintenance renewal to the licence by taking a new expiry date from a caller-supplied
' record, saving it, reloading it and checking the serial number against it.
' localMaintenanceUpdate runs its guards in a fixed order: retry count, credentials, record shape,
' check string, then the date update. The expiry fields are shared module state, read and written
' by SaveLicenseFile and LoadLicenseFile.
Imports System.Net.NetworkInformation
Imports System.ServiceModel.Channels
Imports System.Net.Sockets
Imports ToolboxVB
Imports System.Security.Cryptography
Imports System.Management
Imports System.Security.Principal
Imports System.Text
Imports FileIO = Microsoft.VisualBasic.FileIO
Imports System.Diagnostics.Process
Imports System.Net.Http
Imports System.Runtime.InteropServices.RuntimeInformation
Imports System.Runtime.CompilerServices
Imports System.Net.Http.Headers
Imports System.CodeDom.Compiler
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates
Imports FENREVELDriverLibrary.PortabilityCriteriaOASLDriver


Partial Module ModuleCommon


#Region "Declarations"

   ' The defaults LoadLicenseFile gives a licence without data, so that the date is valid.
   Friend ExpirationMonth As Integer = 1
   Friend ExpirationDay As Integer = 1
   Friend ExpirationYear As Integer = 2000
   Public LicenseDemoMode As Boolean
   ''' <summary>
   ''' Once this exceeds 5, every maintenance update is refused before the credentials are checked.
   ''' </summary>
   Private m_NumberOfInvalidCPUCodes As Integer
   Public LicenseSerialNumber As String = ""
   ''' <summary>
   ''' Appended to the expiry error text so the user sees whom to contact.
   ''' </summary>
   Friend OEM_Contact_Company_for_Maintenance_Renewal As String

#End Region

#Region "Wrapper Functions to verify code has not been reused and if not resusing this computer's input fields"

   ' return first element is Error or Success.  
   ' second element is message if Error
   Private Function localMaintenanceUpdate(
                                          SecUserName As String,
                                          SecPasswordEncrypted As String,
                                          Value As Object
                       ) As String()

      ' Declared with upper bound 1, so it has two elements: status and message.
      Dim ErrMsgBuf(1) As String

      If (m_NumberOfInvalidCPUCodes > 5) Then
         ErrMsgBuf(0) = "Error"
         ErrMsgBuf(1) = "Number of tries execeeded with Invalid License Key"
         Return ErrMsgBuf
      End If

      ' The "KillLicense" right is required even though this path extends the licence.
      If False = ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense") Then
         ErrMsgBuf(0) = "Error"
         ErrMsgBuf(1) = "Invalid Security Access for Killing License"
         Return ErrMsgBuf
      End If

      If (Value Is Nothing) Then
         ErrMsgBuf(0) = "Error"
         ErrMsgBuf(1) = "Error Saving License, License Information was Blank"
         Return ErrMsgBuf
      End If

      ' Expected layout: index 0 is a flag, 1 a fixed check string, and 2 to 4 are month, day and
      ' year.
      Dim LicenseRecord As Object() = Value

      ' A record of length 4 has no year element, so it is rejected here.
      If (LicenseRecord.GetLength(0) < 5) Then
         ErrMsgBuf(0) = "Error"
         ErrMsgBuf(1) = "Error Saving License, License Information was Blank"
         Return ErrMsgBuf
      End If

      If LicenseRecord(1) <> "HEKWN37813" Then
         ErrMsgBuf(0) = "Error"
         ErrMsgBuf(1) = "Error Saving License, License Information was Blank"
         Return ErrMsgBuf
      End If

      If (LicenseRecord(0) >= 1) Then
         Dim MonthNew As String = LicenseRecord(2)
         Dim DayNew As String = LicenseRecord(3)
         Dim YearNew As String = LicenseRecord(4)
         ' The module fields are updated first so that SaveLicenseFile writes the new date.
         ExpirationMonth = System.Convert.ToInt32(MonthNew)
         ExpirationDay = System.Convert.ToInt32(DayNew)
         ExpirationYear = System.Convert.ToInt32(YearNew)

         Call SaveLicenseFile(True, LicenseDemoMode)
         Dim DualLicenseSerialNumbersFound As Boolean = False
         ' Reloading means VerifyValidSerialNumber checks the stored licence, not only the values
         ' in memory.
         LoadLicenseFile(DualLicenseSerialNumbersFound)
         If VerifyValidSerialNumber() = False Then
            Call DisableLicense()
            ErrMsgBuf(0) = "Error"
            ErrMsgBuf(1) = "Error saving license, Software Maintenance for Serial Number " & LicenseSerialNumber & " has expired.  " & OEM_Contact_Company_for_Maintenance_Renewal
            Return ErrMsgBuf
         Else
            ' The success result has one element, so callers must not read index 1.
            Return New String() {"Success"}
         End If

      End If

   End Function


#End Region


End Module
