' The sign-in page, mobile PIN sign-in, lockout, maintenance mode and sign out (options 0 and the screens before them).
Public Class SignInTests

    ''' <summary>
    ''' Resets the settings, applies one change, then has a fresh visitor load the login page. That
    ''' GET reloads the settings, so the returned HTML reflects the change.
    ''' </summary>
    Private Shared Function Page(ByVal setup As Action) As String
        Db.ResetSettings()
        setup()
        Dim client As New SiteClient()
        Return client.Get("/Account/Login")
    End Function

    <Fact>
    Public Sub LoginPageShowsTheScreenTheSettingsChoose()
        ' Each Page call resets first, so no setting carries over to the next check.
        Assert.Contains("mobile PIN", Page(Sub() Db.Setting("MobileAuthenticationOption", 0)))
        Assert.Contains("Mobile access is disabled", Page(Sub() Db.Setting("MobileAccessEnabled", 0)))
        ' Build 9999 in the database is reported as the site being older, and build 1000 as the
        ' database being older.
        Assert.Contains("older than the database", Page(Sub() Db.Setting("MobileBuildNo", "9999")))
        Assert.Contains("database is older", Page(Sub() Db.Setting("MobileBuildNo", "1000")))
        Assert.Contains("HTTPS required", Page(Sub() Db.Setting("ForceSSL", 1)))
        Assert.Contains("Sign in with your password", Page(Sub() Db.Setting("MobileAuthenticationOption", 19)))
        Dim client As New SiteClient()
        ' Set without Page, so the client's GET below is the request that reloads the settings and
        ' is answered with a 302 to a SAML location.
        Db.Setting("MobileAuthenticationOption", 20)
        client.Get("/Account/Login")
        Assert.Equal(302, client.StatusCode)
        Assert.Contains("saml", client.Location)
    End Sub

    <Fact>
    Public Sub UnregisteredWebServerIsRefused()
        ' Keeps the first registered server name so it can be inserted again after the table is
        ' emptied.
        Dim names = Db.Scalar("SELECT WebServerName FROM AuthorisedWebServers")
        Try
            Assert.Contains("not registered", Page(Sub() Db.Exec("DELETE FROM AuthorisedWebServers")))
        Finally
            Db.Exec("INSERT INTO AuthorisedWebServers (WebServerName) VALUES (@p0)", names)
        End Try
    End Sub

    <Fact>
    Public Sub PinSignInWithAndWithoutDomainPrefix()
        ' Page is used here only to reset the settings and empty ADDomains, and its HTML is
        ' ignored.
        Page(Sub() Db.Exec("DELETE FROM ADDomains"))
        ' With CORP as the default domain, "pinuser" without a prefix signs in as CORP\pinuser, as
        ' the loop shows.
        Db.Exec("INSERT INTO ADDomains (ADDomainNetBIOS, DefaultDomain) VALUES ('CORP', 1)")
        Db.AddUser("CORP\pinuser", pin:="4321")
        For Each userID In {"CORP\pinuser", "pinuser"}
            Dim client = SiteClient.Opened()
            Dim answer = client.PostJson("/Account/Login", "UserID", userID, "PinNumber", "4321")
            Assert.True(answer("Success"), CStr(answer("Message")))
            Assert.Equal("/Home/Index", answer("ReturnFlag"))
            client.Get("/Home/Index")
            Assert.Equal(200, client.StatusCode)
        Next
        ' The last audit names the prefixed ID even though the final sign-in used "pinuser".
        Assert.Contains("Successful 'Mobile Pin' login for UserID 'CORP\pinuser'", Db.LastAudit())
    End Sub

    <Fact>
    Public Sub PinSignInRefusalsAreAuditedAndLockOut()
        ' The limit is 4, and the two blank-field posts below count toward it.
        Page(Sub() Db.Setting("MobileBrutForceAttempts", 4))
        Db.AddUser("CORP\pinuser", pin:="4321")
        Dim client = SiteClient.Opened()
        Assert.Equal("UserID cannot be blank.", client.PostJson("/Account/Login", "UserID", "", "PinNumber", "1")("Message"))
        Assert.Equal("Pin Number cannot be blank.", client.PostJson("/Account/Login", "UserID", "CORP\pinuser", "PinNumber", "")("Message"))
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/Login", "UserID", "CORP\pinuser", "PinNumber", "1111")("Message"))
        Assert.Contains("The Pin Number entered was incorrect.", Db.LastAudit())
        ' This fourth refusal reaches the limit, so it is both audited as an unknown ID and
        ' answered with the lockout message.
        Dim last = client.PostJson("/Account/Login", "UserID", "CORP\nobody", "PinNumber", "1111")
        Assert.Contains("This UserID is not currently recorded", Db.LastAudit())
        Assert.Equal("Brute Force Lockout.", last("Message"))
        ' Once the session is locked out, even the right PIN is refused.
        Assert.Equal("Brute Force Lockout.", client.PostJson("/Account/Login", "UserID", "CORP\pinuser", "PinNumber", "4321")("Message"))
        Assert.Contains("Too many failed sign-in attempts", client.Get("/Account/Login"))
    End Sub

    <Fact>
    Public Sub MaintenanceModeRefusesSignIn()
        ' With maintenance mode set to admin, other users' sign-ins are refused.
        Page(Sub() Db.Setting("MaintenanceModeUserID", "admin"))
        Db.AddUser("CORP\pinuser", pin:="4321")
        Dim client = SiteClient.Opened()
        Assert.Equal("Maintenance Mode Enabled", client.PostJson("/Account/Login", "UserID", "CORP\pinuser", "PinNumber", "4321")("Message"))
    End Sub

    <Fact>
    Public Sub SignOutEndsTheSession()
        Page(Sub() Db.Setting("FormsBasedAuthentication", 1))
        Db.AddUser("pinuser2", pin:="4321")
        Dim client As New SiteClient()
        Assert.True(client.PostJson("/Account/Login", "UserID", "pinuser2", "PinNumber", "4321")("Success"))
        Assert.Contains("Signed out", client.Get("/Account/LogOff"))
        client.Get("/Home/Index")
        ' After LogOff, the session no longer passes the sign-in check, so Home redirects to the
        ' login page.
        Assert.Equal(302, client.StatusCode)
        Assert.Contains("/Account/Login", client.Location)
    End Sub

End Class
