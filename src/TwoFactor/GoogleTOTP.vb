Imports System.Security.Cryptography

Namespace TwoFactor

    ''' <summary>Google Authenticator codes: RFC 6238 TOTP, HMAC-SHA1, 30-second steps, 6 digits.</summary>
    Public Class GoogleTOTP

        ''' <summary>True when code is the code of the current 30-second step, or of the step just before or after.</summary>
        Public Function IsValid(ByVal code As String, ByVal secretKey As Byte()) As Boolean
            Dim now As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds() \ 30
            Using hmac As New HMACSHA1(secretKey)
                For counter As Long = now - 1 To now + 1
                    Dim message = BitConverter.GetBytes(counter)
                    Array.Reverse(message) ' big-endian
                    Dim h = hmac.ComputeHash(message)
                    Dim o = h(19) And 15
                    Dim value = (CInt(h(o) And &H7F) << 24 Or CInt(h(o + 1)) << 16 Or CInt(h(o + 2)) << 8 Or CInt(h(o + 3))) Mod 1000000
                    If value.ToString("000000") = code Then Return True
                Next
            End Using
            Return False
        End Function

    End Class

End Namespace
