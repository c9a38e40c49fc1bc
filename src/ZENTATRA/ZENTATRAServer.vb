Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks

Namespace ZENTATRA
    ''' <summary>
    ''' Accepts TCP connections, reads length-prefixed requests on each one, passes every complete
    ''' request to ModuleCommon.SecureWCFOPCSystems and writes back a framed reply; the first 8
    ''' bytes of a request, read as a Double, choose between the protobuf, hybrid and plain
    ''' framings.
    ''' </summary>
    Class ZENTATRAServer

#Region "Declarations New"

        Protected Const defaultport As Integer = 58729

        ''' <summary>
        ''' Backlog of not-yet-accepted connections handed to each listener's Start.
        ''' </summary>
        Protected Const connectionQueue As Integer = 100

        ' A request's declared length grows the receive buffer up to this size, no further.
        Protected Const maxReceiveBufferSize As Integer = 65536

        Protected Const threadPoolMin As Integer = 500
        ''' <summary>
        ''' Every StartListening call appends its address here, and the loop then builds one
        ''' listener per entry.
        ''' </summary>
        Protected nics As List(Of IPAddress) = New List(Of IPAddress)
        Protected listeners As List(Of ZENTATRAListener) = New List(Of ZENTATRAListener)
        ''' <summary>
        ''' One generator serves all connections; Random.Shared may be called from several threads
        ''' at once, which matters because replies for different connections are built concurrently.
        ''' </summary>
        Protected m_HandshakeRandom As Random = Random.Shared

#End Region


#Region "Methods"

        ''' <summary>
        ''' 8-byte Double prefixes (1.0 and 2.0) that open protobuf and hybrid replies, filled in by
        ''' StartListening before any connection is accepted.
        ''' </summary>
        Protected PacketVersionInBytes As Byte()
        Protected HybridPacketVersionInBytes As Byte()
        Protected FENREVELVersionInBytes As Byte()

        Private Sub LogThreads()
        End Sub

        Public Sub StartListening()
            StartListening(defaultport)
        End Sub

        Public Sub StartListening(port As Integer)
            StartListening(Nothing, port)
        End Sub

        ''' <summary>
        ''' A Nothing address means IPAddress.Any, so the port is bound on every local interface.
        ''' </summary>
        Public Sub StartListening(ipaddr As IPAddress, port As Integer)
            Try
                PacketVersionInBytes = BitConverter.GetBytes(CDbl(1))
                HybridPacketVersionInBytes = BitConverter.GetBytes(CDbl(2))
                FENREVELVersionInBytes = BitConverter.GetBytes(CShort(ModuleCommon.OPCSystemsVersionNumber))

                'start threadpool with larger number of available workers to handle multiple threads handling new server connections
                ThreadPool.SetMinThreads(threadPoolMin, threadPoolMin)

                If ipaddr Is Nothing Then
                    nics.Add(IPAddress.Any)
                Else
                    nics.Add(ipaddr)
                End If

                For Each nic As IPAddress In nics
                    Dim ipd As IPEndPoint = New IPEndPoint(nic, port)
                    Dim listener As ZENTATRAListener = New ZENTATRAListener(ipd)
                    listeners.Add(listener)

                    listener.Start(connectionQueue)
                    ' AcceptConnection is an Async Sub and returns at its first Await, so the loop
                    ' moves on to the next address without waiting for a client.
                    AcceptConnection(listener)
                Next

            Catch ex As Exception
                ' Rethrows unchanged, so the caller sees the original bind or start failure.
                Throw
            End Try
        End Sub

        Public Sub StopListening()
            For Each listener As ZENTATRAListener In listeners
                ' Each listener is stopped in its own Try, so one failure does not leave the rest
                ' running.
                Try
                    listener.Stop()
                Catch ex As Exception

                End Try
            Next
        End Sub

        ''' <summary>
        ''' Queues the reply work on state.Processing, so replies on one connection are written one
        ''' at a time and in request order even when requests arrive faster than they are handled.
        ''' </summary>
        Private Sub ProcessData(requestData As Byte(), state As ZENTATRAState)
            state.Processing = state.Processing.ContinueWith(
                Sub(previous As Task)
                    Dim returnData As Byte()
                    Try

                        ' For an invalid or disabled connection returnData stays Nothing and the
                        ' client gets an empty payload.
                        If Not state.InvalidPacket And Not state.Disable Then
                            returnData = ModuleCommon.SecureWCFOPCSystems(requestData, state.UseProtobuf, state.HandShakeIsZero)
                        End If

                        If returnData Is Nothing Then
                            ' If the exchange that carried a zero handshake produces no result,
                            ' the connection stops handing requests to SecureWCFOPCSystems for
                            ' good.
                            If state.HandShakeIsZero Then
                                state.Disable = True
                            End If

                            returnData = New Byte() {}
                        Else
                            If state.HandShakeIsZero Then state.HandShakeIsZero = False
                        End If

                        'register tcp
                        Dim headerLength As Integer = 8
                        Dim headerBytes As Byte() = {}

                        If state.UseProtobuf Or state.UseHybrid Then
                            headerLength = 22
                        End If

                        If state.UseProtobuf Or state.UseHybrid Then
                            Dim abOffset As Short = 0
                            ' The offset is picked once per connection; only the reply that picks
                            ' it sends abOffset, and later replies send 0.
                            If state.HandShakeOffset = 0 Then
                                state.HandShakeOffset = CShort(m_HandshakeRandom.Next(10000))
                                If state.HandShakeOffset = 0 Then state.HandShakeOffset = 4813 'reset just in that chance it is zero even though it shouldn't be
                                ' The client receives the offset plus 4811, e.g. a drawn offset of
                                ' 200 is sent as 5011.
                                abOffset = CShort(state.HandShakeOffset + 4811)
                            End If

                            ' A fresh value per reply; ReadClientAsync expects the next request to
                            ' carry this value plus 2184, or 0.
                            state.HandShake = m_HandshakeRandom.Next(1073736821)
                            If state.HandShake = 0 Then state.HandShake = 1 'shouldn't be zero, but that's not a big deal
                            If state.UseProtobuf Then
                                Dim serStream As IO.MemoryStream = New IO.MemoryStream
                                Dim TCPInit As New Server_Send
                                TCPInit.Version = 1
                                TCPInit.FENREVELVersion = CShort(ModuleCommon.OPCSystemsVersionNumber)
                                ' Example: HandShake 1000, ClientHandshake 50 and offset 200 give
                                ' 850.
                                TCPInit.Handshake = state.HandShake + state.ClientHandshake - state.HandShakeOffset
                                TCPInit.Offset = abOffset
                                TCPInit.Length = returnData.Length
                                ProtoBuf.Serializer.Serialize(serStream, TCPInit)
                                headerBytes = serStream.ToArray
                            ElseIf state.UseHybrid Then
                                headerBytes = ClassByteConvert.ToByte(New Object() {
                                    1,
                                    ModuleCommon.OPCSystemsVersionNumber,
                                    state.HandShake + state.ClientHandshake - state.HandShakeOffset,
                                    abOffset,
                                    returnData.Length
                                })
                            End If


                            ' Layout is version Double (8), header length Int32 (4), header,
                            ' payload; a 20-byte header and 100-byte payload give a 132-byte
                            ' packet with the payload at 32.
                            Dim payloadOffset As Integer = headerBytes.Length + 12

                            Dim sendBytes As Byte() = New Byte(returnData.Length + payloadOffset - 1) {}
                            If state.UseProtobuf Then
                                Array.Copy(PacketVersionInBytes, sendBytes, 8)
                            ElseIf state.UseHybrid Then
                                Array.Copy(HybridPacketVersionInBytes, sendBytes, 8)
                            End If
                            ' The header length is written in the machine's byte order, as
                            ' ReadClientAsync reads it with BitConverter.ToInt32 at offset 8.
                            Array.Copy(BitConverter.GetBytes(headerBytes.Length), 0, sendBytes, 8, 4)
                            Array.Copy(headerBytes, 0, sendBytes, 12, headerBytes.Length)
                            Array.Copy(returnData, 0, sendBytes, payloadOffset, returnData.Length)

                            state.Stream.Write(sendBytes, 0, sendBytes.Length)
                        Else
                            ' Plain framing: the payload length as an 8-byte Double, then the
                            ' payload; a 50-byte reply becomes 58 bytes.
                            Dim sendBytes(returnData.Length + headerLength - 1) As Byte

                            Array.Copy(BitConverter.GetBytes(CDbl(returnData.Length)), 0, sendBytes, headerLength - 8, 8)
                            Array.Copy(returnData, 0, sendBytes, headerLength, returnData.Length)

                            state.Stream.Write(sendBytes, 0, sendBytes.Length)
                        End If
                        LogThreads()

                    Catch ex As Exception
                        ' Any failure while building or writing a reply ends the connection.
                        state.Client.Close()
                    End Try
                End Sub)
        End Sub

        ''' <summary>
        ''' Accepts one client, starts its read loop without awaiting it, then calls itself to
        ''' accept the next; the chain ends once the listener reports it is no longer active.
        ''' </summary>
        Private Async Sub AcceptConnection(listener As ZENTATRAListener)
            If listener IsNot Nothing AndAlso listener.IsActive Then

                Try
                    Dim client = Await listener.AcceptTcpClientAsync()
                    ReadClientAsync(New ZENTATRAState(client))
                    AcceptConnection(listener)
                Catch ex As Exception
                    ' After a failed accept the retry is queued on the thread pool rather than run
                    ' inline; after StopListening this re-entry finds IsActive false and returns.
                    Task.Run(Sub() AcceptConnection(listener))
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Reads one chunk, adds it to the current request, dispatches the request when it is
        ''' complete, then calls itself for the next chunk.
        ''' </summary>
        Private Async Sub ReadClientAsync(state As ZENTATRAState)
            Try
                ' Bytes left over from the previous request are handled as if just read, before
                ' reading the socket again.
                Dim numberOfBytesRead As Integer = state.Pending.Length
                If numberOfBytesRead > 0 Then
                    state.Buffer = state.Pending
                    state.Pending = {}
                Else
                    numberOfBytesRead = Await state.Stream.ReadAsync(state.Buffer, 0, state.Buffer.Length)
                End If
                Try
                    Dim bufferOffset = 0
                    Dim contentByteLength As Integer = 0
                    If 0 < numberOfBytesRead Then
                        Dim invalidPacket As Boolean = False
                        Dim requestHandshake As Integer
                        ' BytesRead = 0 means this chunk starts a request, so it begins with a
                        ' header.
                        If state.BytesRead = 0 Then

                            Dim headerOne As Double = BitConverter.ToDouble(state.Buffer, 0)
                            ' A value of 1 selects protobuf framing and 2 hybrid; any other value
                            ' is taken as the payload length itself.
                            If headerOne > 0 And headerOne < 3 Then
                                Dim headerLength As Integer = BitConverter.ToInt32(state.Buffer, 8)
                                ' The declared header must fit in what was read after the 12-byte
                                ' prefix; otherwise the exception closes the connection.
                                If headerLength < 0 OrElse headerLength > numberOfBytesRead - 12 Then
                                    Throw New IO.InvalidDataException("Header length does not fit the received data.")
                                End If

                                Dim headerBytes(headerLength - 1) As Byte
                                For i As Integer = 0 To headerLength - 1
                                    headerBytes(i) = state.Buffer(12 + i)
                                Next
                                If headerOne = 1 Then
                                    Dim ser As Client_Send = ProtoBuf.Serializer.Deserialize(Of Client_Send)(New IO.MemoryStream(headerBytes))
                                    state.ClientHandshake = ser.ClientHandshake
                                    requestHandshake = ser.Handshake
                                    state.ContentLength = ser.Length
                                ElseIf headerOne = 2 Then
                                    Dim ser() As Object = ClassByteConvert.FromByte(headerBytes)
                                    state.ClientHandshake = CInt(ser(1))
                                    requestHandshake = CInt(ser(2))
                                    state.ContentLength = CDbl(ser(3))
                                End If

                                ' A zero handshake is accepted; otherwise it must equal the last
                                ' reply's HandShake plus 2184.
                                If requestHandshake <> 0 AndAlso requestHandshake <> state.HandShake + 2184 Then
                                    invalidPacket = True
                                End If

                                bufferOffset = 12 + headerLength

                                If headerOne = 1 Then
                                    state.UseProtobuf = True
                                ElseIf headerOne = 2 Then
                                    state.UseHybrid = True
                                End If

                                ' Marks the request as unauthenticated, which ProcessData passes
                                ' on and uses to decide whether to disable the connection.
                                If requestHandshake = 0 Then
                                    state.HandShakeIsZero = True
                                End If

                                If invalidPacket Then state.InvalidPacket = True
                            Else
                                state.UseProtobuf = False
                                state.UseHybrid = False
                                ' Plain framing: 8 bytes holding 300.0 mean a 300-byte payload
                                ' starting at offset 8.
                                state.ContentLength = headerOne

                                bufferOffset = 8
                            End If

                            ' The next read buffer follows the declared length but is capped, e.g.
                            ' 300 gives 300 while 1,000,000 gives 65536.
                            state.ReceiveBufferSize = CInt(Math.Min(state.ContentLength, maxReceiveBufferSize))
                        End If

                        contentByteLength = numberOfBytesRead - bufferOffset

                        Dim bytesRead(contentByteLength - 1) As Byte
                        Array.Copy(state.Buffer, bufferOffset, bytesRead, 0, contentByteLength)

                        ' ReceiveBufferSize was just changed, so the buffer for the next read is
                        ' rebuilt from the socket's receive buffer size.
                        state.ResetBuffer()

                        state.Data.AddRange(bytesRead)
                        state.BytesRead += bytesRead.Length

                        ' Bytes past ContentLength belong to the next request, so only the first
                        ' ContentLength bytes form this packet.
                        If state.BytesRead >= state.ContentLength Then
                            Dim packet As Byte() = state.Data.GetRange(0, CInt(state.ContentLength)).ToArray()
                            Dim nextRequest As Byte() = state.Data.Skip(packet.Length).ToArray()
                            state.Reset()
                            ' Reset cleared Data and BytesRead, so the surplus is kept here and
                            ' parsed as a fresh request on the next call.
                            state.Pending = nextRequest

                            ' Reset leaves InvalidPacket as it is, so once set it stops processing
                            ' of every later request on this connection.
                            If Not state.InvalidPacket Then
                                ProcessData(packet, state)
                            End If
                        End If

                        ReadClientAsync(state)

                    Else
                        ' A read of zero bytes means the peer closed; the socket is closed only
                        ' after queued replies have been written.
                        state.Processing.ContinueWith(Sub(previous) state.Client.Close())
                    End If

                    LogThreads()
                Catch ex As Exception
                    LogThreads()
                    state.Processing.ContinueWith(Sub(previous) state.Client.Close())
                End Try
            Catch ex As Exception
                ' Covers failures of the read itself, again deferring the close until pending
                ' replies finish.
                state.Processing.ContinueWith(Sub(previous) state.Client.Close())
            End Try
        End Sub

#End Region


    End Class


End Namespace
