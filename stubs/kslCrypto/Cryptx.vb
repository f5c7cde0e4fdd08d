Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Stand-in for the kslCrypto library, which is not in this repository. Encrypt turns one line
''' of text into one line of Base64: AES-256 (CBC) under a key derived from this library's pass
''' phrase, with a fresh IV written before the cipher text.
''' </summary>
Public Class Cryptx
    Private Const passPhrase As String = "kslCrypto.Cryptx"
    Private Shared ReadOnly salt() As Byte = Encoding.ASCII.GetBytes("DMCC-file")

    Public Function Encrypt(ByVal plainText As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = New Rfc2898DeriveBytes(passPhrase, salt, 1000).GetBytes(32)
            aes.GenerateIV()
            Using enc As ICryptoTransform = aes.CreateEncryptor()
                Dim data() As Byte = Encoding.UTF8.GetBytes(plainText)
                Dim cipher() As Byte = enc.TransformFinalBlock(data, 0, data.Length)
                Dim output(aes.IV.Length + cipher.Length - 1) As Byte
                aes.IV.CopyTo(output, 0)
                cipher.CopyTo(output, aes.IV.Length)
                Return Convert.ToBase64String(output)
            End Using
        End Using
    End Function
End Class
