' Stands in for the OATH.Net library: HMAC-SHA1 one-time passwords, counter based (HOTP, RFC 4226)
' and time based (TOTP, RFC 6238), from a key given as the base32 text an authenticator app is given.
Imports System.Security.Cryptography

Namespace Global.OATH.Net

    Public Class Key
        Friend ReadOnly Bytes As Byte()

        Public Sub New(base32 As String)
            Dim bits = 0, buffer = 0, result As New List(Of Byte)
            For Each c In base32.ToUpperInvariant().Replace(" ", "").TrimEnd("="c)
                buffer = ((buffer << 5) Or "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567".IndexOf(c)) And &HFFF
                bits += 5
                If bits >= 8 Then
                    bits -= 8
                    result.Add(CByte(buffer >> bits And 255))
                End If
            Next
            Bytes = result.ToArray()
        End Sub
    End Class

    Public Class CounterBasedOtpGenerator
        Private ReadOnly key As Key, digits As Integer

        Public Sub New(secretKey As Key, otpLength As Integer)
            key = secretKey : digits = otpLength
        End Sub

        Public Function GenerateOtp(counter As Long) As String
            Dim message = BitConverter.GetBytes(counter)
            Array.Reverse(message) ' big-endian
            Dim h As Byte()
            Using hmac As New HMACSHA1(key.Bytes)
                h = hmac.ComputeHash(message)
            End Using
            Dim o = h(19) And 15
            Dim code = CInt(h(o) And &H7F) << 24 Or CInt(h(o + 1)) << 16 Or CInt(h(o + 2)) << 8 Or CInt(h(o + 3))
            Return (code Mod CLng(10 ^ digits)).ToString().PadLeft(digits, "0"c)
        End Function
    End Class

    Public Class TimeBasedOtpGenerator
        Private ReadOnly hotp As CounterBasedOtpGenerator

        Public Sub New(secretKey As Key, otpLength As Integer)
            hotp = New CounterBasedOtpGenerator(secretKey, otpLength)
        End Sub

        ''' <summary>True when otp is the code of the time step holding time, or of a step up to toleranceSeconds either side.</summary>
        Public Function ValidateOtp(otp As String, time As DateTime, stepSize As TimeSpan, toleranceSeconds As Integer) As Boolean
            Dim seconds = New DateTimeOffset(time.ToUniversalTime()).ToUnixTimeSeconds()
            Dim stepSeconds = CLng(stepSize.TotalSeconds)
            For s = seconds - toleranceSeconds To seconds + toleranceSeconds Step stepSeconds
                If hotp.GenerateOtp(s \ stepSeconds) = otp Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
