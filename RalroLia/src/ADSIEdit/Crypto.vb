Imports System.Security.Cryptography
Imports System.Text

Namespace ADSIEdit
''' <summary>
''' Hashing and reversible encryption of the stored credentials: AES with a key derived from the
''' given key text, the random IV in front of the Base64 result.
''' </summary>
Public Class Crypto

    Public Shared Function GenerateMD5Hash(ByVal Text As String, Optional ByVal UpperCase As Boolean = False) As String
        Using md5 As MD5 = MD5.Create()
            Dim hash As String = String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(Text)).Select(Function(b) b.ToString("x2")))
            Return If(UpperCase, hash.ToUpperInvariant(), hash)
        End Using
    End Function

    Private Shared Function NewAes(ByVal Key As String) As Aes
        Dim aes As Aes = Aes.Create()
        Using sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(Key))
        End Using
        Return aes
    End Function

    Public Shared Function Encrypt(ByVal Text As String, ByVal Key As String) As String
        Using aes As Aes = NewAes(Key)
            aes.GenerateIV()
            Dim plain As Byte() = Encoding.UTF8.GetBytes(Text)
            Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
        End Using
    End Function

    ''' <summary>The text again; "" where the key doesn't fit.</summary>
    Public Shared Function Decrypt(ByVal Text As String, ByVal Key As String) As String
        Try
            Dim data As Byte() = Convert.FromBase64String(Text)
            Using aes As Aes = NewAes(Key)
                aes.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        Catch
            Return ""
        End Try
    End Function

End Class
End Namespace
