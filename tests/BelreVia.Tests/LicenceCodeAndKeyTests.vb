Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports Xunit

' The licence code for manual activation, and the refusals of a licence key.
' No valid key is made: the keys below are built only to reach each refusal.
<Collection("Host")>
Public Class LicenceCodeAndKeyTests
    Private Const Marker As String = "HEKWN37813"

    ''' <summary>
    ''' The fields of a licence code's payload, each behind its length in hex: serial number,
    ''' machine id, CPU, Windows, the drive ids (a count, then a one-digit length each), session
    ''' GUID and time.
    ''' </summary>
    Private Shared Function CodeFields(Code As String) As List(Of String)
        Dim Payload As String = DescrambleCode(Code.Substring(6))
        Dim Fields As New List(Of String)
        Dim Take = Function(Length As Integer) As String
                       Dim Field As String = Payload.Substring(0, Length)
                       Payload = Payload.Substring(Length)
                       Return Field
                   End Function
        For Each Field In {"Serial", "Machine", "CPU", "Windows"}
            Fields.Add(Take(Convert.ToInt32(Take(2), 16)))
        Next
        For Drive As Integer = 1 To Convert.ToInt32(Take(2), 16)
            Take(Convert.ToInt32(Take(1), 16))
        Next
        Fields.Add(Take(Convert.ToInt32(Take(2), 16)))
        Fields.Add(Take(Convert.ToInt32(Take(2), 16)))
        Assert.Equal("1", Payload)
        Return Fields
    End Function

    <Fact>
    Public Sub LicenceCodesCarryThisMachineAndOneSessionGuid()
        Dim Code = Send(Of String)(Connect(), 19, Nothing)
        Dim LegacyCode = CStr(Legacy(ConnectLegacy(), "GetOPCSystemsObject", 1, "LicenseCode")(0))
        Assert.Matches("^A03111[A-Za-z0-9]+$", Code)
        Dim Fields = CodeFields(Code)
        Assert.Equal(LicenseSerialNumber, Fields(0))
        Assert.Equal(GetMotherBoardSerialNumber(True), DescrambleCode(Fields(1)))
        Assert.Equal(SessionGUIDForLicenseCode, Fields(4))
        Assert.Equal(Fields(4), CodeFields(LegacyCode)(4))

        Using SessionFile As New FileStream(Path.Combine(AppContext.BaseDirectory, "session.guid"), FileMode.Open)
            Dim Session = ClassByteConvert.FromByte(CType(New BinaryFormatter().Deserialize(SessionFile), Byte()))
            Assert.Equal(SessionGUIDForLicenseCode, CStr(Session(2)))
        End Using
    End Sub

    Private Shared Function SaveKey(Client As BelreVia.ZENTATRA.ZENTATRAClient, ParamArray Values As Object()) As String()
        Dim Request As New Set_With_OAS_Values With {.OASValues = Values.Select(Function(v) New OAS_Value(v)).ToArray}
        Return Send(Of String())(Client, 312, Request)
    End Function

    Private Shared Sub AssertRefused(Message As String, Category As String, Reply As Object())
        Assert.Equal({"Error", Message}, Reply)
        Dim Categories As Hashtable = CType(m_SystemErrors("License"), Hashtable)("Save Key")
        Assert.True(CType(Categories(Category), ClassSystemError).IsError)
    End Sub

    ''' <summary>
    ''' The key "LIC" + the scrambled fields: serial number (decimal length), machine id, then the
    ''' empty internet and instance codes, no drive ids, and the session GUID.
    ''' </summary>
    Private Shared Function BuildKey(MachineId As String, SessionGuid As String) As String
        Dim Machine As String = ScrambleCode(MachineId)
        Return "LIC" & ScrambleCode("02SN" & Machine.Length.ToString("X2") & Machine & "000000" & SessionGuid.Length.ToString("X2") & SessionGuid & "00")
    End Function

    <Fact>
    Public Sub KeysAreRefusedAndInvalidTriesCountedUntilRestart()
        Dim InvalidTries As FieldInfo = GetType(ModuleCommon).GetField("m_NumberOfInvalidCPUCodes", BindingFlags.NonPublic Or BindingFlags.Static)
        InvalidTries.SetValue(Nothing, 0)
        Try
            Dim Client = Connect()
            Const Blank As String = "Error Saving License, License Information was Blank"
            Const Invalid As String = "Error Saving License, License Key was Invalid"
            AssertRefused(Blank, "License Info 2", Legacy(ConnectLegacy(), "SecureSetOPCSystemsObject", 1, "", "", "LicenseInfo02", Nothing))
            AssertRefused(Blank, "License Info 3", SaveKey(Client, 2, Marker))
            AssertRefused(Blank, "License Info 4", SaveKey(Client, 2, "WRONG", "LIC"))
            AssertRefused("Error Saving License, License Key version is invalid.", "License Version", SaveKey(Client, 1, Marker, "LIC"))
            AssertRefused("Error Saving License, License Key version is invalid.  The License Key should begin with LIC.", "License Key", SaveKey(Client, 2, Marker, "KEY"))
            Assert.Equal(0, InvalidTries.GetValue(Nothing))

            AssertRefused(Invalid, "License Key 14", SaveKey(Client, 2, Marker, BuildKey("OTHER" & GetMotherBoardSerialNumber(True), "GUID")))
            Assert.Equal(2, InvalidTries.GetValue(Nothing))
            AssertRefused("Error Saving License." & vbCrLf & "Do not restart services after requesting a manual activation." & vbCrLf & "Please process manual activation again.",
                          "License Activation", SaveKey(Client, 2, Marker, BuildKey(GetMotherBoardSerialNumber(True), "OTHERSESSION")))
            Assert.Equal(3, InvalidTries.GetValue(Nothing))

            Dim LegacyClient = ConnectLegacy()
            For Attempt As Integer = 4 To 6
                AssertRefused("Error Saving License, License Key was Blank", "License Key", Legacy(LegacyClient, "SecureSetOPCSystemsObject", 1, "", "", "LicenseInfo02", New Object() {2, Marker, "LIC-"}))
            Next
            Dim Exceeded As String = "Number of tries execeeded with Invalid License Key, restart FENREVEL Services to try again after saving all configurations."
            AssertRefused(Exceeded, "Number Of Tries", SaveKey(Client, 2, Marker, BuildKey(GetMotherBoardSerialNumber(True), "OTHERSESSION")))
            Assert.Equal({"Error", "Number of tries execeeded with Invalid License Key"}, Send(Of String())(Client, 20, New Maintenance_Update With {.AuthCode = Marker}))
        Finally
            InvalidTries.SetValue(Nothing, 0)
        End Try
    End Sub
End Class
