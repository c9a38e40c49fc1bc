Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The transversal authentication that engines at version 311 and up expect around a
''' configuration packet (command 1382).
''' </summary>
Public Class ABFunctions
    ''' <summary>
    ''' The SHA-256 of A and B, as hex text.
    ''' </summary>
    Public Shared Function ComputeABAsString(A As String, B As String) As String
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(A & "|" & B)))
    End Function

    ''' <summary>
    ''' AB and InstanceID as length-prefixed UTF-8 strings (BinaryWriter), then the data's length
    ''' as Int32 and the data, so that a BinaryReader takes them apart in the same order.
    ''' </summary>
    Public Shared Function ConfigPack(AB As String, InstanceID As String, Data As Byte()) As Byte()
        Dim Packed As New MemoryStream
        Using Writer As New BinaryWriter(Packed)
            Writer.Write(AB)
            Writer.Write(InstanceID)
            Writer.Write(Data.Length)
            Writer.Write(Data)
        End Using
        Return Packed.ToArray
    End Function
End Class
