Imports Xunit

' SecurID sign-in (option 9, and 18 after AD) through the main site's API stand-in (stubs/Services/data/securid.json).
' Each passcode is accepted once per run of the stand-in.
Public Class SecurIDTests

    Private Const Incorrect = "Incorrect Login Details. Please try again."

    ''' <summary>
    ''' Each account's SecurIDUserID is "sid." plus the part after the backslash, so H2\adams
    ''' becomes sid.adams.
    ''' </summary>
    Public Sub New()
        Db.ResetSettings()
        Db.Setting("MobileAuthenticationOption", 9)
        ' The site sends SecurID calls to this URL. StoppedApiFailsTheRequest points it at 8079 to
        ' make them fail.
        Db.Setting("SiteURL", "http://127.0.0.1:8085")
        For Each userID In {"H2\adams", "H2\baker", "H2\clark", "ACME\dixon"}
            Db.AddUser(userID)
            Db.Exec("UPDATE UserAccounts SET SecurIDUserID = @p1 WHERE UserID = @p0", userID, "sid." & userID.Split("\"c)(1))
        Next
        ' Clearing the audit table lets the count in
        ' NewPinTokenBlankFieldsAndUnknownUserAreRefused see only its own rows.
        Db.Exec("DELETE FROM Auditing")
    End Sub

    Private Function SignIn(userName As String, passcode As String, Optional site As SiteClient = Nothing) As Dictionary(Of String, Object)
        Return If(site, SiteClient.Opened()).PostJson("/Account/LoginSecurID", "Username", userName, "Passcode", passcode)
    End Function

    <Fact>
    Public Sub RightPasscodeSignsIn()
        Dim answer = SignIn("sid.adams", "1234100001")
        Assert.True(answer("Success"))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
    End Sub

    <Fact>
    Public Sub SecondStepAfterActiveDirectory()
        Db.Setting("MobileAuthenticationOption", 18)
        Db.Setting("FormsBasedAuthentication", 0)
        Dim site As New SiteClient()
        Assert.Contains("/Account/LoginADPost", site.Get("/Account/Login"))
        Assert.True(site.PostJson("/Account/LoginADPost", "UserID", "ACME\dixon", "Password", "Directory-Pass4")("Success"))
        ' After the AD step, the SecurID page is prefilled with ACME\dixon's SecurID name.
        Assert.Contains("value=""sid.dixon""", site.Get("/Account/LoginSecurIDPost"))
        ' Passing the same site client keeps the AD session for the second step.
        Assert.True(SignIn("sid.dixon", "1357800001", site)("Success"))
    End Sub

    <Fact>
    Public Sub WrongOrReusedPasscodeIsRefused()
        Assert.Equal(Incorrect, SignIn("sid.adams", "1234999999")("Message"))
        Assert.True(SignIn("sid.adams", "1234100002")("Success"))
        ' The passcode that succeeded one line earlier is refused on its second use.
        Assert.Equal(Incorrect, SignIn("sid.adams", "1234100002")("Message"))
    End Sub

    <Fact>
    Public Sub NextCodeTokenNeedsTheNextPasscode()
        ' Both posts share one session, so the follow-up passcode answers the next-code challenge.
        Dim site = SiteClient.Opened()
        Assert.Equal("Failure - Next passcode is required. Try Again", SignIn("sid.baker", "5678200001", site)("Message"))
        Assert.True(SignIn("sid.baker", "5678200002", site)("Success"))
    End Sub

    <Fact>
    Public Sub NewPinTokenBlankFieldsAndUnknownUserAreRefused()
        Assert.Equal("Failure - New Pin Required.", SignIn("sid.clark", "2468300001")("Message"))
        Assert.Equal("Username cannot be blank.", SignIn("", "1")("Message"))
        Assert.Equal("Passcode cannot be blank.", SignIn("sid.adams", "")("Message"))
        Assert.Equal(Incorrect, SignIn("sid.nobody", "1234100003")("Message"))
        ' Of these four refusals, only the unknown name sid.nobody writes this audit row, so the
        ' count is 1.
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM Auditing WHERE Description LIKE '%This SecurID Username is not currently recorded%'")))
    End Sub

    <Fact>
    Public Sub StoppedApiFailsTheRequest()
        Db.Setting("SiteURL", "http://127.0.0.1:8079")
        Try
            Dim site = SiteClient.Opened()
            ' The failed connection to port 8079 comes back as a 500 response whose text names
            ' SocketException.
            Assert.Contains("SocketException", site.Post("/Account/LoginSecurID", "Username", "sid.adams", "Passcode", "1234100003"))
            Assert.Equal(500, site.StatusCode)
        Finally
            ' Restored in Finally even if an assertion throws.
            Db.Setting("SiteURL", "http://127.0.0.1:8085")
        End Try
    End Sub

    <Fact>
    Public Sub WrongPasscodesLockOut()
        Db.Setting("MobileBrutForceAttempts", 2)
        ' AssertWrongAnswersLockOut expects a limit of 2.
        SiteClient.Opened().AssertWrongAnswersLockOut("LoginSecurID", "Username", "sid.adams", "Passcode", "1234100004")
    End Sub

End Class
