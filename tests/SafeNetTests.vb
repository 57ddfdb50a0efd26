Imports Microsoft.Win32
Imports Xunit

' SafeNet sign-in (option 6, and 15 after AD) through stubs/CRYPTOCard and the SafeNet stand-in
' (stubs/Services/data/safenet.json); the service URLs are in Mono's emulated registry, written by start.sh.
Public Class SafeNetTests

    ''' <summary>
    ''' The generic reply shared by wrong passcodes and unknown names.
    ''' </summary>
    Private Const Incorrect = "Incorrect Login Details. Please try again."
    ''' <summary>
    ''' The registry key from which the site reads its SafeNet service URLs.
    ''' </summary>
    Private Const RegistryKeyName = "SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI"

    ''' <summary>
    ''' Each account's SafeNetUserName is "sn." plus the part after the backslash, so H2\adams
    ''' becomes sn.adams.
    ''' </summary>
    Public Sub New()
        Db.ResetSettings()
        Db.Setting("MobileAuthenticationOption", 6)
        For Each userID In {"H2\adams", "H2\baker", "ACME\evans"}
            Db.AddUser(userID)
            Db.Exec("UPDATE UserAccounts SET SafeNetUserName = @p1 WHERE UserID = @p0", userID, "sn." & userID.Split("\"c)(1))
        Next
    End Sub

    ''' <summary>
    ''' Without a site, a freshly Opened client is used, so setting changes are reloaded before the
    ''' post.
    ''' </summary>
    Private Function SignIn(userName As String, passcode As String, Optional site As SiteClient = Nothing) As Dictionary(Of String, Object)
        Return If(site, SiteClient.Opened()).PostJson("/Account/LoginSafeNet", "Username", userName, "Passcode", passcode)
    End Function

    ' Points the named servers at a closed port while signing in, then puts the URLs back.
    Private Function SignInWithServersDown(names As String(), userName As String, passcode As String) As Dictionary(Of String, Object)
        ' Original values are kept so that the Finally block can restore them even when the
        ' sign-in throws.
        Dim saved As New Dictionary(Of String, Object)
        Using key = Registry.LocalMachine.CreateSubKey(RegistryKeyName)
            For Each name In names
                saved(name) = key.GetValue(name)
                key.SetValue(name, "http://127.0.0.1:8079/safenet")
            Next
        End Using
        Try
            ' The Finally block still runs before this value is returned.
            Return SignIn(userName, passcode)
        Finally
            Using key = Registry.LocalMachine.CreateSubKey(RegistryKeyName)
                For Each name In names
                    key.SetValue(name, saved(name))
                Next
            End Using
        End Try
    End Function

    <Fact>
    Public Sub RightPasscodeSignsInThroughThePrimary()
        Dim answer = SignIn("sn.adams", "400001")
        Assert.True(answer("Success"))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
    End Sub

    <Fact>
    Public Sub FailOverServerIsUsedWhenThePrimaryIsDown()
        ' Only ServiceURL is redirected, so ServiceURL2 answers and the sign-in succeeds.
        Assert.True(SignInWithServersDown({"ServiceURL"}, "sn.adams", "400002")("Success"))
    End Sub

    <Fact>
    Public Sub SecondStepAfterActiveDirectory()
        Db.Setting("MobileAuthenticationOption", 15)
        Db.Setting("SiteURL", "http://127.0.0.1:8085")
        Db.Setting("FormsBasedAuthentication", 0)
        Dim site As New SiteClient()
        ' With these settings, the login page posts to the AD step first.
        Assert.Contains("/Account/LoginADPost", site.Get("/Account/Login"))
        Assert.True(site.PostJson("/Account/LoginADPost", "UserID", "ACME\evans", "Password", "Directory-Pass5")("Success"))
        ' After the AD step, the SafeNet page is prefilled with the name of ACME\evans's account,
        ' sn.evans.
        Assert.Contains("value=""sn.evans""", site.Get("/Account/LoginSafeNetPost"))
        ' The same site client carries the session from the AD step into the SafeNet step.
        Assert.True(SignIn("sn.evans", "900001", site)("Success"))
    End Sub

    <Fact>
    Public Sub WrongPasscodeNewPinAndUnknownUserAreRefused()
        Assert.Equal(Incorrect, SignIn("sn.adams", "999999")("Message"))
        ' For sn.baker the service asks for a new PIN, and that message is passed back instead of
        ' the generic one.
        Assert.Equal("Failure - A new PIN needs to be allocated.", SignIn("sn.baker", "500001")("Message"))
        Assert.Equal(Incorrect, SignIn("sn.nobody", "400003")("Message"))
    End Sub

    <Fact>
    Public Sub BlankFieldsAreRefused()
        Assert.Equal("Username cannot be blank.", SignIn("", "400003")("Message"))
        Assert.Equal("Passcode cannot be blank.", SignIn("sn.adams", "")("Message"))
    End Sub

    <Fact>
    Public Sub BothServersDownIsReported()
        ' With both URLs redirected, the site reports the service unavailable rather than a wrong
        ' passcode.
        Assert.Equal("SafeNet Server appears to be Unavailable.", SignInWithServersDown({"ServiceURL", "ServiceURL2"}, "sn.adams", "400003")("Message"))
    End Sub

    <Fact>
    Public Sub WrongPasscodesLockOut()
        Db.Setting("MobileBrutForceAttempts", 2)
        SiteClient.Opened().AssertWrongAnswersLockOut("LoginSafeNet", "Username", "sn.adams", "Passcode", "400004")
    End Sub

End Class
