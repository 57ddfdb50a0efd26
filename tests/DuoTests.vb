Imports System.Net
Imports Xunit

' Duo sign-in (option 5, and 14 after the forms password) through stubs/Duo and the Duo stand-in
' (stubs/Services/data/duo.json) behind nginx's TLS on 127.0.0.1:8443; /duo-standin/* play the user's phone.
Public Class DuoTests

    Private Const Incorrect = "Incorrect Login Details. Please try again."

    ''' <summary>
    ''' Runs before each fact. It sets option 5 and stores the three Duo settings through
    ''' Secrets.Encrypt. It adds duoone, duotwo and duodenied with forms password Forms-Pass1,
    ''' mapped to Duo usernames duo.one, duo.two and duo.denied.
    ''' </summary>
    Public Sub New()
        Db.ResetSettings()
        Db.Setting("MobileAuthenticationOption", 5)
        Db.Setting("DuoIntegrationKey", Secrets.Encrypt("DISTANDIN00000000001"))
        Db.Setting("DuoSecretKey", Secrets.Encrypt("khDagFGWMOh4CUyVFzNScBUcoOa90g8XZA3pm7zs"))
        ' The host is given as host:port on the TLS port; EmptyApiHostIsRefused overwrites it with
        ' an empty, unencrypted value.
        Db.Setting("DuoAPIHostName", Secrets.Encrypt("127.0.0.1:8443"))
        For Each name In {"one", "two", "denied"}
            Db.AddUser("duo" & name, "Forms-Pass1")
            Db.Exec("UPDATE UserAccounts SET DuoUserName = @p1 WHERE UserID = @p0", "duo" & name, "duo." & name)
        Next
    End Sub

    Private Shared Function Send(site As SiteClient, action As String, userName As String, Optional passcode As String = "", Optional device As String = "") As Dictionary(Of String, Object)
        ' Every Duo action posts the same three fields. Passcode and SelectedDeviceId default to
        ' empty, and an empty device for duo.two makes SendDuoPush answer with a device list.
        Return site.PostJson("/Account/" & action, "Username", userName, "Passcode", passcode, "SelectedDeviceId", device)
    End Function

    ' The phone: GET or POST one of the stand-in's /duo-standin/ endpoints.
    Private Shared Function Phone(path As String, Optional body As String = Nothing) As String
        Using web As New WebClient()
            Dim url = "http://127.0.0.1:8085/duo-standin/" & path
            ' With no body the endpoint is read by GET; otherwise UploadString POSTs the body.
            ' Either way the raw response text is returned.
            Return If(body Is Nothing, web.DownloadString(url), web.UploadString(url, body))
        End Using
    End Function

    Private Shared Sub PhoneAnswers(userName As String, allowOrDeny As String)
        ' The two calls run in order: pending gives the id of the transaction waiting for that Duo
        ' user, and answer then allows or denies it. A push or call must be sent first.
        Phone("answer", "txid=" & Phone("pending?user=" & userName) & "&answer=" & allowOrDeny)
    End Sub

    <Fact>
    Public Sub PushAcceptedOnThePhoneSignsIn()
        Dim site = SiteClient.Opened()
        ' Sending and checking are separate actions: SendDuoPush starts the push, and each
        ' LoginDuoPush checks it, answering Waiting until the phone has replied.
        Assert.Equal("Push Notification Sent", Send(site, "SendDuoPush", "duo.one")("Message"))
        Assert.Equal("Waiting for Acceptance", site.PostJson("/Account/LoginDuoPush")("Message"))
        PhoneAnswers("duo.one", "allow")
        Dim answer = site.PostJson("/Account/LoginDuoPush")
        Assert.True(answer("Success"))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
    End Sub

    <Fact>
    Public Sub PhoneCallAnsweredSignsIn()
        Dim site = SiteClient.Opened()
        Assert.Equal("Phone Call Connected", Send(site, "SendDuoCall", "duo.one")("Message"))
        ' Calls follow the same send-then-check pattern as pushes, with their own Waiting text.
        Assert.Equal("Waiting for Phone Call to be Accepted", site.PostJson("/Account/LoginDuoCall")("Message"))
        PhoneAnswers("duo.one", "allow")
        Assert.True(site.PostJson("/Account/LoginDuoCall")("Success"))
    End Sub

    <Fact>
    Public Sub DeniedPushAndCallFailAndAreAudited()
        Dim site = SiteClient.Opened()
        Send(site, "SendDuoPush", "duo.one")
        PhoneAnswers("duo.one", "deny")
        ' Both denials are refused and audited under UserID duoone, with method names in the audit
        ' that differ from the returned messages.
        Assert.Equal("Dou Authentication Failed", site.PostJson("/Account/LoginDuoPush")("Message"))
        Assert.Contains("Failed 'Duo Push Authentication' login attempt for UserID 'duoone'", Db.LastAudit())
        Send(site, "SendDuoCall", "duo.one")
        PhoneAnswers("duo.one", "deny")
        Assert.Equal("Connecting user's phone failed", site.PostJson("/Account/LoginDuoCall")("Message"))
        Assert.Contains("Failed 'Connecting user's phone' login attempt for UserID 'duoone'", Db.LastAudit())
    End Sub

    <Fact>
    Public Sub TextedPasscodeSignsIn()
        Dim site = SiteClient.Opened()
        Assert.Equal("SMS Sent", Send(site, "SendDuoSMS", "duo.one")("Message"))
        ' The texted code is read from the phone's sms endpoint. A wrong code is refused first,
        ' and the right code still signs in afterwards.
        Dim passcode = Phone("sms?user=duo.one")
        Assert.Equal(Incorrect, site.PostJson("/Account/LoginDuoSMS", "Username", "duo.one", "Passcode", "000000x")("Message"))
        Dim answer = site.PostJson("/Account/LoginDuoSMS", "Username", "duo.one", "Passcode", passcode)
        Assert.True(answer("Success"))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
    End Sub

    <Fact>
    Public Sub PasscodeSignsInOnce()
        ' This passcode comes from the token endpoint, not from a text. Its second use, on a new
        ' client, is refused.
        Dim passcode = Phone("token?user=duo.one")
        Assert.True(Send(SiteClient.Opened(), "SendPasscode", "duo.one", passcode)("Success"))
        Assert.Equal(Incorrect, Send(SiteClient.Opened(), "SendPasscode", "duo.one", passcode)("Message"))
    End Sub

    <Fact>
    Public Sub TwoDeviceUserChoosesADevice()
        Dim site = SiteClient.Opened()
        ' With no device chosen, the two-device user gets an HTML page listing phone numbers and
        ' UseThisDevice calls; &#34; is the encoded double quote around each argument.
        Dim list = site.Post("/Account/SendDuoPush", "Username", "duo.two", "Passcode", "", "SelectedDeviceId", "")
        Assert.Contains("+61 400 000 201", list)
        Assert.Contains("UseThisDevice(&#34;DPTWO0000000000000002&#34;,&#34;push&#34;)", list)
        ' Sending again with the listed device id sends the push to that device.
        Assert.Equal("Push Notification Sent", Send(site, "SendDuoPush", "duo.two", "", "DPTWO0000000000000002")("Message"))
        PhoneAnswers("duo.two", "allow")
        Assert.True(site.PostJson("/Account/LoginDuoPush")("Success"))
    End Sub

    <Fact>
    Public Sub SecondStepAfterFormsPassword()
        ' Option 14 puts the forms password first; after FormLogin the push page comes filled with
        ' the signed-in user's Duo username.
        Db.Setting("MobileAuthenticationOption", 14)
        Dim site = SiteClient.Opened()
        Assert.True(site.PostJson("/Account/FormLogin", "UserID", "duoone", "Password", "Forms-Pass1")("Success"))
        Assert.Contains("value=""duo.one""", site.Get("/Account/LoginDuoPushPost"))
        Send(site, "SendDuoPush", "duo.one")
        PhoneAnswers("duo.one", "allow")
        Assert.True(site.PostJson("/Account/LoginDuoPush")("Success"))
    End Sub

    <Fact>
    Public Sub BlankUnknownAndDeniedUsersAreRefused()
        ' Each refusal uses a new client. duo.nobody is audited as not recorded, while duo.denied
        ' is known to the site but its push fails and is audited under the Duo username.
        Assert.Equal("Username cannot be blank.", Send(SiteClient.Opened(), "SendDuoPush", "")("Message"))
        Assert.Equal(Incorrect, Send(SiteClient.Opened(), "SendDuoSMS", "duo.nobody")("Message"))
        Assert.Contains("This Duo Username is not currently recorded in the database.", Db.LastAudit())
        Assert.Equal(Incorrect, Send(SiteClient.Opened(), "SendDuoPush", "duo.denied")("Message"))
        Assert.Contains("Failed 'Duo Push Authentication' login attempt for UserID 'duo.denied'", Db.LastAudit())
        ' Checking a push on a client that never sent one gives its own message rather than a
        ' failure.
        Assert.Equal("Push Not Sent Yet", SiteClient.Opened().PostJson("/Account/LoginDuoPush")("Message"))
    End Sub

    <Fact>
    Public Sub EmptyApiHostIsRefused()
        Db.Setting("DuoAPIHostName", "")
        ' Every sending and code-checking action gives the same message when the host is empty.
        For Each action In {"SendDuoPush", "SendDuoSMS", "SendDuoCall", "LoginDuoSMS", "SendPasscode"}
            Assert.Equal("Duo API Host not specified.", Send(SiteClient.Opened(), action, "duo.one", "123456")("Message"))
        Next
    End Sub

    <Fact>
    Public Sub AnApprovedTransactionSignsInNoOtherName()
        Dim site = SiteClient.Opened()
        Send(site, "SendDuoPush", "duo.one")
        PhoneAnswers("duo.one", "allow")
        Assert.True(site.PostJson("/Account/LoginDuoPush")("Success"))
        ' After a successful push, sending one for an unknown name makes the next check fail, so
        ' an earlier approval does not sign in another name.
        Send(site, "SendDuoPush", "duo.nobody")
        Assert.False(site.PostJson("/Account/LoginDuoPush")("Success"))
        ' A new approved push for duo.one signs in again on the same client.
        Send(site, "SendDuoPush", "duo.one")
        PhoneAnswers("duo.one", "allow")
        Assert.True(site.PostJson("/Account/LoginDuoPush")("Success"))
        ' A failed SMS check for duo.two leaves nothing that LoginDuoCall can accept.
        site.PostJson("/Account/LoginDuoSMS", "Username", "duo.two", "Passcode", "000000")
        Assert.False(site.PostJson("/Account/LoginDuoCall")("Success"))
    End Sub

    <Fact>
    Public Sub PushesStopAtTheLockout()
        ' With a limit of 2, one blank send is enough: every later send on this client answers
        ' with the lockout, even for the known duo.one.
        Db.Setting("MobileBrutForceAttempts", 2)
        Dim site = SiteClient.Opened()
        Send(site, "SendDuoPush", "")
        For Each userName In {"", "", "duo.one"}
            Assert.Equal("Brute Force Lockout.", Send(site, "SendDuoPush", userName)("Message"))
        Next
    End Sub

End Class
