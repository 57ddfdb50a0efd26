''' <summary>RADIUS sign-in (option 8, and the second step of option 17): POST /Account/LoginRADIUS, answered by
''' freeradius (stubs/freeradius: user radiususer, password radpass, secret radsecret).</summary>
Public Class RadiusTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs before each one. It ties the RADIUS
    ''' name radiususer to the account H4\radius and stores the shared secret encrypted.
    ''' </summary>
    Public Sub New()
        Db.ResetSettings()
        Db.AddUser("H4\radius")
        Db.Exec("UPDATE UserAccounts SET RADIUSUserName = 'radiususer' WHERE UserID = 'H4\radius'")
        ' 1812 is the standard RADIUS authentication port.
        Db.Setting("RADIUSServerPort", 1812)
        Db.Setting("RADIUSSecret", Secrets.Encrypt("radsecret"))
    End Sub

    Private Shared Function SignIn(ByVal site As SiteClient, ByVal userName As String, ByVal password As String) As Dictionary(Of String, Object)
        Return site.PostJson("/Account/LoginRADIUS", "UserName", userName, "Password", password)
    End Function

    <Fact>
    Public Sub SignsInWhenTheRadiusServerAccepts()
        Dim answer = SignIn(New SiteClient(), "radiususer", "radpass")
        Assert.Equal("Login Successful", answer("Message"))
        ' The audit names the site account H4\radius, not the RADIUS name used to sign in.
        Assert.Contains("'H4\radius'", Db.LastAudit())
        ' A fresh visitor's GET of the page shows the password field.
        Assert.Contains("name=""Password""", New SiteClient().Get("/Account/LoginRADIUS"))
    End Sub

    <Fact>
    Public Sub RefusesRejectedPasswordsUnknownNamesAndBlankFields()
        Dim site As New SiteClient()
        Assert.Equal("Incorrect Login Details. Please try again.", SignIn(site, "radiususer", "wrong")("Message"))
        Assert.Contains("RADIUS password was incorrect", Db.LastAudit())
        ' An unknown name gets the same answer as a wrong password, and only the audit row tells
        ' the two apart.
        Assert.Equal("Incorrect Login Details. Please try again.", SignIn(site, "someoneelse", "radpass")("Message"))
        Assert.Contains("RADIUS Username is not currently recorded", Db.LastAudit())
        Assert.Equal("Username cannot be blank.", SignIn(site, "", "radpass")("Message"))
        Assert.Equal("Password cannot be blank.", SignIn(site, "radiususer", "")("Message"))
    End Sub

    <Fact>
    Public Sub FailsWhenNoRadiusServerAnswers()
        ' Nothing answers on 1819, so the request fails with a 500. The constructor puts the port
        ' back for the next test.
        Db.Setting("RADIUSServerPort", 1819)
        Dim site As New SiteClient()
        Assert.Contains("No answer from the RADIUS server", site.Post("/Account/LoginRADIUS", "UserName", "radiususer", "Password", "radpass"))
        Assert.Equal(500, site.StatusCode)
    End Sub

    <Fact>
    Public Sub WrongPasswordsLockOut()
        ' AssertWrongAnswersLockOut expects a limit of 2.
        Db.Setting("MobileBrutForceAttempts", 2)
        SiteClient.Opened().AssertWrongAnswersLockOut("LoginRADIUS", "UserName", "radiususer", "Password", "radpass")
    End Sub
End Class
