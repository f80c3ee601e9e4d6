Imports System.Security.Cryptography

''' <summary>
''' Encrypts text with AES under a key derived from the given text, giving Base64.
''' </summary>
Public NotInheritable Class cls_helper

    Public Const encrypt_key As String = "Cytenor.Data"

    Public Shared Function Encrypt(ByVal text As String, ByVal key As String) As String
        Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create(), md5 As MD5 = MD5.Create()
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
            aes.IV = md5.ComputeHash(Encoding.UTF8.GetBytes(key))
            Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
            Using enc As ICryptoTransform = aes.CreateEncryptor()
                Return Convert.ToBase64String(enc.TransformFinalBlock(plain, 0, plain.Length))
            End Using
        End Using
    End Function

End Class
