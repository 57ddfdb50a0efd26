Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Passwordstate

    ''' <summary>
    ''' Stored secrets are base64 of a 16-byte IV followed by the AES-256-CBC (PKCS7) ciphertext of
    ''' the UTF-8 text, under the 64-hex-digit key in the AESKey application setting.
    ''' </summary>
    Public Class Crypto

        Public Shared Function AES_Decrypt(ByVal EncryptedText As String) As String
            If EncryptedText = "" Then Return ""
            Dim data() As Byte = Convert.FromBase64String(EncryptedText)
            Dim hexKey As String = ConfigurationManager.AppSettings("AESKey")
            Dim key(hexKey.Length \ 2 - 1) As Byte
            For i = 0 To key.Length - 1
                key(i) = Convert.ToByte(hexKey.Substring(i * 2, 2), 16)
            Next
            Using aes As Aes = Aes.Create()
                aes.Key = key
                aes.IV = data.Take(16).ToArray()
                Using decryptor = aes.CreateDecryptor()
                    Dim plain() As Byte = decryptor.TransformFinalBlock(data, 16, data.Length - 16)
                    Return Encoding.UTF8.GetString(plain)
                End Using
            End Using
        End Function

    End Class

End Namespace
