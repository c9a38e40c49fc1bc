' Stand-in for the configuration program, which can't be had here. It connects to a licence
' host, sends GetVersion (300) first as the handshake wants, then one job's request, and prints
' the host's reply field by field.
'   dotnet Configure.dll JOB [ARGUMENTS] [--host HOST] [--port PORT] [--user USER] [--password PASSWORD]
Imports System.IO
Imports System.Reflection
Imports BelreVia
Imports BelreVia.ZENTATRA

Module ConfigureProgram
    Private ReadOnly Jobs As String() = {"version", "state", "code", "savekey KEY", "maintenance MONTH DAY YEAR", "kill",
                                         "screen", "errors [TYPE [GROUP [CATEGORY]]]", "clearerrors", "rescan"}
    Private Const Marker As String = "HEKWN37813"
    Private m_Host As String = "127.0.0.1"
    Private m_Port As Integer = 58729
    Private m_User As String = ""
    Private m_Password As String = ""

    Function Main(args As String()) As Integer
        Dim Arguments As New List(Of String)
        Dim Index As Integer = 0
        While Index < args.Length
            Select Case args(Index)
                Case "--host" : Index += 1 : m_Host = args(Index)
                Case "--port" : Index += 1 : m_Port = CInt(args(Index))
                Case "--user" : Index += 1 : m_User = args(Index)
                Case "--password" : Index += 1 : m_Password = args(Index)
                Case Else : Arguments.Add(args(Index))
            End Select
            Index += 1
        End While
        Dim Job As String = If(Arguments.Count > 0, Arguments(0), "")
        If Not Jobs.Any(Function(j) j.Split(" "c)(0) = Job) Then
            Console.WriteLine("Jobs: " & String.Join(", ", Jobs))
            Return 1
        End If

        Dim Client As New ZENTATRAClient
        Client.Connect(m_Host, m_Port)
        Dim Version = Send(Of Response_GetVersion_6)(Client, 300, 6)
        Select Case Job
            Case "version"
                Print("300 GetVersion", Version)
                Print("301 GetAssemblyVersion", Send(Of String())(Client, 301, Nothing))
            Case "state"
                Print("344 GetLicenseString", Send(Of String)(Client, 344, Nothing))
                Print("319 GetVersionInRuntimeAndLicenseString", Send(Of Version_Runtime_License)(Client, 319, Nothing))
                Print("379 InRuntimeStoppedAndLicenseString", Send(Of Runtime_Stopped_License)(Client, 379, Nothing))
                Print("359 GetFullyLicensed", Send(Of Boolean)(Client, 359, Nothing))
                Print("302 GetNumberOfTagsAllowed", Send(Of Integer)(Client, 302, Nothing))
                Print("309 Stopped", Send(Of Boolean)(Client, 309, Nothing))
                Print("310 Started", Send(Of Boolean)(Client, 310, Nothing))
                Print("323 SecureGetServiceStatusAndErrorStatus", Send(Of Service_Status_And_Error_Status)(Client, 323, Nothing))
            Case "code"
                Print("19 LicenseCode", Send(Of String)(Client, 19, Nothing))
            Case "savekey"
                Dim Values = New Object() {2, Marker, Arguments(1)}.Select(Function(v) New OAS_Value(v)).ToArray
                Print("312 LicenseInfo02", Send(Of String())(Client, 312, New Set_With_OAS_Values With {.UserName = m_User, .EncryptedPassword = m_Password, .OASValues = Values}))
            Case "maintenance"
                Print("20 MaintenanceUpdate", Send(Of String())(Client, 20, New Maintenance_Update With {.Version = 1, .UserName = m_User, .EncryptedPassword = m_Password,
                    .AuthCode = Marker, .Month = Arguments(1), .Day = Arguments(2), .Year = Arguments(3)}))
            Case "kill"
                Print("313 KillLicense", Send(Of String())(Client, 313, New Ver_User_Pass With {.Version = 1, .UserName = m_User, .EncryptedPassword = m_Password}))
            Case "screen"
                For Each Method In {"GetDefaultProperties", "GetProperties"}
                    Dim SubValues As New Config_Sub_Values With {.Version = 1, .MethodName = Method, .PackedValueFromRequest = New Byte() {}}
                    Dim Result = Send(Of Config_Values_Result)(Client, 65, New Config_Values With {.UserName = m_User, .EncryptedPassword = m_Password,
                        .ConfigType = "License", .PackedValueFromRequest = ToBytes(SubValues), .ConvertPropertiesVersion = 3})
                    Print("65 SecureConfigValues License " & Method, Result)
                    If Result.Success Then Print("Properties", FromBytes(Of OAS_Property())(Result.PackedValueFromResponse))
                Next
            Case "errors"
                Dim Levels = Arguments.Skip(1).Concat({"", "", ""}).ToArray
                Print("329 SecureGetServiceErrors", Send(Of System_Errors_Result)(Client, 329, New Get_System_Errors With {.Version = 1,
                    .UserName = m_User, .EncryptedPassword = m_Password, .SystemType = Levels(0), .Group = Levels(1), .Category = Levels(2)}))
            Case "clearerrors"
                Dim LegacyClient As New ZENTATRAClient With {.UseProtobuf = False}
                LegacyClient.Connect(m_Host, m_Port)
                Legacy(LegacyClient, "GetVersion", 6)
                Print("SecureGetOPCSystemsObject ClearSystemErrors", Legacy(LegacyClient, "SecureGetOPCSystemsObject", 1, m_User, m_Password, "ClearSystemErrors"))
            Case "rescan"
                Print("358 ReScanLicense, reply bytes", Send(Client, 358, New Byte() {}).Length)
        End Select
        Return 0
    End Function

    Private Function ToBytes(Of T)(Value As T) As Byte()
        Dim Stream As New MemoryStream
        ProtoBuf.Serializer.Serialize(Stream, Value)
        Return Stream.ToArray
    End Function

    Private Function FromBytes(Of T)(Data As Byte()) As T
        Return ProtoBuf.Serializer.Deserialize(Of T)(New MemoryStream(Data))
    End Function

    Private Function Send(Client As ZENTATRAClient, Command As Integer, Data As Byte()) As Byte()
        Return Client.SecureOASProtobuf(ToBytes(New OASPacket With {.Version = 1, .CommandNumber = Command, .DataAsBytes = Data}), m_User, m_Password, False)
    End Function

    Private Function Send(Of TReply)(Client As ZENTATRAClient, Command As Integer, Request As Object) As TReply
        Return FromBytes(Of TReply)(Send(Client, Command, If(Request Is Nothing, New Byte() {}, ToBytes(Request))))
    End Function

    Private Function Legacy(Client As ZENTATRAClient, Name As String, ParamArray Args As Object()) As Object()
        Return ClassByteConvert.FromByte(Client.SecureOPCSystems(ClassByteConvert.ToByte(1, Name, Args)))
    End Function

    ''' <summary>
    ''' A reply in plain text: a contract field by field, an array item by item, a value as it is.
    ''' </summary>
    Private Sub Print(Title As String, Reply As Object, Optional Indent As String = "")
        If Title <> "" Then Console.WriteLine(Indent & Title & ":")
        Indent &= "  "
        If TypeOf Reply Is OAS_Property Then
            Dim Prop As OAS_Property = Reply
            Print("", $"{Prop.Name} = {Text(Prop.OASValue?.GetValue)}", Indent.Substring(2))
        ElseIf TypeOf Reply Is Array AndAlso Not TypeOf Reply Is Byte() Then
            Dim Number As Integer = 0
            If CType(Reply, Array).Length = 0 Then Console.WriteLine(Indent & "(empty)")
            For Each Item In CType(Reply, Array)
                Number += 1
                Print(If(IsContract(Item), "[" & Number & "]", ""), Item, If(IsContract(Item), Indent, Indent.Substring(2)))
            Next
        ElseIf IsContract(Reply) Then
            For Each Field As FieldInfo In Reply.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                If TypeOf Field.GetValue(Reply) Is Array AndAlso Not TypeOf Field.GetValue(Reply) Is Byte() Then
                    Print(Field.Name, Field.GetValue(Reply), Indent)
                Else
                    Console.WriteLine($"{Indent}{Field.Name}: {Text(Field.GetValue(Reply))}")
                End If
            Next
        Else
            Console.WriteLine(Indent & Text(Reply))
        End If
    End Sub

    Private Function IsContract(Value As Object) As Boolean
        Return Value IsNot Nothing AndAlso Value.GetType.Assembly Is GetType(OASPacket).Assembly AndAlso Not TypeOf Value Is OAS_Property
    End Function

    Private Function Text(Value As Object) As String
        If Value Is Nothing Then Return "(nothing)"
        If TypeOf Value Is Byte() Then Return CType(Value, Byte()).Length & " bytes"
        If TypeOf Value Is String() Then Return String.Join(", ", CType(Value, String()))
        Return Value.ToString.TrimEnd().Replace(vbCrLf, vbLf).Replace(vbLf, vbLf & "    ")
    End Function
End Module
