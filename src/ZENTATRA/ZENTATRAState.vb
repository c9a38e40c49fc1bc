Imports System
Imports System.Collections.Generic
Imports System.Net.Sockets

Namespace ZENTATRA
    ''' <summary>
    ''' Per-connection state shared by the read loop and the reply chain: the socket and stream, the
    ''' request being assembled, the framing mode and the handshake values.
    ''' </summary>
    Class ZENTATRAState
#Region "Properties"

        ''' <summary>
        ''' Payload bytes of the current request, without its header.
        ''' </summary>
        Public Data As List(Of Byte) = New List(Of Byte)
        Public Client As TcpClient
        Public Stream As NetworkStream
        ''' <summary>
        ''' Counts payload bytes so far; 0 tells the read loop the next chunk starts with a header.
        ''' </summary>
        Public BytesRead As Integer = 0
        Public UseProtobuf As Boolean
        Public UseHybrid As Boolean
        Public ClientHandshake As Integer
        Public HandShake As Integer
        ''' <summary>
        ''' Starts True, so a connection counts as unauthenticated until a reply built from a
        ''' non-zero handshake clears it.
        ''' </summary>
        Public HandShakeIsZero As Boolean = True
        ''' <summary>
        ''' Once True, ProcessData answers every request with an empty payload.
        ''' </summary>
        Public Disable As Boolean = False
        Public HandShakeOffset As Short
        ''' <summary>
        ''' Not cleared by Reset, so it lasts for the connection's lifetime.
        ''' </summary>
        Public InvalidPacket As Boolean = False
        Public Buffer As Byte()
        ''' <summary>
        ''' A Double because plain framing sends the payload length as an 8-byte Double.
        ''' </summary>
        Public ContentLength As Double = 0
        Public ID As Integer = 0
        ' Bytes of the next request that came in the same read as the one before.
        Public Pending As Byte() = {}
        ' The requests of this connection are processed and answered in turn.
        Public Processing As Task = Task.CompletedTask

#Region "File Send"
        Private sendSize As Integer = 1024
        Private receiveSize As Integer = 1024
#End Region

#End Region
#Region "Transversal Authentication"
        Friend UseAB As Boolean = False

        Friend A As String
        Friend B As String

        Friend ExpectingAB As Boolean = False

        Friend ABSeed As String = ""
        Friend LastABListID As String = ""
        ''' <summary>
        ''' A new GUID string for each state object.
        ''' </summary>
        Friend InstanceID As String = Guid.NewGuid.ToString
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Sets both socket buffers to 1024 and sizes the first read buffer from the socket's
        ''' receive buffer size.
        ''' </summary>
        Public Sub New(c As TcpClient)
            Client = c
            c.ReceiveBufferSize = receiveSize
            c.SendBufferSize = sendSize
            Stream = Client.GetStream
            Buffer = New Byte(c.ReceiveBufferSize - 1) {}
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Prepares for the next request; framing mode, handshake fields, Disable and InvalidPacket
        ''' stay as they were.
        ''' </summary>
        Public Sub Reset()
            Data = New List(Of Byte)
            BytesRead = 0

            receiveSize = 1024
            Client.ReceiveBufferSize = receiveSize

            ResetBuffer()
        End Sub

        ''' <summary>
        ''' Called after each chunk is copied out, so the next read never lands in a buffer still
        ''' referenced elsewhere.
        ''' </summary>
        Friend Sub ResetBuffer()
            Buffer = New Byte(Client.ReceiveBufferSize - 1) {}
        End Sub

        ''' <summary>
        ''' The socket is touched only when the value changes; the stored size is updated either
        ''' way.
        ''' </summary>
        Public Property SendBufferSize As Integer
            Get
                Return sendSize
            End Get
            Set(value As Integer)

                If value <> sendSize Then
                    Client.SendBufferSize = value
                End If
                sendSize = value
            End Set
        End Property

        Public Property ReceiveBufferSize As Integer
            Get
                Return receiveSize
            End Get
            Set(value As Integer)

                If value <> receiveSize Then
                    Client.ReceiveBufferSize = value
                End If
                receiveSize = value

            End Set
        End Property

#End Region

    End Class
End Namespace
