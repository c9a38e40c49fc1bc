Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Partial Module ModuleCommon

#Region "Declarations"

    Friend m_SystemError01 As Boolean
    Friend m_SystemError04 As Boolean
    Friend m_SystemErrorLicense01, m_SystemErrorLicense02, m_SystemErrorLicense03, m_SystemErrorLicense04, m_SystemErrorLicense05,
        m_SystemErrorLicense06, m_SystemErrorLicense07, m_SystemErrorLicense08, m_SystemErrorLicense09, m_SystemErrorLicense10,
        m_SystemErrorLicense11, m_SystemErrorLicense12, m_SystemErrorLicense13, m_SystemErrorLicense14, m_SystemErrorLicense15,
        m_SystemErrorLicense16, m_SystemErrorLicense17, m_SystemErrorLicense19, m_SystemErrorLicense20, m_SystemErrorLicense21,
        m_SystemErrorLicense23, m_SystemErrorLicense24, m_SystemErrorLicense25, m_SystemErrorLicense26, m_SystemErrorLicense27,
        m_SystemErrorLicense28, m_SystemErrorLicense29, m_SystemErrorLicense30, m_SystemErrorLicense31, m_SystemErrorLicense32,
        m_SystemErrorLicense33, m_SystemErrorLicense34, m_SystemErrorLicense35, m_SystemErrorLicense36, m_SystemErrorLicense37,
        m_SystemErrorLicense38, m_SystemErrorLicense39, m_SystemErrorLicense41 As Boolean
    Friend m_SystemErrorLoadLicense01, m_SystemErrorLoadLicense02, m_SystemErrorLoadLicense03, m_SystemErrorLoadLicense04,
        m_SystemErrorLoadLicense05, m_SystemErrorLoadLicense06, m_SystemErrorLoadLicense07, m_SystemErrorLoadLicense08,
        m_SystemErrorLoadLicense17, m_SystemErrorLoadLicense18, m_SystemErrorLoadLicense19, m_SystemErrorLoadLicense20,
        m_SystemErrorLoadLicense21 As Boolean

    Friend RestrictedNumberOfClientsToUse As Integer
    Friend LastUsedRandomNumberFromLicenseFile As Integer
    ''' <summary>
    ''' The host's one user. The password is kept in the encrypted form that clients send.
    ''' </summary>
    Friend MasterUserName As String
    Friend MasterPassword As String
    Friend OEM_Support_Email As String

    ''' <summary>
    ''' The running engines by ClassNetworkNodeAndPort.KeyName, as the container timer last read
    ''' them.
    ''' </summary>
    Private m_RunningNodes As New SortedList
    Friend m_ContainerTimer As Timer
    Private m_InContainerTimer As Boolean = False

#End Region

#Region "Start"

    Friend Sub Init()
        WinOS = OperatingSystem.IsWindows
        LinuxOS = OperatingSystem.IsLinux
        NETCoreProcessType = RuntimeInformation.ProcessArchitecture.ToString
        OPCSystemsVersionNumber = 311
        OEM_Short_Product_Name = "FENREVEL"
        OEM_LicenseFile = "FENREVEL.License"
        OEM_ProgramData_Folder = "FENREVEL"
        OEM_Support_Email = "support@fenrevel.example"
        OEM_Contact_Company_for_Maintenance_Renewal = "Contact FENREVEL to renew Software Maintenance."
        MasterUserName = Environment.GetEnvironmentVariable("FENREVEL_MASTER_USER")
        MasterPassword = Environment.GetEnvironmentVariable("FENREVEL_MASTER_PASSWORD")

        m_SystemErrors = New Hashtable
        m_SystemErrorCounts = New Hashtable
        m_SystemGroupErrorCounts = New Hashtable
        m_ListOfContainers = New Hashtable
        _shell = New ToolBox.Bridge.ShellConfigurator

        LoadGUIDFile()
        If String.IsNullOrEmpty(InstanceGUID) Then
            NewStartInstanceGUID = Guid.NewGuid.ToString
            SaveGUIDFile()
        End If

        m_ContainerTimer = New Timer(AddressOf ContainerTimerTick, Nothing, 0, 5000)
    End Sub

    ''' <summary>
    ''' Reads the running engines, marks the list changed when their set changed, and runs the
    ''' demo check, which also loads the licence on its first call. A failed read (Nothing)
    ''' leaves the list as it was.
    ''' </summary>
    Private Sub ContainerTimerTick(state As Object)
        If m_InContainerTimer Then Exit Sub
        m_InContainerTimer = True
        Try
            Dim Running As List(Of Container) = Container.RunningContainers()
            If Running IsNot Nothing Then
                Dim Nodes As New SortedList
                For Each RunningContainer In Running
                    If RunningContainer.ports.Count > 0 Then
                        Dim NodeAndPort As New ClassNetworkNodeAndPort(RunningContainer.IPAddress, RunningContainer.ports(0).internalPort)
                        Nodes(NodeAndPort.KeyName) = NodeAndPort
                    End If
                Next
                If String.Join(",", Nodes.Keys.Cast(Of String)) <> String.Join(",", m_RunningNodes.Keys.Cast(Of String)) Then
                    m_RunningNodes = Nodes
                    m_ContainerListModified = True
                End If
            End If
            ProcessDemoCheckAndStartRuntime()
        Catch ex As Exception
        End Try
        m_InContainerTimer = False
    End Sub

    ''' <summary>
    ''' One node per running engine: a new engine gets a node, a node whose engine left is
    ''' stopped and dropped.
    ''' </summary>
    Private Sub UpdateListOfNodes()
        Dim Nodes As SortedList = m_RunningNodes
        For Each Key As String In m_ListOfContainers.Keys.Cast(Of String).ToList
            If Not Nodes.Contains(Key) Then
                CType(m_ListOfContainers(Key), ClassClientNetworkNode).PrepareForKill()
                m_ListOfContainers.Remove(Key)
            End If
        Next
        For Each Entry As DictionaryEntry In Nodes
            If Not m_ListOfContainers.Contains(Entry.Key) Then
                Dim NodeAndPort As ClassNetworkNodeAndPort = Entry.Value
                m_ListOfContainers.Add(Entry.Key, New ClassClientNetworkNode(NodeAndPort.NetworkNode, NodeAndPort.PortNumber.ToString))
            End If
        Next
        m_UpdateLicenses = True
    End Sub

    ''' <summary>
    ''' The first NumberOfContainers nodes, in key order, get the licence; the rest are disabled.
    ''' </summary>
    Private Sub UpdateLicenseNodes()
        Dim Keys As List(Of String) = m_ListOfContainers.Keys.Cast(Of String).ToList
        Keys.Sort(StringComparer.Ordinal)
        For Index As Integer = 0 To Keys.Count - 1
            CType(m_ListOfContainers(Keys(Index)), ClassClientNetworkNode).SetLicenseValues(Index < NumberOfContainers, m_LicenseArray)
        Next
    End Sub

    ''' <summary>
    ''' One request as ZENTATRAServer received it: an OASPacket (protobuf) or an object array
    ''' {1, CommandName, {client_version, args…}} (legacy). Gives back the reply's bytes, or
    ''' Nothing for an empty reply.
    ''' </summary>
    Friend Function SecureWCFOPCSystems(Data As Byte(), UseProtobuf As Boolean, OnlyAllowGetVersion As Boolean) As Byte()
        If UseProtobuf Then
            Dim Packet As OASPacket = ProtoBuf.Serializer.Deserialize(Of OASPacket)(New MemoryStream(Data))
            Return localSecureWCFOPCSystems(0, Packet.CommandNumber.ToString, Nothing, 0, "", True, If(Packet.DataAsBytes, New Byte() {}), OnlyAllowGetVersion)
        End If
        Dim Request As Object() = ClassByteConvert.FromByte(Data)
        Dim Reply As Object = localSecureWCFOPCSystems(0, Request(1), Request, 0, "", False, Nothing, OnlyAllowGetVersion)
        If Reply Is Nothing Then Return Nothing
        Return ClassByteConvert.ToByte(CType(Reply, Object()))
    End Function

