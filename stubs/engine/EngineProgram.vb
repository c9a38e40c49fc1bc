' Stand-in for the engine, a host program that can't be had here. It listens on 127.0.0.1 at
' the port it is given, answers 317 and 300 with the version it is given (311 by default),
' takes the licence array of 382, 1382 and the legacy SecureSetOPCSystemsObject apart, prints
' it and answers "Success". It does not check what the licence host sends.
'   dotnet Engine.dll PORT [VERSION]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports BelreVia

Module EngineProgram
    Private m_Version As Integer = 311

    Sub Main(args As String())
        Dim Port As Integer = CInt(args(0))
        If args.Length > 1 Then m_Version = CInt(args(1))
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine($"Engine stand-in listening on 127.0.0.1:{Port}, version {m_Version}")
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Task.Run(Sub() Serve(Client))
        Loop
    End Sub

    ''' <summary>
    ''' Answers one connection's frames (shared/protocol.md) until the host closes it. Its own
    ''' handshake is 0 and its offset 0, so the first reply's Offset is 4811.
    ''' </summary>
    Private Sub Serve(Client As TcpClient)
        Dim Stream As NetworkStream = Client.GetStream
        Dim FirstReply As Boolean = True
        Try
            Do
                Dim Framing As Double = BitConverter.ToDouble(Read(Stream, 8), 0)
                If Framing = 1 OrElse Framing = 2 Then
                    Dim Header As Byte() = Read(Stream, BitConverter.ToInt32(Read(Stream, 4), 0))
                    Dim ClientHandshake, Length As Integer
                    If Framing = 1 Then
                        Dim ClientSend = ProtoBuf.Serializer.Deserialize(Of Client_Send)(New MemoryStream(Header))
                        ClientHandshake = ClientSend.ClientHandshake
                        Length = ClientSend.Length
                    Else
                        Dim ClientSend As Object() = ClassByteConvert.FromByte(Header)
                        ClientHandshake = CInt(ClientSend(1))
                        Length = CInt(ClientSend(3))
                    End If
                    Dim Payload As Byte() = Read(Stream, Length)
                    Dim Reply As Byte() = If(If(Framing = 1, ProtobufReply(Payload), LegacyReply(Payload)), New Byte() {})
                    Dim Offset As Short = If(FirstReply, CShort(4811), CShort(0))
                    FirstReply = False
                    Dim ReplyHeader As Byte()
                    If Framing = 1 Then
                        ReplyHeader = ToBytes(New Server_Send With {.Version = 1, .FENREVELVersion = CShort(m_Version), .Handshake = ClientHandshake, .Offset = Offset, .Length = Reply.Length})
                    Else
                        ReplyHeader = ClassByteConvert.ToByte(1, m_Version, ClientHandshake, Offset, Reply.Length)
                    End If
                    Write(Stream, BitConverter.GetBytes(Framing), BitConverter.GetBytes(ReplyHeader.Length), ReplyHeader, Reply)
                Else
                    Dim Reply As Byte() = If(LegacyReply(Read(Stream, CInt(Framing))), New Byte() {})
                    Write(Stream, BitConverter.GetBytes(CDbl(Reply.Length)), Reply)
                End If
            Loop
        Catch ex As Exception
            Client.Close()
        End Try
    End Sub

    Private Function ProtobufReply(Payload As Byte()) As Byte()
        Dim Packet = ProtoBuf.Serializer.Deserialize(Of OASPacket)(New MemoryStream(Payload))
        Dim Data As Byte() = If(Packet.DataAsBytes, New Byte() {})
        Select Case Packet.CommandNumber
            Case 317
                Return ToBytes(New Response_GetVersionAndClientPacketRate With {.OASVersion = m_Version})
            Case 300
                Return ToBytes(New Response_GetVersion_6 With {.OASVersion = m_Version})
            Case 382, 1382
                If Packet.CommandNumber = 1382 Then
                    Using Reader As New BinaryReader(New MemoryStream(Data))
                        Console.WriteLine($"1382: AB {Reader.ReadString()}, instance {Reader.ReadString()}")
                        Data = Reader.ReadBytes(Reader.ReadInt32())
                    End Using
                End If
                Dim Values = ProtoBuf.Serializer.Deserialize(Of OAS_Value())(New MemoryStream(Data))
                PrintLicence(Values.Select(Function(v) v.GetValue).ToArray)
                Return ToBytes(New String() {"Success"})
        End Select
        Return Nothing
    End Function

    Private Function LegacyReply(Payload As Byte()) As Byte()
        Dim Request As Object() = ClassByteConvert.FromByte(Payload)
        Dim Args As Object() = CType(Request(2), Object())
        Select Case CStr(Request(1))
            Case "GetVersion", "GetVersionAndClientPacketRate"
                Return ClassByteConvert.ToByte(m_Version)
            Case "SecureSetOPCSystemsObject"
                PrintLicence(CType(Args(4), Object()))
                Return ClassByteConvert.ToByte(New String() {"Success"})
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The licence array: 0 its version, 1 its code, 2 enabled, 3 to 28 the product flags,
    ''' 29 the serial number, 30 tags, 31 clients, 32 to 34 the maintenance date.
    ''' </summary>
    Private Sub PrintLicence(Values As Object())
        Console.WriteLine($"Licence received: enabled {Values(2)}")
        If Values.Length > 29 Then
            Console.WriteLine($"  serial number: {Values(29)}")
            Console.WriteLine($"  product flags: {String.Join(" ", Values.Skip(3).Take(26))}")
        End If
    End Sub

    Private Function ToBytes(Of T)(Value As T) As Byte()
        Dim Stream As New MemoryStream
        ProtoBuf.Serializer.Serialize(Stream, Value)
        Return Stream.ToArray
    End Function

    Private Function Read(Stream As NetworkStream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Stream.ReadExactly(Buffer, 0, Count)
        Return Buffer
    End Function

    Private Sub Write(Stream As NetworkStream, ParamArray Parts As Byte()())
        Dim Frame As Byte() = Parts.SelectMany(Function(p) p).ToArray
        Stream.Write(Frame, 0, Frame.Length)
    End Sub
End Module
