' Forms sign-in: forms-only (option 19) and the forms first step of two-step sign-in (options 10-18).
Public Class FormsSignInTests

    ''' <summary>
    ''' Every fact starts here. It resets settings, sets the option and the FormsBasedAuthentication
    ''' flag, adds formuser with password S3cret! and PIN 2468, and returns an opened client.
    ''' </summary>
    Private Shared Function Start(ByVal authenticationOption As Integer, ByVal forms As Boolean) As SiteClient
        Db.ResetSettings()
        Db.Setting("MobileAuthenticationOption", authenticationOption)
        Db.Setting("FormsBasedAuthentication", If(forms, 1, 0))
        Db.AddUser("formuser", password:="S3cret!", pin:="2468")
        Return SiteClient.Opened()
    End Function

    <Fact>
    Public Sub FormsOnlySignIn()
        ' Option 19 is forms only, so FormLoginOnly checks the password and signs in at once;
        ' /Home/Index then answers 200.
        Dim client = Start(19, True)
        Dim answer = client.PostJson("/Account/FormLoginOnly", "UserID", "formuser", "Password", "S3cret!")
        Assert.True(answer("Success"), CStr(answer("Message")))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
        client.Get("/Home/Index")
        Assert.Equal(200, client.StatusCode)
    End Sub

    <Fact>
    Public Sub FormsOnlyRefusals()
        Dim client = Start(19, True)
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/FormLoginOnly", "UserID", "formuser", "Password", "wrong")("Message"))
        ' A wrong password is audited as a failed Forms attempt. An unknown user gets the same
        ' message, and the final 302 shows none of these refusals signed the client in.
        Assert.Contains("Failed 'Forms' login attempt for UserID 'formuser'", Db.LastAudit())
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/FormLoginOnly", "UserID", "nobody", "Password", "wrong")("Message"))
        Assert.Equal("UserID cannot be blank.", client.PostJson("/Account/FormLoginOnly", "UserID", "", "Password", "x")("Message"))
        Assert.Equal("Password cannot be blank.", client.PostJson("/Account/FormLoginOnly", "UserID", "formuser", "Password", "")("Message"))
        client.Get("/Home/Index")
        Assert.Equal(302, client.StatusCode)
    End Sub

    <Fact>
    Public Sub TwoStepFormsThenMobilePin()
        Dim client = Start(10, True)
        Dim page = client.Get("/Account/Login")
        ' The login page for option 10 calls secondStep(10).
        Assert.Contains("secondStep(10)", page)
        Dim first = client.PostJson("/Account/FormLogin", "UserID", "formuser", "Password", "S3cret!")
        Assert.True(first("Success"), CStr(first("Message")))
        ' The first step alone does not sign in: /Home/Index still redirects until the PIN step
        ' succeeds.
        client.Get("/Home/Index")
        Assert.Equal(302, client.StatusCode)
        ' The PIN page comes filled with the UserID accepted in the first step.
        Assert.Contains("value=""formuser""", client.Get("/Account/LoginMobile"))
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/LoginMobilePost", "UserID", "formuser", "PinNumber", "1111")("Message"))
        Dim second = client.PostJson("/Account/LoginMobilePost", "UserID", "formuser", "PinNumber", "2468")
        Assert.True(second("Success"), CStr(second("Message")))
        client.Get("/Home/Index")
        Assert.Equal(200, client.StatusCode)
    End Sub

    <Fact>
    Public Sub FirstStepRefusals()
        Dim client = Start(10, True)
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/FormLogin", "UserID", "formuser", "Password", "wrong")("Message"))
        Assert.Equal("Password cannot be blank.", client.PostJson("/Account/FormLogin", "UserID", "formuser", "Password", "")("Message"))
    End Sub

    <Fact>
    Public Sub TwoStepActiveDirectoryThenMobilePin()
        ' Forms off makes the first step go through Active Directory, so the login page posts to
        ' /Account/LoginADPost.
        Dim client = Start(10, False)
        ' evans gets PIN 8642 for the second step, which is checked against the site's own
        ' account.
        Db.AddUser("ACME\evans", pin:="8642")
        ' The PIN step looks a DOMAIN\user up once for each domain, so one must be recorded.
        Db.Exec("DELETE FROM ADDomains")
        Db.Exec("INSERT INTO ADDomains (ADDomainNetBIOS, DefaultDomain) VALUES ('ACME', 1)")
        Assert.Contains("/Account/LoginADPost", client.Get("/Account/Login"))
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/LoginADPost", "UserID", "ACME\evans", "Password", "wrong")("Message"))
        Assert.True(client.PostJson("/Account/LoginADPost", "UserID", "ACME\evans", "Password", "Directory-Pass5")("Success"))
        Assert.Contains("value=""ACME\evans""", client.Get("/Account/LoginMobile"))
        Assert.True(client.PostJson("/Account/LoginMobilePost", "UserID", "ACME\evans", "PinNumber", "8642")("Success"))
        client.Get("/Home/Index")
        Assert.Equal(200, client.StatusCode)
    End Sub

    <Fact>
    Public Sub EverySecondStepPageOpens()
        Dim client = Start(10, True)
        For Each page In {"LoginMobile", "LoginEmailTemp", "LoginAuthAnvilPost", "LoginGoogleAuth", "LoginDuoPushPost", "LoginSafeNetPost", "LoginOtp", "LoginRADIUS", "LoginSecurIDPost"}
            client.Get("/Account/" & page)
            ' The page name is the assertion message, so a failure names the page that did not
            ' answer 200.
            Assert.True(client.StatusCode = 200, page)
        Next
    End Sub

    <Fact>
    Public Sub WrongPasswordsAndPinsLockOut()
        Start(10, True)
        ' The limit is set after Start, because Start resets settings. evans is added without a
        ' pin argument, since only LoginADPost uses him, and each lockout check runs on its own
        ' opened client.
        Db.Setting("MobileBrutForceAttempts", 2)
        Db.AddUser("ACME\evans")
        SiteClient.Opened().AssertWrongAnswersLockOut("FormLogin", "UserID", "formuser", "Password", "S3cret!")
        SiteClient.Opened().AssertWrongAnswersLockOut("FormLoginOnly", "UserID", "formuser", "Password", "S3cret!")
        SiteClient.Opened().AssertWrongAnswersLockOut("LoginMobilePost", "UserID", "formuser", "PinNumber", "2468")
        SiteClient.Opened().AssertWrongAnswersLockOut("LoginADPost", "UserID", "ACME\evans", "Password", "Directory-Pass5")
    End Sub

End Class
