Imports System.Linq
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Public NotInheritable Class PasswordHash

    Private TripleDes As TripleDESCryptoServiceProvider

    Public Shared Sub EncodeConfig(str As String)

        My.Computer.FileSystem.WriteAllText(System.AppDomain.CurrentDomain.BaseDirectory & "\license.ini", New PasswordHash("ProfanityDelay").EncryptData(str), False)

    End Sub
    Public Shared Function Encode(str As String) As String
        Return New PasswordHash("ProfanityDelay").EncryptData(str)
    End Function
    Public Shared Function DecodeConfig() As String
        Try
            Return New PasswordHash("ProfanityDelay").DecryptData(My.Computer.FileSystem.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory & "\license.ini"))
        Catch ex As CryptographicException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function Decode(str As String) As String
        Try
            Return New PasswordHash("ProfanityDelay").DecryptData(str)
        Catch ex As CryptographicException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function GetConfig() As String
        Try
            Return New PasswordHash("ProfanityDelay").DecryptData(My.Computer.FileSystem.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory & "\license.ini"))
        Catch ex As CryptographicException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub New(key As String)

        'Initialize the crypto provider.
        TripleDes = New TripleDESCryptoServiceProvider()

        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)

    End Sub

    Public Function EncryptData(plaintext As String) As String

        'Convert the plaintext string to a byte array. 
        Dim plaintextbytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)

        'Create the stream.
        Dim ms As New System.IO.MemoryStream()
        'Create the encoder to write to the stream.
        Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        'Use the crypto stream to write the byte array to the stream.
        encStream.Write(plaintextbytes, 0, plaintextbytes.Length)
        encStream.FlushFinalBlock()

        'Convert the encrypted stream to a printable string. 
        Return Convert.ToBase64String(ms.ToArray)

    End Function

    Public Function DecryptData(encryptedtext As String) As String

        'Convert the encrypted text string to a byte array. 
        Dim encryptedbytes() As Byte = Convert.FromBase64String(encryptedtext)

        'Create the stream. 
        Dim ms As New System.IO.MemoryStream()
        'Create the decoder to write to the stream. 
        Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        'Use the crypto stream to write the byte array to the stream.
        decStream.Write(encryptedbytes, 0, encryptedbytes.Length)
        decStream.FlushFinalBlock()

        'Convert the plaintext stream to a string. 
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)

    End Function

    Private Function TruncateHash(key As String, length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider()

        'Hash the key.  
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        'Truncate or pad the hash.  
        ReDim Preserve hash(length - 1)
        Return hash

    End Function

End Class
