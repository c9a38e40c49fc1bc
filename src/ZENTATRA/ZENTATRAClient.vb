Imports System.IO
Imports System.Net.Sockets

Namespace ZENTATRA
    ''' <summary>
    ''' The client side of the ZENTATRA framing (shared/protocol.md). SecureOASProtobuf sends a
    ''' protobuf frame; SecureOPCSystems sends a hybrid frame while UseProtobuf is set and a legacy
    ''' frame otherwise. The server's handshake, learnt from each reply, is sent back + 2184 with
    ''' the next request; a connection's first request carries 0.
    ''' </summary>
    Public Class ZENTATRAClient
        Implements IOPCWCF

        Private m_Client As TcpClient
        Private m_Stream As NetworkStream
        Private ReadOnly m_ClientHandshake As Integer = New Random().Next(1, 10000)
        Private ReadOnly m_BaseInstanceID As String = Guid.NewGuid.ToString
        Private m_ServerHandshake As Integer
        Private m_HandshakeOffset As Integer
        Private m_HandshakeKnown As Boolean = False

        Public Property UseProtobuf As Boolean = True Implements IOPCWCF.UseProtobuf

        Public ReadOnly Property BaseInstanceID As String Implements IOPCWCF.BaseInstanceID
            Get
                Return m_BaseInstanceID
            End Get
        End Property

        ''' <summary>
        ''' A packet the server finds invalid gets no reply, so a read gives up after ten seconds.
        ''' </summary>
        Public Sub Connect(Node As String, Port As Integer)
            m_Client = New TcpClient With {.ReceiveTimeout = 10000}
            m_Client.Connect(Node, Port)
            m_Stream = m_Client.GetStream
        End Sub

        ''' <summary>
        ''' The user, password and flag travel inside the packet's own data; the frame does not
        ''' carry them.
        ''' </summary>
        Public Function SecureOASProtobuf(Data As Byte(), UserName As String, EncryptedPassword As String, Compress As Boolean) As Byte() Implements IOPCWCF.SecureOASProtobuf
            Dim HeaderStream As New MemoryStream
            ProtoBuf.Serializer.Serialize(HeaderStream, New Client_Send With {.ClientHandshake = m_ClientHandshake, .Handshake = NextHandshake(), .Length = Data.Length})
            Return Exchange(1, HeaderStream.ToArray, Data)
        End Function

        Public Function SecureOPCSystems(Data As Byte()) As Byte() Implements IOPCWCF.SecureOPCSystems
            If UseProtobuf Then
                Return Exchange(2, ClassByteConvert.ToByte(1, m_ClientHandshake, NextHandshake(), Data.Length), Data)
            End If
            Dim Request(Data.Length + 7) As Byte
            Array.Copy(BitConverter.GetBytes(CDbl(Data.Length)), Request, 8)
            Array.Copy(Data, 0, Request, 8, Data.Length)
            m_Stream.Write(Request, 0, Request.Length)
            Return ReadBytes(CInt(BitConverter.ToDouble(ReadBytes(8), 0)))
        End Function

        Private Function NextHandshake() As Integer
            If m_HandshakeKnown Then Return m_ServerHandshake + 2184
            Return 0
        End Function

        ''' <summary>
        ''' Sends Double framing · Int32 header length · header · payload in one write, and reads
        ''' the reply's header and payload.
        ''' </summary>
        Private Function Exchange(Framing As Double, Header As Byte(), Data As Byte()) As Byte()
            Dim Request(Header.Length + Data.Length + 11) As Byte
            Array.Copy(BitConverter.GetBytes(Framing), Request, 8)
            Array.Copy(BitConverter.GetBytes(Header.Length), 0, Request, 8, 4)
            Array.Copy(Header, 0, Request, 12, Header.Length)
            Array.Copy(Data, 0, Request, 12 + Header.Length, Data.Length)
            m_Stream.Write(Request, 0, Request.Length)

            ReadBytes(8)
            Dim ReplyHeader As Byte() = ReadBytes(BitConverter.ToInt32(ReadBytes(4), 0))
            Dim Handshake, Offset, Length As Integer
            If Framing = 1 Then
                Dim ServerSend As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(ReplyHeader))
                Handshake = ServerSend.Handshake
                Offset = ServerSend.Offset
                Length = ServerSend.Length
            Else
                Dim ServerSend As Object() = ClassByteConvert.FromByte(ReplyHeader)
                Handshake = CInt(ServerSend(2))
                Offset = CInt(ServerSend(3))
                Length = CInt(ServerSend(4))
            End If
            If Not m_HandshakeKnown Then
                m_HandshakeOffset = Offset - 4811
                m_HandshakeKnown = True
            End If
            m_ServerHandshake = Handshake - m_ClientHandshake + m_HandshakeOffset
            Return ReadBytes(Length)
        End Function

        Private Function ReadBytes(Count As Integer) As Byte()
            Dim Buffer(Count - 1) As Byte
            m_Stream.ReadExactly(Buffer, 0, Count)
            Return Buffer
        End Function
    End Class
End Namespace
