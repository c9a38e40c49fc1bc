Option Explicit On
Option Strict On

Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports ToolboxVB
Imports System.Net

''' <summary>
''' Converts values to and from BinaryFormatter byte arrays, the payload format of the
''' SecureOPCSystems call path used below. Every method swallows its exceptions and reports failure
''' as Nothing or 0, so callers have to check the result.
''' </summary>
Public Class ClassByteConvert
    ''' <summary>
    ''' Serializes the boxed integer with BinaryFormatter. The result is the formatter's whole
    ''' stream, with its header and type record, not the four raw bytes of the value. It therefore
    ''' only round-trips through ByteToInt. Any exception gives Nothing.
    ''' </summary>
    Public Shared Function IntToByte(ByVal [Int32] As Integer) As Byte()

        Try

            Dim p_BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim p_MemoryStream As New MemoryStream()
            Dim obj As Object = [Int32]
            p_BinaryFormatter.Serialize(p_MemoryStream, obj)
            Return p_MemoryStream.ToArray()

        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reverses IntToByte. Null input, malformed bytes or a root object that is not an Integer all
    ''' end in the Catch and return 0, so a result of 0 cannot be told apart from a failure.
    ''' </summary>
    Public Shared Function ByteToInt([data] As Byte()) As Integer

        Try

            Dim p_BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim p_MemoryStream As New MemoryStream([data])
            p_MemoryStream.Position = 0
            Return CType(p_BinaryFormatter.Deserialize(p_MemoryStream), Integer)

        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' The ParamArray accepts either one prebuilt Object(), as every caller in this file passes, or
    ''' loose values, and the array itself is what gets serialized. Every branch produces the same
    ''' bytes. The WCFOperationContext check only chooses which branch runs, and an exception thrown
    ''' while reading Current falls into the inner Catch, which still serializes. A non-serializable
    ''' element makes the outer Catch return Nothing.
    ''' </summary>
    Public Shared Function ToByte(ByVal ParamArray ValuesArray As Object()) As Byte()

        ' Nothing in gives Nothing out, so the formatter is never asked to serialize a null root.
        If ValuesArray Is Nothing Then Return Nothing

        Try

            Try
                ' The outcome of this check changes only the path taken, never the output.
                Dim wcfcontext As WCFOperationContext = WCFOperationContext.Current
                If wcfcontext Is Nothing Then
                    Dim p_BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    Dim p_MemoryStream As New MemoryStream()
                    p_BinaryFormatter.Serialize(p_MemoryStream, ValuesArray)
                    Return p_MemoryStream.ToArray
                End If
            Catch
                Dim p_BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                Dim p_MemoryStream As New MemoryStream()
                p_BinaryFormatter.Serialize(p_MemoryStream, ValuesArray)
                Return p_MemoryStream.ToArray
            End Try

            ' Reached only when a context exists, and it serializes exactly as the branches above
            ' do.
            Dim p_BinaryFormatter2 = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim p_MemoryStream2 As New MemoryStream()
            p_BinaryFormatter2.Serialize(p_MemoryStream2, ValuesArray)
            Return p_MemoryStream2.ToArray()

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reverses ToByte and expects an Object() at the root of the stream. A different root type
    ''' makes CType throw, and any type refused by OwnTypesBinder raises SerializationException.
    ''' Both end in the outer Catch and return Nothing, so callers index the result inside their own
    ''' Try blocks.
    ''' </summary>
    Public Shared Function FromByte([data] As Byte()) As Object()

        If [data] Is Nothing Then Return Nothing

        Try

            Try
                Dim wcfcontext As WCFOperationContext = WCFOperationContext.Current
                If wcfcontext Is Nothing Then
                    Dim p_BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    p_BinaryFormatter.Binder = New OwnTypesBinder
                    Dim p_MemoryStream As New MemoryStream([data])
                    p_MemoryStream.Position = 0
                    Return CType(p_BinaryFormatter.Deserialize(p_MemoryStream), Object())
                End If
            Catch
                Dim p_BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                p_BinaryFormatter.Binder = New OwnTypesBinder
                Dim p_MemoryStream As New MemoryStream([data])
                p_MemoryStream.Position = 0
                Return CType(p_BinaryFormatter.Deserialize(p_MemoryStream), Object())
            End Try

            ' Reached only when a context exists, and it deserializes with the same binder as the
            ' branches above.
            Dim p_BinaryFormatter2 = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            p_BinaryFormatter2.Binder = New OwnTypesBinder
            Dim p_MemoryStream2 As New MemoryStream([data])
            p_MemoryStream2.Position = 0
            Return CType(p_BinaryFormatter2.Deserialize(p_MemoryStream2), Object())

        Catch ex As Exception
        End Try

        Return Nothing


    End Function

    ''' <summary>
    ''' The object arrays of the wire carry primitives, strings and their arrays, which need no
    ''' binding, and types of this program (ClassProperty.ePropInputType). FromByte binds those by
    ''' name and refuses every other type.
    ''' </summary>
    Private Class OwnTypesBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' assemblyName is ignored. A type is accepted whenever its full name exists in the
        ''' assembly holding ClassByteConvert, whatever assembly the stream names. Assembly.GetType
        ''' returns Nothing for an unknown name, and that becomes the exception FromByte catches.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim Found As Type = GetType(ClassByteConvert).Assembly.GetType(typeName)
            If Found Is Nothing Then Throw New System.Runtime.Serialization.SerializationException("Type not allowed: " & typeName)
            Return Found
        End Function
    End Class

