Imports System.Text.RegularExpressions

' The e-mailed temporary PIN (option 2) and the failed sign-in alert mail.
Public Class EmailPinTests

    ''' <summary>
    ''' Each fact calls this itself instead of relying on a constructor. It resets settings, chooses
    ''' option 2 with forms on, and adds mailuser (encrypted address) and noaddress (none).
    ''' Mail.Clear drops earlier mail so WaitFor sees only this test's messages. It returns a client
    ''' that has loaded the login page and checked that the PIN link is offered.
    ''' </summary>
    Private Shared Function Start() As SiteClient
        Db.ResetSettings()
        Db.Setting("MobileAuthenticationOption", 2)
        Db.Setting("FormsBasedAuthentication", 1)
        Db.AddUser("mailuser", pin:="1")
        Db.Exec("UPDATE UserAccounts SET TempPinCodeEmailAddress = @p0 WHERE UserID = 'mailuser'", Secrets.Encrypt("salt¿mailuser@example.test"))
        Db.AddUser("noaddress", pin:="1")
        Mail.Clear()
        Dim client As New SiteClient()
        Assert.Contains("E-mail me a PIN", client.Get("/Account/Login"))
        Return client
    End Function

    <Fact>
    Public Sub SignInWithTheMailedPin()
        Dim client = Start()
        client.PostJson("/Account/InitiateEmailPinCode", "UserID", "mailuser")
        Dim message = Mail.WaitFor("mailuser@example.test")
        ' Group 1 is the run of digits after "Pin Code - " in the subject line; the test expects
        ' six digits.
        Dim pin = Regex.Match(message, "Subject: \w+ Temporary Pin Code - (\d+)").Groups(1).Value
        Assert.Equal(6, pin.Length)
        ' A wrong PIN is refused first, and the right PIN still signs in after it.
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/LoginTempPinCode", "UserID", "mailuser", "PinNumber", "000000x")("Message"))
        Dim answer = client.PostJson("/Account/LoginTempPinCode", "UserID", "mailuser", "PinNumber", pin)
        ' The Message is passed as the assertion text, so a refusal shows the site's reason.
        Assert.True(answer("Success"), CStr(answer("Message")))
        client.Get("/Home/Index")
        ' 200 from /Home/Index confirms a signed-in session; clients that are not signed in get
        ' 302.
        Assert.Equal(200, client.StatusCode)
    End Sub

    <Fact>
    Public Sub ClearedPinNoLongerSignsIn()
        Dim client = Start()
        client.PostJson("/Account/InitiateEmailPinCode", "UserID", "mailuser")
        Dim pin = Regex.Match(Mail.WaitFor("mailuser@example.test"), "Pin Code - (\d+)").Groups(1).Value
        ' After ClearTempPinCode the same digits are refused.
        client.Post("/Account/ClearTempPinCode")
        Assert.False(client.PostJson("/Account/LoginTempPinCode", "UserID", "mailuser", "PinNumber", pin)("Success"))
    End Sub

    <Fact>
    Public Sub PinRequestRefusals()
        Dim client = Start()
        Assert.Equal("UserID cannot be blank.", client.PostJson("/Account/LoginTempPinCode", "UserID", "", "PinNumber", "1")("Message"))
        Assert.Equal("Pin Code cannot be blank.", client.PostJson("/Account/LoginTempPinCode", "UserID", "mailuser", "PinNumber", "")("Message"))
        ' Both an unknown user and a user without an address get Success false when asking for a
        ' PIN.
        Assert.False(client.PostJson("/Account/InitiateEmailPinCode", "UserID", "nobody")("Success"))
        Assert.False(client.PostJson("/Account/InitiateEmailPinCode", "UserID", "noaddress")("Success"))
    End Sub

    <Fact>
    Public Sub FailedSignInMailsTheAlertOnlyWithAMailServer()
        Start()
        ' Option 0 sends this sign-in through /Account/Login. A wrong PIN there mails the alert to
        ' FailedLoginAlertEmail, and with MailServer emptied a second failure still gets the
        ' normal Incorrect answer.
        Db.Setting("MobileAuthenticationOption", 0)
        Db.Setting("FailedLoginAlertEmail", "security@example.test")
        Dim client = SiteClient.Opened()
        client.PostJson("/Account/Login", "UserID", "mailuser", "PinNumber", "9")
        Assert.Contains("Failed Login Attempt - mailuser", Mail.WaitFor("security@example.test"))
        Db.Setting("MailServer", "")
        client.Get("/Account/Login")
        Assert.Equal("Incorrect Login Details. Please try again.", client.PostJson("/Account/Login", "UserID", "mailuser", "PinNumber", "9")("Message"))
    End Sub

    <Fact>
    Public Sub APinSignsInOnlyTheUserItWasSentTo()
        Dim client = Start()
        client.PostJson("/Account/InitiateEmailPinCode", "UserID", "mailuser")
        Dim pin = Regex.Match(Mail.WaitFor("mailuser@example.test"), "Pin Code - (\d+)").Groups(1).Value
        ' noaddress's own PIN request fails, and mailuser's PIN is refused for noaddress, so a PIN
        ' signs in only the user it was mailed to.
        client.PostJson("/Account/InitiateEmailPinCode", "UserID", "noaddress")
        Assert.False(client.PostJson("/Account/LoginTempPinCode", "UserID", "noaddress", "PinNumber", pin)("Success"))
    End Sub

    <Fact>
    Public Sub WrongPinsLockOut()
        Dim client = Start()
        ' The limit is set after Start, because Start resets all settings.
        Db.Setting("MobileBrutForceAttempts", 2)
        client.Get("/Account/Login")
        client.PostJson("/Account/InitiateEmailPinCode", "UserID", "mailuser")
        Dim pin = Regex.Match(Mail.WaitFor("mailuser@example.test"), "Pin Code - (\d+)").Groups(1).Value
        client.AssertWrongAnswersLockOut("LoginTempPinCode", "UserID", "mailuser", "PinNumber", pin)
    End Sub

End Class
