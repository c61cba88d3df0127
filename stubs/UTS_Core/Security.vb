' Stand-in for the maker's core library UTS_Core: AES-128 decryption of Base64 text.
Imports System.Security.Cryptography
Imports System.Text

Namespace Security
    Public Class Aes128
        ''' <summary>
        ''' ECB with PKCS7 padding; the key text's UTF-8 bytes, cut or padded with zeros to 16 bytes.
        ''' </summary>
        Public Shared Function DecryptStr(cipherText As String, key As String) As String
            Dim keyBytes(15) As Byte
            Dim keyText = Encoding.UTF8.GetBytes(key)
            Array.Copy(keyText, keyBytes, Math.Min(keyText.Length, keyBytes.Length))
            Dim cipherBytes = Convert.FromBase64String(cipherText.Trim())
            Using aes As Aes = Aes.Create()
                aes.Mode = CipherMode.ECB
                aes.Padding = PaddingMode.PKCS7
                aes.Key = keyBytes
                Using decryptor = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
                End Using
            End Using
        End Function
    End Class
End Namespace