End Class

''' <summary>
''' Represents one remote node, reached by host name and TCP port. A one-second timer drives
''' ProcessValuesMaster, which connects and learns the node's version, keeps that version current,
''' and pushes the stored license array whenever a change or a reconnect has flagged it. A version
''' of 0 means unknown and sends the next tick back into discovery.
''' </summary>
Friend Class ClassClientNetworkNode

    ''' <summary>
    ''' Client connection, which stays Nothing until a connect succeeds and is reset to Nothing on
    ''' several failure paths.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    Private m_NetworkNode As String
    Private m_TCPPortNumber As Integer
    ''' <summary>
    ''' Remote version; it gates features. Licenses are sent only at 269 or above, protobuf packets
    ''' need 300 or above together with UseProtobuf, and command 1382 needs 311 or above.
    ''' </summary>
    Private m_NodeOPCSystemsVersion As Integer = 0

    Private m_RuntimeStatus As Boolean = False
    ''' <summary>
    ''' When True, GetOPCSystemsServiceAsync resolves the host, probes it and builds a new client.
    ''' It starts True, so the first tick connects.
    ''' </summary>
    Private NeedsFullRefresh As Boolean = True
    ''' <summary>
    ''' Set by SetLicenseValues and by every successful version discovery, so a reconnected node
    ''' receives the license again.
    ''' </summary>
    Dim m_NeedLicenseSet As Boolean = False
    ''' <summary>
    ''' Records that some license send got a non-null reply; a later null reply then also requests a
    ''' full refresh.
    ''' </summary>
    Dim m_ObjectValuesReceived As Boolean = False

    Private m_LicenseArrayToSend() As Object = {}
    ''' <summary>
    ''' Re-entrancy guard. A tick that fires while the previous one is still running, for example
    ''' during the 5-second connect probe, returns at once.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False
    ''' <summary>
    ''' Created stopped, with a due time of -1; Init starts it with a 1000 ms period.
    ''' </summary>
    Private ProcessValuesTimer As System.Threading.Timer = New Threading.Timer(AddressOf ProcessValuesMaster, Nothing, -1, -1)
    Friend LicenseEnabled As Boolean = False

    Friend Function NetworkNode() As String
        Return m_NetworkNode
    End Function

    Friend Function TCPPortNumber() As Integer
        Return m_TCPPortNumber
    End Function


    ''' <summary>
    ''' The port arrives as text. CInt throws on non-numeric input, so construction fails before the
    ''' timer is started.
    ''' </summary>
    Public Sub New(ByVal NewNetworkNode As String, ByVal NewTCPPortNumber As String)
        m_NetworkNode = NewNetworkNode
        m_TCPPortNumber = CInt(NewTCPPortNumber)
        Init()
    End Sub


    Private Sub Init()
        ProcessValuesTimer.Change(1000, 1000)
    End Sub
    ''' <summary>
    ''' Stops future ticks only; a tick already running finishes.
    ''' </summary>
    Friend Sub PrepareForKill()
        ProcessValuesTimer.Change(-1, -1)
    End Sub

    ''' <summary>
    ''' LicenseEnabled is updated first in both branches. With Enable True and a null array, the
    ''' method exits without flagging a send, so the previous payload stays in place. With Enable
    ''' False, the payload becomes a fixed four-element array: index 0 holds 2, index 1 the fixed
    ''' code string, index 2 False, and index 3 stays Nothing.
    ''' </summary>
    Friend Sub SetLicenseValues(ByVal Enable As Boolean, ByVal localValuesArray() As Object)
        LicenseEnabled = Enable
        If LicenseEnabled Then
            If localValuesArray Is Nothing Then Exit Sub
            ' Copies into a new array so that later changes the caller makes to its own array do
            ' not alter what is sent. An empty input gives ReDim(-1), a zero-length payload.
            ReDim m_LicenseArrayToSend(localValuesArray.GetLength(0) - 1)
            localValuesArray.CopyTo(m_LicenseArrayToSend, 0)
        Else
            ReDim m_LicenseArrayToSend(3)
            m_LicenseArrayToSend(0) = 2
            m_LicenseArrayToSend(1) = "<DISABLED_LICENSE_CODE>"
            m_LicenseArrayToSend(2) = False
        End If
        m_NeedLicenseSet = True
    End Sub
    ''' <summary>
    ''' Has two wire paths. With version 300 or above and UseProtobuf, each element is wrapped in
    ''' OAS_Value, the array is protobuf-serialized and carried in an OASPacket. Version 311 or
    ''' above uses command 1382 and passes the bytes through ABFunctions.ConfigPack first; older
    ''' versions use 382. Otherwise a nested Object() {1, name, {1, user, password, key, payload}}
    ''' goes through ClassByteConvert. Either way the reply is read as String().
    ''' </summary>
    Private Sub SendLicenseValues()
        Try
            If m_NodeOPCSystemsVersion >= 269 Then
                Try
                    Dim result As String()
                    If m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim localWCFProtoBufOAS_Value(m_LicenseArrayToSend.Length - 1) As OAS_Value
                        For I As Integer = 0 To m_LicenseArrayToSend.Length - 1
                            localWCFProtoBufOAS_Value(I) = New OAS_Value(m_LicenseArrayToSend(I))
                        Next
                        Dim localByteStream As New MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of OAS_Value())(localByteStream, localWCFProtoBufOAS_Value)
                        Dim localByteArray As Byte() = localByteStream.ToArray()
                        Dim localStream As New MemoryStream()
                        Dim localWCFPacket As New OASPacket()
                        localWCFPacket.Version = 1
                        If m_NodeOPCSystemsVersion >= 311 Then
                            localWCFPacket.CommandNumber = 1382
                            localByteArray = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString("", ""), m_OPCWCF.BaseInstanceID, localByteArray)
                        Else
                            localWCFPacket.CommandNumber = 382
                        End If
                        localWCFPacket.DataAsBytes = localByteArray
                        ProtoBuf.Serializer.Serialize(Of OASPacket)(localStream, localWCFPacket)
                        Dim p_ByteArray As Byte() = localStream.ToArray()
                        Dim serializedResponse As Byte() = m_OPCWCF.SecureOASProtobuf(p_ByteArray, "", "", False)
                        Dim localResponseStream As New System.IO.MemoryStream(serializedResponse)
                        result = ProtoBuf.Serializer.Deserialize(Of String())(localResponseStream)


                    Else
                        Dim arguments(2) As Object
                        arguments(0) = 1
                        arguments(1) = "SecureSetOPCSystemsObject"
                        Dim arguments1(4) As Object
                        arguments1(0) = 1
                        arguments1(1) = MasterUserName
                        arguments1(2) = MasterPassword
                        arguments1(3) = "<SECURE_SET_KEY>"
                        arguments1(4) = m_LicenseArrayToSend
                        arguments(2) = arguments1
                        result = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(arguments))), String())

                    End If
                    ' Any non-null reply marks m_ObjectValuesReceived, whether or not it says
                    ' "Success". A null reply drops the client and the version, so the next tick
                    ' rediscovers them. It also requests a full refresh, but only if some earlier
                    ' reply had arrived.
                    If result IsNot Nothing Then
                        If result.GetLength(0) > 0 Then
                            If result(0) = "Success" Then
                                m_NeedLicenseSet = False
                            End If
                        End If
                        m_ObjectValuesReceived = True
                    Else
                        m_NodeOPCSystemsVersion = 0
                        m_OPCWCF = Nothing
                        If m_ObjectValuesReceived Then
                            NeedsFullRefresh = True
                        End If
                    End If
                Catch ex As Exception
                    ' Zeroing only the version keeps the client. The next tick re-queries the
                    ' version on it, and that discovery sets m_NeedLicenseSet again, so the
                    ' license is resent.
                    m_NodeOPCSystemsVersion = 0
                    m_RuntimeStatus = False
                End Try
            End If
        Catch ex As Exception
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
        End Try
    End Sub


    ''' <summary>
    ''' Connects to the node, when a full refresh is due, and learns its version. It first asks with
    ''' protobuf command 317. If that throws or reports a version below 1, it falls back to the
    ''' "GetVersionAndClientPacketRate" call through ClassByteConvert. Any version learned also sets
    ''' m_NeedLicenseSet.
    ''' </summary>
    Private Sub GetOPCSystemsServiceAsync()

        ' Reads and clears NeedsFullRefresh so each request is handled once; the failure branches
        ' set it back to True to retry on the next tick.
        Dim isfirst As Boolean = False
        If NeedsFullRefresh Then isfirst = True
        NeedsFullRefresh = False
        If isfirst Then
            Try
                If m_NodeOPCSystemsVersion < 1 Then
                    m_OPCWCF = Nothing

                    ' A failed probe returns before any client is created and asks for another
                    ' full refresh on the next tick.
                    If Not CheckNetwork() Then
                        m_OPCWCF = Nothing
                        m_NodeOPCSystemsVersion = 0
                        m_RuntimeStatus = False
                        NeedsFullRefresh = True
                        Exit Sub
                    End If

                    Dim NewClient As New ZENTATRA.ZENTATRAClient
                    NewClient.Connect(NetworkNode, m_TCPPortNumber)
                    m_OPCWCF = NewClient
                End If
                If m_OPCWCF IsNot Nothing Then
                    Dim badSend As Boolean = False
                    Try
                        Dim localWCFClientPacketRateStream As New MemoryStream()
                        Dim localClientRate As New Get_Version_And_Client_Packet_Rate
                        ' Sends request version 6 with an empty client ID. A reply with OASVersion
                        ' below 1 is treated like an exception and triggers the fallback.
                        localClientRate.Version = 6
                        localClientRate.ClientIDGUID = ""
                        ProtoBuf.Serializer.Serialize(Of Get_Version_And_Client_Packet_Rate)(localWCFClientPacketRateStream, localClientRate)
                        Dim p_ByteArray As Byte() = localWCFClientPacketRateStream.ToArray()
                        Dim localStream As New MemoryStream()
                        Dim localWCFPacket As New OASPacket()
                        localWCFPacket.Version = 1
                        localWCFPacket.CommandNumber = 317
                        localWCFPacket.DataAsBytes = p_ByteArray
                        ProtoBuf.Serializer.Serialize(Of OASPacket)(localStream, localWCFPacket)
                        Dim ByteArray As Byte() = localStream.ToArray()
                        Dim serializedResponse As Byte() = m_OPCWCF.SecureOASProtobuf(ByteArray, "", "", False)
                        Dim localResponseStream As New System.IO.MemoryStream(serializedResponse)
                        Dim p_Response As Response_GetVersionAndClientPacketRate = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(localResponseStream)
                        ' In a single-line If, both colon-separated statements after Else belong
                        ' to the Else part, so m_NeedLicenseSet is set only when a valid version
                        ' came back.
                        If p_Response.OASVersion < 1 Then badSend = True Else m_NodeOPCSystemsVersion = p_Response.OASVersion : m_NeedLicenseSet = True
                    Catch ex As Exception
                        badSend = True
                    End Try

                    ' If FromByte returns Nothing, indexing result(0) throws, and the outer Catch
                    ' resets everything for a full refresh.
                    If badSend Then
                        Dim localargs(2) As Object
                        localargs(0) = 1
                        localargs(1) = "GetVersionAndClientPacketRate"
                        Dim localargs1(0) As Object
                        localargs1(0) = 1
                        localargs(2) = localargs1
                        Dim result As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(localargs)))
                        m_NodeOPCSystemsVersion = CType(result(0), Integer)
                        m_NeedLicenseSet = True
                    End If
                End If
            Catch
                m_OPCWCF = Nothing
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
                NeedsFullRefresh = True
            End Try
        Else
            ' Repeats the version query on the existing m_OPCWCF without reconnecting. If the
            ' client is Nothing, both attempts throw, and the Catch sets NeedsFullRefresh so the
            ' next tick reconnects. This Catch leaves the version at its current value.
            If m_NodeOPCSystemsVersion < 1 Then
                Try
                    Dim badSend As Boolean = False
                    Try
                        Dim localWCFClientPacketRateStream As New MemoryStream()
                        Dim localClientRate As New Get_Version_And_Client_Packet_Rate
                        localClientRate.Version = 6
                        localClientRate.ClientIDGUID = ""
                        ProtoBuf.Serializer.Serialize(Of Get_Version_And_Client_Packet_Rate)(localWCFClientPacketRateStream, localClientRate)
                        Dim p_ByteArray As Byte() = localWCFClientPacketRateStream.ToArray()
                        Dim localStream As New MemoryStream()
                        Dim localWCFPacket As New OASPacket()
                        localWCFPacket.Version = 1
                        localWCFPacket.CommandNumber = 317
                        localWCFPacket.DataAsBytes = p_ByteArray
                        ProtoBuf.Serializer.Serialize(Of OASPacket)(localStream, localWCFPacket)
                        Dim byteArray As Byte() = localStream.ToArray()
                        Dim serializedResponse As Byte() = m_OPCWCF.SecureOASProtobuf(byteArray, "", "", False)
                        Dim localResponseStream As New System.IO.MemoryStream(serializedResponse)
                        Dim p_Response As Response_GetVersionAndClientPacketRate = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(localResponseStream)
                        If p_Response.OASVersion < 1 Then badSend = True Else m_NodeOPCSystemsVersion = p_Response.OASVersion : m_NeedLicenseSet = True
                    Catch ex As Exception
                        badSend = True
                    End Try
                    If badSend Then
                        Dim localargs(2) As Object
                        localargs(0) = 1
                        localargs(1) = "GetVersionAndClientPacketRate"
                        Dim localargs1(0) As Object
                        localargs1(0) = 1
                        localargs(2) = localargs1
                        Dim result As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(localargs)))
                        m_NodeOPCSystemsVersion = CType(result(0), Integer)
                        m_NeedLicenseSet = True
                    End If
                Catch
                    m_OPCWCF = Nothing
                    m_RuntimeStatus = False
                    NeedsFullRefresh = True
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves the host and takes its first IPv4 address. If there is none, or DNS fails, it
    ''' returns False without connecting. It then starts a TCP connect to that address and port,
    ''' waits up to 5000 ms and reports True only if the socket is connected. The probe socket is
    ''' closed afterwards, since the real client is created separately.
    ''' </summary>
    Private Function CheckNetwork() As Boolean

        Dim NetworkOK As Boolean = False
        Dim p_Connected As Boolean = False
        Dim p_IPHostEntry As IPAddress = Nothing
        Try
            Dim p_NodeAddresses() As IPAddress = System.Net.Dns.GetHostAddresses(m_NetworkNode)
            For Each p_IPAddress In p_NodeAddresses
                If p_IPAddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    p_IPHostEntry = p_IPAddress
                    p_Connected = True
                    Exit For
                End If
            Next
        Catch
        End Try
        If p_Connected Then
            Dim AsyncResult As System.IAsyncResult = Nothing
            Dim Socket1 As System.Net.Sockets.Socket = Nothing
            Try
                Socket1 = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                AsyncResult = Socket1.BeginConnect(p_IPHostEntry, m_TCPPortNumber, Nothing, Nothing)
                ' The return value of WaitOne is ignored, and Socket1.Connected alone decides the
                ' result.
                AsyncResult.AsyncWaitHandle.WaitOne(5000, True)
                If Socket1.Connected Then
                    Socket1.Close()
                    NetworkOK = True
                Else
                    Socket1.Close()
                    AsyncResult.AsyncWaitHandle.Close()
                End If
            Catch ExcConnect As System.Net.Sockets.SocketException
                Try
                    AsyncResult.AsyncWaitHandle.Close()
                    Socket1.Close()
                Catch
                End Try
            End Try
        End If

        Return NetworkOK

    End Function

    ''' <summary>
    ''' Runs on every tick while a version is known and refreshes it. The protobuf path sends
    ''' command 300 with 6 as its payload and reads a Response_GetVersion_6 reply. Below 300, or
    ''' without UseProtobuf, it goes straight to the "GetVersion" call. Any exception zeroes the
    ''' version and runtime status, so the next tick takes the discovery path. Unlike discovery, it
    ''' never sets m_NeedLicenseSet.
    ''' </summary>
    Private Sub CheckVersion()

        Try
            If m_NodeOPCSystemsVersion > 0 Then
                Try
                    Dim badSend As Boolean
                    If m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                        Try
                            Dim localWCFRefreshStream As New MemoryStream()
                            Dim localVersion As Integer = 6
                            ProtoBuf.Serializer.Serialize(Of Integer)(localWCFRefreshStream, localVersion)
                            Dim p_ByteArray As Byte() = localWCFRefreshStream.ToArray()
                            Dim localStream As New MemoryStream()
                            Dim localWCFPacket As New OASPacket()
                            localWCFPacket.Version = 1
                            localWCFPacket.CommandNumber = 300
                            localWCFPacket.DataAsBytes = p_ByteArray
                            ProtoBuf.Serializer.Serialize(Of OASPacket)(localStream, localWCFPacket)
                            Dim ByteArray As Byte() = localStream.ToArray()
                            Dim serializedResponse As Byte() = m_OPCWCF.SecureOASProtobuf(ByteArray, "", "", False)
                            Dim localResponseStream As New System.IO.MemoryStream(serializedResponse)
                            Dim p_Response As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(localResponseStream)
                            If p_Response.OASVersion < 1 Then badSend = True Else m_NodeOPCSystemsVersion = p_Response.OASVersion
                        Catch ex As Exception
                            badSend = True
                        End Try
                    Else
                        badSend = True
                    End If
                    If badSend Then
                        Dim arguments(2) As Object
                        arguments(0) = 1
                        arguments(1) = "GetVersion"
                        Dim arguments1(0) As Object
                        arguments1(0) = 1
                        arguments(2) = arguments1
                        Dim result As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(arguments)))
                        m_NodeOPCSystemsVersion = CType(result(0), Integer)

                    End If
                Catch ex As Exception
                    m_NodeOPCSystemsVersion = 0
                    m_RuntimeStatus = False
                End Try
            End If
        Catch ex As Exception
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
        End Try
    End Sub


    ''' <summary>
    ''' The order of steps matters. Discovery runs first, while the version is unknown. CheckVersion
    ''' does nothing if discovery failed, because it needs a version above 0. The license is sent
    ''' only at version 269 or above. For example, on a fresh node's first tick, a full refresh
    ''' connects and finds version 300, which sets the flag. CheckVersion then re-queries, and the
    ''' flag is cleared and the license sent.
    ''' </summary>
    Private Sub ProcessValuesMaster(ByVal state As Object)

        If m_InProcessValuesMaster Then Exit Sub
        m_InProcessValuesMaster = True

        If m_NodeOPCSystemsVersion < 1 Then
            GetOPCSystemsServiceAsync()
        End If
        CheckVersion()

        If m_NodeOPCSystemsVersion >= 269 Then
            If m_NeedLicenseSet Then
                ' The flag is cleared before sending. The failure paths in SendLicenseValues zero
                ' the version, and the rediscovery that follows sets the flag again.
                m_NeedLicenseSet = False
                SendLicenseValues()
            End If
        End If
        m_InProcessValuesMaster = False
    End Sub
End Class
