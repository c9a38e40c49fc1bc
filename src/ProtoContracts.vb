' The protobuf contracts of the ZENTATRA wire format (shared/protocol.md): the packet, the
' framing headers, and the requests and replies of the licence host's commands.

<ProtoContract>
Public Class OASPacket
    ''' <summary>
    ''' Carries one command: CommandNumber selects it and DataAsBytes holds that command's own
    ''' request contract, serialized separately first; the configure program sends an empty array
    ''' for a command that takes no request.
    ''' </summary>
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public CommandNumber As Integer
    <ProtoMember(3)> Public DataAsBytes As Byte()
End Class

''' <summary>
''' Header that protobuf framing writes ahead of the payload. Handshake is 0 on a connection's first
''' request, and afterwards it is the value worked out from the previous reply plus 2184. Length is
''' the payload's byte count.
''' </summary>
<ProtoContract>
Public Class Client_Send
    <ProtoMember(1)> Public ClientHandshake As Integer
    <ProtoMember(2)> Public Handshake As Integer
    <ProtoMember(3)> Public Length As Integer
End Class

''' <summary>
''' Reply header of protobuf framing; the client reads only Handshake, Offset and Length. The first
''' reply's Offset less 4811 becomes a fixed offset, and each reply's Handshake minus the client's
''' handshake plus that offset gives the next value. Example: client handshake 500 and first Offset
''' 4900 give offset 89; Handshake 1000 then gives 589, so the next request sends 2773.
''' </summary>
<ProtoContract>
Public Class Server_Send
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public FENREVELVersion As Short
    <ProtoMember(3)> Public Handshake As Integer
    <ProtoMember(4)> Public Offset As Short
    <ProtoMember(5)> Public Length As Integer
End Class

<ProtoContract>
Public Class Response_GetVersion_6
    <ProtoMember(1)> Public OASVersion As Integer
    <ProtoMember(2)> Public IsNetCore As Boolean
    <ProtoMember(3)> Public WinOS As Boolean
    <ProtoMember(4)> Public LinuxOS As Boolean
    <ProtoMember(5)> Public AssemblyVersion As String
    <ProtoMember(6)> Public ProductVersion As String
    <ProtoMember(7)> Public ProcessorType As String
End Class

<ProtoContract>
Public Class Version_Runtime_License
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public Runtime As Boolean
    <ProtoMember(3)> Public LicenseString As String
    <ProtoMember(4)> Public MtcExpirationString As String
    <ProtoMember(5)> Public NetCore As Boolean
    <ProtoMember(6)> Public WinOS As Boolean
    <ProtoMember(7)> Public LinuxOS As Boolean
    <ProtoMember(8)> Public AssemblyVersion As String
    <ProtoMember(9)> Public BaseDirectory As String
    <ProtoMember(10)> Public EnableActiveDirectory As Boolean
    <ProtoMember(11)> Public ActiveDirectoryEntry As String
    <ProtoMember(12)> Public ActiveDirectoryFilter As String
End Class

<ProtoContract>
Public Class Runtime_Stopped_License
    <ProtoMember(1)> Public Runtime As Boolean
    <ProtoMember(2)> Public Stopped As Boolean
    <ProtoMember(3)> Public LicenseString As String
End Class

''' <summary>
''' Request of command 65. PackedValueFromRequest holds a serialized Config_Sub_Values naming the
''' method. When the Config_Values_Result reply has Success set, its PackedValueFromResponse holds a
''' serialized OAS_Property array.
''' </summary>
<ProtoContract>
Public Class Config_Values
    <ProtoMember(1)> Public UserName As String
    <ProtoMember(2)> Public EncryptedPassword As String
    <ProtoMember(3)> Public ConfigType As String
    <ProtoMember(4)> Public PackedValueFromRequest As Byte()
    <ProtoMember(5)> Public ConvertPropertiesVersion As Integer
    <ProtoMember(6)> Public FromConfigApp As Boolean
End Class

<ProtoContract>
Public Class Config_Values_Result
    <ProtoMember(1)> Public Success As Boolean
    <ProtoMember(2)> Public ErrorString As String
    <ProtoMember(3)> Public PackedValueFromResponse As Byte()
End Class

<ProtoContract>
Public Class Config_Sub_Values
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public MethodName As String
    <ProtoMember(3)> Public PackedValueFromRequest As Byte()
End Class

<ProtoContract>
Public Class Config_Values_System_Errors
    <ProtoMember(1)> Public SystemType As String
    <ProtoMember(2)> Public Group As String
    <ProtoMember(3)> Public Category As String
End Class

''' <summary>
''' GetServiceStatusAndErrorStatus fills this when protobuf is asked for. If filling it throws, an
''' empty instance comes back, with every flag False and LicenseString Nothing, so a failure looks
''' like a stopped runtime.
''' </summary>
<ProtoContract>
Public Class Service_Status_And_Error_Status
    <ProtoMember(1)> Public Runtime As Boolean
    <ProtoMember(2)> Public LicenseString As String
    <ProtoMember(3)> Public SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoMember(4)> Public SystemErrorExists As Boolean
End Class

