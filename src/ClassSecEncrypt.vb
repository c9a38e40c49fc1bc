Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Friend NotInheritable Class ClassSecEncrypt
    ''' <summary>
    ''' Holds the one provider whose key and IV are set once in the constructor and reused by every
    ''' encryptor and decryptor this instance creates, so text decrypts only with an instance built
    ''' from the same key string.
    ''' </summary>
    Private TripleDes As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()

    '------------------------------------------------------------------
    ' Constructor - Create a new instance using the key as the encryption/decryption key
    '------------------------------------------------------------------
    Public Sub New(key As String)
        Try
            ' KeySize is in bits, so the provider's 192-bit key asks for 24 bytes; any failure
            ' here is swallowed and the provider keeps its existing key.
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
            ' The IV comes from the same hashing routine, sized to the 64-bit block, so it is 8
            ' bytes.
            TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
        Catch ex As Exception
        End Try
    End Sub

    '------------------------------------------------------------------
    ' Function - Truncate a hash value to a specified length
    '------------------------------------------------------------------
    Private Function TruncateHash(key As String, length As Integer) As Byte()
        Dim RetVal As Byte()

        Try
            'Initialize the crypto provider.
            Dim sha1 As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            ' Strings are hashed as UTF-16 bytes, the same encoding used for the data itself.
            Dim keyBytes As Byte() = Encoding.Unicode.GetBytes(key)
            Dim hash As Byte() = sha1.ComputeHash(keyBytes)
            'Truncate the hash.
            ReDim Preserve hash(length - 1)
            RetVal = hash
        Catch ex As Exception
            ' Returning Nothing makes the constructor's Key or IV assignment fail, and the
            ' constructor then ignores that failure.
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    '------------------------------------------------------------------
    ' Function - Encrypt Data
    '------------------------------------------------------------------
    Friend Function EncryptData(plaintext As String) As String
        Dim RetVal As String

        Try
            ' Nothing is treated as empty text, which still encrypts to one full padded block.
            If plaintext Is Nothing Then plaintext = ""

            Dim plainbytes As Byte() = Encoding.Unicode.GetBytes(plaintext)
            Dim ms As MemoryStream = New MemoryStream()
            Dim encStream As CryptoStream = New CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write)
            encStream.Write(plainbytes, 0, plainbytes.Length)
            ' FlushFinalBlock pads the last block, so "ab" (4 UTF-16 bytes) becomes one 8-byte
            ' block and then 12 Base64 characters.
            encStream.FlushFinalBlock()
            RetVal = Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            ' Any failure yields an empty string, which callers cannot tell apart from other empty
            ' results.
            RetVal = ""
        End Try

        Return RetVal
    End Function

    '------------------------------------------------------------------
    ' Function - Decrypt Data
    '------------------------------------------------------------------
    Friend Function DecryptData(encryptedtext As String) As String
        Dim RetVal As String

        Try
            If encryptedtext Is Nothing Then encryptedtext = ""

            ' Input must be the Base64 that EncryptData produces; malformed Base64 or ciphertext
            ' ends in the catch.
            Dim encryptedbytes As Byte() = Convert.FromBase64String(encryptedtext)

            Dim ms As MemoryStream = New MemoryStream

            Dim encStream As CryptoStream = New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
            encStream.Write(encryptedbytes, 0, encryptedbytes.Length)
            encStream.FlushFinalBlock()

            ' Decoding as UTF-16 reverses the encoding step in EncryptData.
            RetVal = Encoding.Unicode.GetString(ms.ToArray)
        Catch ex As Exception
            RetVal = ""
        End Try

        Return RetVal
    End Function
End Class
