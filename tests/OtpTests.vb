''' <summary>One-time password sign-in (option 7, and the second step of option 16): POST /Account/LoginOtp,
''' TOTP (OTPType 0, clock drift saved) and HOTP (OTPType 1, counter saved).</summary>
Public Class OtpTests
    Private Const Base32Key As String = "GEZDGNBVGY3TQOJQGEZDGNBVGY3TQOJQ" ' the base32 text of GoogleTests' key

    Public Sub New()
        Db.ResetSettings()
    End Sub

    Private Shared Sub AddOtpUser(ByVal userID As String, ByVal otpType As Integer, Optional ByVal key As String = Base32Key)
        Db.AddUser(userID)
        ' Every OTP user starts with a 30-second step, drift 0, counter 5 and 6 digits. An empty
        ' key is stored as empty rather than encrypted, which gives the No Secret Key case.
        Db.Exec("UPDATE UserAccounts SET OTPSecretKey = @p0, OTPType = @p1, TOTPTimeStep = 30, TOTPClockDrift = 0, HOTPUserCounter = 5, HOTPOTPDigits = 6 WHERE UserID = @p2",
                If(key = "", "", Secrets.Encrypt("salt¿" & key)), otpType, userID)
    End Sub

    Private Shared Function SignIn(ByVal site As SiteClient, ByVal userID As String, ByVal code As String) As Dictionary(Of String, Object)
        Return site.PostJson("/Account/LoginOtp", "UserID", userID, "OneTimePassword", code)
    End Function

    Private Shared Function Column(ByVal name As String, ByVal userID As String) As String
        ' Returns the value as text, so numeric columns are compared as strings such as "2" or
        ' "9".
        Return Db.Scalar("SELECT " & name & " FROM UserAccounts WHERE UserID = @p0", userID).ToString()
    End Function

    <Fact>
    Public Sub SignsInWithATotpCode()
        AddOtpUser("H4\totp", 0)
        Dim answer = SignIn(New SiteClient(), "H4\totp", GoogleTests.Code(GoogleTests.TimeStep()))
        Assert.Equal("Login Successful", answer("Message"))
        ' A code for the current step leaves the saved drift at 0.
        Assert.Equal("0", Column("TOTPClockDrift", "H4\totp"))
        Assert.Contains("name=""OneTimePassword""", New SiteClient().Get("/Account/LoginOtp"))
    End Sub

    <Fact>
    Public Sub SavesTheDriftOfATotpClockMinutesAhead()
        AddOtpUser("H4\totp", 0)
        ' A code from 180 seconds ahead is still accepted, and the drift column changes from 0 to
        ' 2.
        Dim answer = SignIn(New SiteClient(), "H4\totp", GoogleTests.Code(GoogleTests.TimeStep(180)))
        Assert.Equal("Login Successful", answer("Message"))
        Assert.Equal("2", Column("TOTPClockDrift", "H4\totp"))
    End Sub

    <Fact>
    Public Sub SignsInWithAHotpCodeCountsAheadAndSavesTheCounter()
        AddOtpUser("H4\hotp", 1)
        ' The saved counter is 5, so code 8 is three counts ahead and accepted. The counter is
        ' then saved as 9, one past the used count, which is why reusing code 8 is refused.
        Dim answer = SignIn(New SiteClient(), "H4\hotp", GoogleTests.Code(8))
        Assert.Equal("Login Successful", answer("Message"))
        Assert.Equal("9", Column("HOTPUserCounter", "H4\hotp"))
        Assert.Equal("Incorrect Login Details. Please try again.", SignIn(New SiteClient(), "H4\hotp", GoogleTests.Code(8))("Message"))
    End Sub

    <Fact>
    Public Sub RefusesWrongCodesAndUsersWithoutKey()
        AddOtpUser("H4\totp", 0)
        AddOtpUser("H4\hotp", 1)
        AddOtpUser("H4\nokey", 0, "")
        Dim site As New SiteClient()
        ' A TOTP code 600 seconds back is refused, as is HOTP code 4, which is behind the saved
        ' counter of 5.
        Assert.Equal("Incorrect Login Details. Please try again.", SignIn(site, "H4\totp", GoogleTests.Code(GoogleTests.TimeStep(-600)))("Message"))
        Assert.Equal("Incorrect Login Details. Please try again.", SignIn(site, "H4\hotp", GoogleTests.Code(4))("Message"))
        Assert.Equal("No Secret Key", SignIn(site, "H4\nokey", "123456")("Message"))
    End Sub

    <Fact>
    Public Sub RefusesBlankFieldsAndUnknownUsers()
        Db.Setting("FormsBasedAuthentication", 0)
        Dim site = SiteClient.Opened()
        Assert.Equal("UserID cannot be blank.", SignIn(site, "", "123456")("Message"))
        ' The blank-code message here names Password, while LoginGoogle names Code.
        Assert.Equal("Password cannot be blank.", SignIn(site, "H4\totp", "")("Message"))
        Assert.Equal("Incorrect Login Details. Please try again.", SignIn(site, "nobody", "123456")("Message"))
    End Sub
End Class