<ProtoContract>
Public Class Get_System_Errors
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public UserName As String
    <ProtoMember(3)> Public EncryptedPassword As String
    <ProtoMember(4)> Public SystemType As String
    <ProtoMember(5)> Public Group As String
    <ProtoMember(6)> Public Category As String
End Class

<ProtoContract>
Public Class System_Errors_Result
    <ProtoMember(1)> Public Success As Boolean
    <ProtoMember(2)> Public ErrorString As String
    <ProtoMember(3)> Public SystemErrors As System_Error_Data()
End Class

<ProtoContract>
Public Class System_Error_Data
    <ProtoMember(1)> Public IsError As Boolean
    <ProtoMember(2)> Public ErrorTime As DateTime
    <ProtoMember(3)> Public Message As String
End Class

''' <summary>
''' For command 312, the configure program sends three values: the Integer 2, a fixed marker string
''' and the key text.
''' </summary>
<ProtoContract>
Public Class Set_With_OAS_Values
    <ProtoMember(1)> Public UserName As String
    <ProtoMember(2)> Public EncryptedPassword As String
    <ProtoMember(3)> Public OASValues As OAS_Value()
End Class

<ProtoContract>
Public Class Maintenance_Update
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public UserName As String
    <ProtoMember(3)> Public EncryptedPassword As String
    <ProtoMember(4)> Public AuthCode As String
    <ProtoMember(5)> Public Month As String
    <ProtoMember(6)> Public Day As String
    <ProtoMember(7)> Public Year As String
End Class

<ProtoContract>
Public Class Ver_User_Pass
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public UserName As String
    <ProtoMember(3)> Public EncryptedPassword As String
End Class

<ProtoContract>
Public Class Get_Version_And_Client_Packet_Rate
    <ProtoMember(1)> Public Version As Integer
    <ProtoMember(2)> Public ClientIDGUID As String
End Class

<ProtoContract>
Public Class Response_GetVersionAndClientPacketRate
    <ProtoMember(1)> Public OASVersion As Integer
End Class

<ProtoContract>
Public Class OAS_Property
    <ProtoMember(1)> Public Name As String
    <ProtoMember(2)> Public Description As String
    <ProtoMember(3)> Public Help As String
    <ProtoMember(4)> Public PropertyType As String
    <ProtoMember(5)> Public OASValue As OAS_Value
    <ProtoMember(6)> Public InputType As Integer
    <ProtoMember(7)> Public Binding As String
    <ProtoMember(8)> Public Units As String
End Class

''' <summary>
''' One value of a property or of the licence array: Nothing, a Boolean, an Integer, a String or
''' a String(), given back by GetValue as the same value of the same type.
''' </summary>
<ProtoContract>
Public Class OAS_Value
    ''' <summary>
    ''' The members' order fixes the numbers written for ValueType, with Nothing as 0, so an unset
    ''' ValueType reads as Nothing. Reordering or inserting members changes what stored or sent
    ''' values decode to.
    ''' </summary>
    Private Enum eValueType
        [Nothing]
        [Boolean]
        [Integer]
        [String]
        StringArray
    End Enum

    ''' <summary>
    ''' Only the field that ValueType names holds the value; the others keep their defaults.
    ''' protobuf-net reads and writes these private fields through their ProtoMember attributes.
    ''' </summary>
    <ProtoMember(1)> Private ValueType As eValueType
    <ProtoMember(2)> Private BooleanValue As Boolean
    <ProtoMember(3)> Private IntegerValue As Integer
    <ProtoMember(4)> Private StringValue As String
    <ProtoMember(5)> Private StringArrayValue As String()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only these exact types are accepted, so a boxed Short, Long or Double throws even when its
    ''' number fits an Integer. For example, New OAS_Value(5L) throws, while New OAS_Value(5) stores
    ''' 5.
    ''' </summary>
    Public Sub New(Value As Object)
        If Value Is Nothing Then
            ValueType = eValueType.Nothing
        ElseIf TypeOf Value Is Boolean Then
            ValueType = eValueType.Boolean
            BooleanValue = CBool(Value)
        ElseIf TypeOf Value Is Integer Then
            ValueType = eValueType.Integer
            IntegerValue = CInt(Value)
        ElseIf TypeOf Value Is String Then
            ValueType = eValueType.String
            StringValue = CStr(Value)
        ElseIf TypeOf Value Is String() Then
            ValueType = eValueType.StringArray
            StringArrayValue = CType(Value, String())
        Else
            Throw New ArgumentException("An OAS_Value cannot carry a " & Value.GetType.Name & ".")
        End If
    End Sub

    ''' <summary>
    ''' A ValueType that matches no case falls through to Nothing.
    ''' </summary>
    Public Function GetValue() As Object
        Select Case ValueType
            Case eValueType.Boolean
                Return BooleanValue
            Case eValueType.Integer
                Return IntegerValue
            Case eValueType.String
                ' The constructor maps Nothing to the Nothing type, so StringValue or
                ' StringArrayValue can be Nothing here only after deserialization; the caller then
                ' gets an empty string or array instead.
                Return If(StringValue, "")
            Case eValueType.StringArray
                Return If(StringArrayValue, New String() {})
        End Select
        Return Nothing
    End Function
End Class
