Imports System.Security.Cryptography
Imports System.Text

''' <summary>Google Authenticator sign-in (option 4, and the second step of option 13): POST /Account/LoginGoogle.</summary>
Public Class GoogleTests
    ''' <summary>
    ''' Twenty ASCII bytes, shared with OtpTests; the constructor stores them Base64-encoded as the
    ''' user's key.
    ''' </summary>
    Private Shared ReadOnly Key As Byte() = Encoding.ASCII.GetBytes("12345678901234567890")

    ''' <summary>The RFC 4226 code of Key for counter; for RFC 6238 the counter is TimeStep().</summary>
    Friend Shared Function Code(ByVal counter As Long, Optional ByVal digits As Integer = 6) As String
        ' The counter becomes 8 big-endian bytes: BitConverter gives little-endian bytes on usual
        ' hardware, and Reverse flips them. HMACSHA1 returns 20 bytes.
        Dim h = New HMACSHA1(Key).ComputeHash(BitConverter.GetBytes(counter).Reverse().ToArray())
        ' The low four bits of the last byte choose an offset from 0 to 15, so bytes o to o+3
        ' always fall inside the 20.
        Dim o = h(19) And 15
        ' Masking the top bit with &H7F keeps the 31-bit value non-negative. Mod 10^digits keeps
        ' the last digits, for example the last 6 when digits is 6.
        Dim value = (CInt(h(o) And &H7F) << 24 Or CInt(h(o + 1)) << 16 Or CInt(h(o + 2)) << 8 Or CInt(h(o + 3))) Mod CLng(10 ^ digits)
        ' PadLeft puts back leading zeros lost in the number, for example 42 becomes "000042".
        Return value.ToString().PadLeft(digits, "0"c)
    End Function

    Friend Shared Function TimeStep(Optional ByVal secondsAhead As Integer = 0) As Long
        ' Integer division by 30 gives the current 30-second step; secondsAhead shifts the clock,
        ' so -90 is three steps back.
        Return (DateTimeOffset.UtcNow.ToUnixTimeSeconds() + secondsAhead) \ 30
    End Function

    Public Sub New()
        Db.ResetSettings()
        Db.AddUser("H4\google")
        ' H4\google gets the encrypted Base64 key; H4\nokey is left without one.
        Db.Exec("UPDATE UserAccounts SET GoogleTFSecretKey = @p0 WHERE UserID = 'H4\google'", Secrets.Encrypt("salt¿" & Convert.ToBase64String(Key)))
        Db.AddUser("H4\nokey")
    End Sub

    Private Shared Function SignIn(ByVal site As SiteClient, ByVal userID As String, ByVal code As String) As Dictionary(Of String, Object)
        Return site.PostJson("/Account/LoginGoogle", "UserID", userID, "GoogleVerificationCode", code)
    End Function

    <Fact>
    Public Sub SignsInWithTheCurrentCode()
        Dim answer = SignIn(New SiteClient(), "H4\google", Code(TimeStep()))
        Assert.Equal("Login Successful", answer("Message"))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
        Assert.Contains("name=""GoogleVerificationCode""", New SiteClient().Get("/Account/LoginGoogleAuth"))
    End Sub

    <Fact>
    Public Sub RefusesStaleOrWrongCodesAndUsersWithoutKey()
        Dim site As New SiteClient()
        ' Codes three steps behind or ahead are both refused, so the accepted window is narrower
        ' than 90 seconds either way.
        Assert.Equal("User or Password incorrect", SignIn(site, "H4\google", Code(TimeStep(-90)))("Message"))
        Assert.Equal("User or Password incorrect", SignIn(site, "H4\google", Code(TimeStep(90)))("Message"))
        ' A user without a key gets its own message instead of the usual refusal.
        Assert.Equal("No Secret Key", SignIn(site, "H4\nokey", Code(TimeStep()))("Message"))
    End Sub

    <Fact>
    Public Sub RefusesBlankFieldsAndUnknownUsers()
        Db.Setting("FormsBasedAuthentication", 0)
        Dim site = SiteClient.Opened()
        Assert.Equal("UserID cannot be blank.", SignIn(site, "", "123456")("Message"))
        Assert.Equal("Code cannot be blank.", SignIn(site, "H4\google", "")("Message"))
        Assert.Equal("Incorrect Login Details. Please try again.", SignIn(site, "nobody", "123456")("Message"))
    End Sub
End Class
