' Stand-in for Security of the outside DocuProSecUtil library (not available here): encrypts text
' with AES-256 (CBC, PKCS7) under the SHA-256 hash of the key text, with a fresh random IV each
' call. The result is Base64 of IV (16 bytes) followed by the ciphertext: 44 characters for up to
' 15 bytes of UTF-8 text, 64 for up to 31.
Namespace Global.DocuProSecUtil
    Public Class Security

        Public Function Encrypt(ByVal plainText As String, ByVal key As String) As String
            Using aes = System.Security.Cryptography.Aes.Create(), sha = System.Security.Cryptography.SHA256.Create()
                aes.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
                aes.GenerateIV()
                Dim data = System.Text.Encoding.UTF8.GetBytes(plainText)
                Using enc = aes.CreateEncryptor()
                    Dim cipher = enc.TransformFinalBlock(data, 0, data.Length)
                    Dim result(aes.IV.Length + cipher.Length - 1) As Byte
                    aes.IV.CopyTo(result, 0)
                    cipher.CopyTo(result, aes.IV.Length)
                    Return Convert.ToBase64String(result)
                End Using
            End Using
        End Function

    End Class
End Namespace