#End Region

#Region "System Errors"

    ''' <summary>
    ''' Records a message under type → group → category, and keeps the counts of categories in
    ''' error per type and per group. Locks the tables in the order m_SystemErrors documents.
    ''' </summary>
    Friend Sub LogSystemError(LogType As Integer, IsError As Boolean, SystemType As String, Group As String, Category As String,
                              MessageID As Integer, Message As String, Optional ForcePrevMessage As Boolean = False,
                              Optional KeepInstance As Boolean = False, Optional KeepInstanceID As String = "")
        SyncLock m_SystemErrors.SyncRoot
            SyncLock m_SystemErrorCounts.SyncRoot
                SyncLock m_SystemGroupErrorCounts.SyncRoot
                    If Not m_SystemErrors.Contains(SystemType) Then m_SystemErrors(SystemType) = New Hashtable
                    Dim Groups As Hashtable = m_SystemErrors(SystemType)
                    If Not Groups.Contains(Group) Then Groups(Group) = New Hashtable
                    Dim Categories As Hashtable = Groups(Group)
                    If Categories.Contains(Category) Then
                        CType(Categories(Category), ClassSystemError).NewMessage(IsError, DateTime.Now, Message, MessageID, ForcePrevMessage, KeepInstance, KeepInstanceID)
                    Else
                        Categories(Category) = New ClassSystemError(IsError, DateTime.Now, SystemType, Group, Category, Message, MessageID, ForcePrevMessage, KeepInstance, KeepInstanceID)
                    End If

                    If Not m_SystemGroupErrorCounts.Contains(SystemType) Then m_SystemGroupErrorCounts(SystemType) = New Hashtable
                    Dim GroupCounts As Hashtable = m_SystemGroupErrorCounts(SystemType)
                    GroupCounts(Group) = Categories.Values.Cast(Of ClassSystemError).Count(Function(e) e.IsError)
                    m_SystemErrorCounts(SystemType) = GroupCounts.Values.Cast(Of Integer).Sum()

                    If IsError Then SystemErrorHasOccurredAndNotRead = True
                    SystemErrorExists = m_SystemErrorCounts.Values.Cast(Of Integer).Any(Function(Count) Count > 0)
                End SyncLock
            End SyncLock
        End SyncLock
    End Sub

