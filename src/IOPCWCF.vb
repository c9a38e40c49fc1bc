''' <summary>
''' A connection to an engine, as ClassClientNetworkNode uses it: SecureOASProtobuf sends an
''' OASPacket and gives back the reply's payload; SecureOPCSystems sends a legacy object array
''' and gives back its reply.
''' </summary>
Public Interface IOPCWCF
    Property UseProtobuf As Boolean
    ReadOnly Property BaseInstanceID As String
    Function SecureOASProtobuf(Data As Byte(), UserName As String, EncryptedPassword As String, Compress As Boolean) As Byte()
    Function SecureOPCSystems(Data As Byte()) As Byte()
End Interface
