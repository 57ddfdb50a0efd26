Imports System.Net
Imports Xunit

' AuthAnvil sign-in (option 3, and 12 after the forms password) through the service reference in src/AuthAnvil
' and the AuthAnvil stand-in (stubs/Services/data/authanvil.json) behind nginx's TLS on 127.0.0.1:8443.
Public Class AuthAnvilTests

    Private Const Incorrect = "Incorrect Login Details. Please try again."
    ''' <summary>
    ''' The constructor stores this as AuthAnvilURL; MissingOrStoppedServiceIsRefused replaces it
    ''' with an empty value and then a port-8079 address.
    ''' </summary>
    Private Const Url = "https://127.0.0.1:8443/authanvil/TokenValidator.asmx"

    ''' <summary>
    ''' Runs before each fact. It sets option 3, token type 1 and site ID 1, and maps UserID aauser
    ''' to AuthAnvil username aa.user. Sign-in posts the AuthAnvil name, while audits report the
    ''' UserID.
    ''' </summary>
    Public Sub New()
        Db.ResetSettings()
        Db.Setting("MobileAuthenticationOption", 3)
        Db.Setting("AuthAnvilURL", Url)
        Db.Setting("AuthAnvilTokenType", 1)
        Db.Setting("AuthAnvilSiteID", 1)
        Db.AddUser("aauser")
        Db.Exec("UPDATE UserAccounts SET AuthAnvilUsername = 'aa.user' WHERE UserID = 'aauser'")
    End Sub

    Private Shared Function Message(site As SiteClient, userName As String, passcode As String) As String
        ' Returns only the Message text, which is all the refusal checks compare.
        Return CStr(site.PostJson("/Account/LoginAuthAnvil", "Username", userName, "Passcode", passcode)("Message"))
    End Function

    ' A new passcode, as the user's token shows it.
    Private Shared Function Token() As String
        Using web As New WebClient()
            ' Each call fetches a new passcode for aa.user over plain HTTP on port 8085, not
            ' through the TLS port.
            Return web.DownloadString("http://127.0.0.1:8085/authanvil-standin/token?user=aa.user")
        End Using
    End Function

    <Fact>
    Public Sub RightPasscodeSignsIn()
        Dim site = SiteClient.Opened()
        Dim answer = site.PostJson("/Account/LoginAuthAnvil", "Username", "aa.user", "Passcode", Token())
        Assert.True(answer("Success"))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
        Assert.Contains("Successful 'AuthAnvil' login for UserID 'aauser'", Db.LastAudit())
    End Sub

    <Fact>
    Public Sub WrongUsedOrBlankPasscodeAndUnknownUserAreRefused()
        Dim site = SiteClient.Opened()
        ' One passcode is fetched and reused. After a wrong code it is still accepted, then
        ' refused on its second use and for an unknown user, so a passcode works once.
        Dim passcode = Token()
        Assert.Equal(Incorrect, Message(site, "aa.user", "000000x"))
        Assert.Contains("The AuthAnvil Username or Passcode entered was incorrect.", Db.LastAudit())
        Assert.True(site.PostJson("/Account/LoginAuthAnvil", "Username", "aa.user", "Passcode", passcode)("Success"))
        Assert.Equal(Incorrect, Message(site, "aa.user", passcode))
        Assert.Equal(Incorrect, Message(site, "aa.nobody", passcode))
        ' The blank-field checks use plain New SiteClient() instances rather than Opened() ones
        ' and still get the blank-field messages.
        Assert.Equal("Username cannot be blank.", Message(New SiteClient(), "", "123456"))
        Assert.Equal("Passcode cannot be blank.", Message(New SiteClient(), "aa.user", ""))
    End Sub

    <Fact>
    Public Sub MissingOrStoppedServiceIsRefused()
        ' An empty AuthAnvilURL is refused with its own message instead of Incorrect.
        Db.Setting("AuthAnvilURL", "")
        Dim site = SiteClient.Opened()
        Assert.Equal("AuthAnvil URL not specified.", Message(site, "aa.user", "123456"))
        Db.Setting("AuthAnvilURL", "https://127.0.0.1:8079/authanvil/TokenValidator.asmx")
        site.Get("/Account/Login")
        ' When the service can't be reached the post ends in HTTP 500 rather than a JSON answer,
        ' so Post and StatusCode are used here; the 302 from /Home/Index shows no one was signed
        ' in.
        site.Post("/Account/LoginAuthAnvil", "Username", "aa.user", "Passcode", Token())
        Assert.Equal(500, site.StatusCode)
        site.Get("/Home/Index")
        Assert.Equal(302, site.StatusCode)
    End Sub

    <Fact>
    Public Sub WrongPasscodesLockOut()
        ' A limit of 2 lets AssertWrongAnswersLockOut reach the lockout within a few tries; it is
        ' given the correct username and passcode pair.
        Db.Setting("MobileBrutForceAttempts", 2)
        SiteClient.Opened().AssertWrongAnswersLockOut("LoginAuthAnvil", "Username", "aa.user", "Passcode", Token())
    End Sub

End Class