#End Region

#Region "Security and Licence"

    ''' <summary>
    ''' While no master user is set every request is allowed; otherwise the name and the
    ''' encrypted password must both match.
    ''' </summary>
    Friend Function ValidUserID(SecUserName As String, SecPasswordEncrypted As String, Request As String) As Boolean
        If String.IsNullOrEmpty(MasterUserName) Then Return True
        Return SecUserName = MasterUserName AndAlso SecPasswordEncrypted = MasterPassword
    End Function

    ''' <summary>
    ''' Sets SerialNumberExpired when the maintenance expiration is not a date or lies before
    ''' today; returns the opposite.
    ''' </summary>
    Friend Function VerifyValidSerialNumber() As Boolean
        Try
            SerialNumberExpired = New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay) < DateTime.Today
        Catch ex As Exception
            SerialNumberExpired = True
        End Try
        Return Not SerialNumberExpired
    End Function

    ''' <summary>
    ''' Takes away what the licence grants and tells the engines.
    ''' </summary>
    Friend Sub DisableLicense()
        FullyLicensed = False
        LicenseDemoMode = False
        AlarmNET_License = False
        TrendNET_License = False
        DataLog_License = False
        Report_License = False
        WinFormHMI_License = False
        WebHMI_License = False
        UIEngine_License = False
        DataRoute_License = False
        Recipe_License = False
        WebAlarm_License = False
        WebTrend_License = False
        OPCClient_License = False
        OPCGauge_License = False
        NETDataConnector_License = False
        WPFHMI_License = False
        Excel_License = False
        Modbus_License = False
        ABLogix_License = False
        ABClassic_License = False
        Siemens_License = False
        MQTT_License = False
        Kafka_License = False
        AWSIoTGateway_License = False
        MTConnect_License = False
        REST_License = False
        Azure_License = False
        PCL_License = False
        NumberOfContainers = 0
        SetLicenseArray()
    End Sub

    Private Const ScrambleAlphabet As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

    ''' <summary>
    ''' The scrambling of the licence code and key: each letter or digit is shifted along
    ''' ScrambleAlphabet by an amount that follows the length, the position and the characters
    ''' before it. The length stays, and the result is letters and digits only.
    ''' </summary>
    Friend Function ScrambleCode(Code As String) As String
        Dim Scrambled As New StringBuilder
        Dim Shift As Integer = Code.Length Mod ScrambleAlphabet.Length
        For Position As Integer = 0 To Code.Length - 1
            Dim Plain As Integer = ScrambleAlphabet.IndexOf(Code(Position))
            If Plain < 0 Then Throw New ArgumentException("Only letters and digits can be scrambled.")
            Scrambled.Append(ScrambleAlphabet((Plain + Shift) Mod ScrambleAlphabet.Length))
            Shift = NextScrambleShift(Shift, Plain, Position)
        Next
        Return Scrambled.ToString
    End Function

    ''' <summary>
    ''' The inverse of ScrambleCode; Nothing for text ScrambleCode cannot have produced.
    ''' </summary>
    Friend Function DescrambleCode(Code As String) As String
        If Code Is Nothing Then Return Nothing
        Dim Plain As New StringBuilder
        Dim Shift As Integer = Code.Length Mod ScrambleAlphabet.Length
        For Position As Integer = 0 To Code.Length - 1
            Dim Scrambled As Integer = ScrambleAlphabet.IndexOf(Code(Position))
            If Scrambled < 0 Then Return Nothing
            Dim PlainIndex As Integer = (Scrambled - Shift + ScrambleAlphabet.Length) Mod ScrambleAlphabet.Length
            Plain.Append(ScrambleAlphabet(PlainIndex))
            Shift = NextScrambleShift(Shift, PlainIndex, Position)
        Next
        Return Plain.ToString
    End Function

    Private Function NextScrambleShift(Shift As Integer, Plain As Integer, Position As Integer) As Integer
        Return (Shift + Plain * 7 + Position + 13) Mod ScrambleAlphabet.Length
    End Function

#End Region

#Region "Hex and Text"

    ''' <summary>
    ''' Hex text to a number; text that is not hex gives -1.
    ''' </summary>
    Friend Function ConvertHexToInt32(Hex As String) As Integer
        Try
            Return Convert.ToInt32(Hex, 16)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Hex text to a number; text that is not hex gives 0.
    ''' </summary>
    Friend Function ConvertHexToUInt32(Hex As String) As UInteger
        Try
            Return Convert.ToUInt32(Hex, 16)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Hex text to a number; text that is not hex gives -1.
    ''' </summary>
    Friend Function ConvertHexToInt64(Hex As String) As Long
        Try
            Return Convert.ToInt64(Hex, 16)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Friend Function ConvertInt32ToHex1(Value As Integer) As String
        Return Value.ToString("X1")
    End Function

    Friend Function ConvertInt32ToHex2(Value As Integer) As String
        Return Value.ToString("X2")
    End Function

    Friend Function ConvertUInt32ToHex(Value As UInteger) As String
        Return Value.ToString("X")
    End Function

    Friend Function ConvertInt64ToHex(Value As Long) As String
        Return Value.ToString("X")
    End Function

    Friend Function ExtractCharsAndDigits(Text As String) As String
        Return New String(Text.Where(Function(c) Char.IsAsciiLetterOrDigit(c)).ToArray)
    End Function

    Friend Function ExtractHexDigits(Text As String) As String
        Return New String(Text.Where(Function(c) Char.IsAsciiHexDigit(c)).ToArray)
    End Function

    Friend Function CheckIfLong(Character As Char) As Boolean
        Return Char.IsAsciiDigit(Character)
    End Function

    ''' <summary>
    ''' The first value of a WMI property (Windows only).
    ''' </summary>
    Friend Function identifier(WmiClass As String, WmiProperty As String) As String
        For Each Instance As ManagementObject In New ManagementClass(WmiClass).GetInstances()
            If Instance(WmiProperty) IsNot Nothing Then Return Instance(WmiProperty).ToString
        Next
        Return ""
    End Function

#End Region

End Module
