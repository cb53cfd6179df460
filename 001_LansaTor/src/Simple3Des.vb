Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' TripleDES over a key and IV derived from the key text, so that what EncryptData writes as
''' base64 text DecryptData reads back.
''' </summary>
Class Simple3Des
    Private ReadOnly TripleDes As New TripleDESCryptoServiceProvider

    Public Sub New(ByVal key As String)
        ' KeySize is 192 bits by default, so the key is the first 192 \ 8 = 24 bytes of the
        ' 32-byte SHA-256 hash.
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        ' BlockSize is 64 bits, so the IV is the first 8 bytes of the same hash, and equal key
        ' text always yields the same key and IV.
        TripleDes.IV = TruncateHash(key, TripleDes.BlockSize \ 8)
    End Sub

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim hash As Byte() = SHA256.Create().ComputeHash(Encoding.Unicode.GetBytes(key))
        ' ReDim Preserve keeps only the first length bytes, so length must stay at or below 32.
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Public Function EncryptData(ByVal plaintext As String) As String
        Dim plaintextBytes As Byte() = Encoding.Unicode.GetBytes(plaintext)
        ' Plaintext is encoded as UTF-16, which DecryptData decodes with the same encoding.
        Return Convert.ToBase64String(TripleDes.CreateEncryptor().TransformFinalBlock(plaintextBytes, 0, plaintextBytes.Length))
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        ' Text that is not valid base64 makes FromBase64String throw.
        Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedtext)
        Return Encoding.Unicode.GetString(TripleDes.CreateDecryptor().TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length))
    End Function
End Class
