Imports Xunit

' Active Directory sign-in (option 1) through the main site's API stand-in (stubs/Services/data/directory.json).
Public Class ADTests

    Private Const Incorrect = "Incorrect Login Details. Please try again."

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this setup runs before every test. It resets
    ''' settings, chooses option 1, points SiteURL at port 8085, and rebuilds the two domains and
    ''' three users, with ACME as the default domain.
    ''' </summary>
    Public Sub New()
        Db.ResetSettings()
        Db.Setting("MobileAuthenticationOption", 1)
        Db.Setting("SiteURL", "http://127.0.0.1:8085")
        ' Deleting both domains first keeps the insert from adding duplicate rows each time the
        ' constructor runs again.
        Db.Exec("DELETE FROM ADDomains WHERE ADDomainNetBIOS IN ('ACME', 'ACMESALES')")
        Db.Exec("INSERT INTO ADDomains (ADDomainNetBIOS, DefaultDomain) VALUES ('ACME', 1), ('ACMESALES', 0)")
        ' baker and clark share one UserPrincipalName across two domains, which is what the
        ' duplicate case needs; adams has an address of his own.
        For Each row In {({"ACME\adams", "adams@acme.example"}), ({"ACME\baker", "shared@acme.example"}), ({"ACMESALES\clark", "shared@acme.example"})}
            Db.AddUser(row(0))
            ' @p0 and @p1 take the extra arguments in order, here the UserID and then its
            ' UserPrincipalName.
            Db.Exec("UPDATE UserAccounts SET UserPrincipalName = @p1 WHERE UserID = @p0", row(0), row(1))
        Next
        ' Emptying Auditing lets Audited match only rows written by the current test.
        Db.Exec("DELETE FROM Auditing")
    End Sub

    ''' <summary>
    ''' Returns the parsed JSON answer, whose Success, Message and ReturnFlag keys the tests read.
    ''' </summary>
    Private Function SignIn(userID As String, password As String) As Dictionary(Of String, Object)
        Dim site = SiteClient.Opened()
        Return site.PostJson("/Account/LoginAD", "UserID", userID, "Password", password)
    End Function

    Private Function Audited(text As String) As Boolean
        ' The text is wrapped in % on both sides, so any row whose Description contains it counts;
        ' COUNT(*) > 0 is true for one matching row or more.
        Return CInt(Db.Scalar("SELECT COUNT(*) FROM Auditing WHERE Description LIKE @p0", "%" & text & "%")) > 0
    End Function

    <Fact>
    Public Sub DomainUserSignsIn()
        Dim answer = SignIn("ACME\adams", "Directory-Pass1")
        Assert.True(answer("Success"))
        Assert.Equal("/Home/Index", answer("ReturnFlag"))
        Assert.True(Audited("Successful 'AD Authentication' login for UserID 'ACME\adams'"))
    End Sub

    <Fact>
    Public Sub BareUserIsFoundThroughTheDomains()
        ' A name without a domain is found through the recorded domains: clark exists only as
        ' ACMESALES\clark, so he signs in even though ACME is the default.
        Assert.True(SignIn("clark", "Directory-Pass3")("Success"))
        Assert.True(Audited("login for UserID 'ACMESALES\clark'"))
    End Sub

    <Fact>
    Public Sub UserPrincipalNameMustMatchOneAccount()
        ' A name containing @ is looked up by UserPrincipalName. One match signs in, while no
        ' match and two matches each get their own message instead of Incorrect.
        Assert.True(SignIn("adams@acme.example", "Directory-Pass1")("Success"))
        Assert.Equal("UserPrincipalName was not found in the database. Please try again.", SignIn("nobody@acme.example", "x")("Message"))
        Assert.Equal("Duplicate UserPrincipalNames found. Please contact Administrator.", SignIn("shared@acme.example", "x")("Message"))
    End Sub

    <Fact>
    Public Sub WrongPasswordBlankFieldsAndUnknownUsersAreRefused()
        Assert.Equal(Incorrect, SignIn("ACME\adams", "wrong")("Message"))
        Assert.True(Audited("The Password entered was incorrect"))
        Assert.Equal("UserID cannot be blank.", SignIn("", "x")("Message"))
        Assert.Equal("Password cannot be blank.", SignIn("ACME\adams", "")("Message"))
        ' Unknown users, with or without a domain, get the same Incorrect text as a wrong
        ' password; only the audit row tells the cases apart.
        Assert.Equal(Incorrect, SignIn("ACME\nobody", "x")("Message"))
        Assert.Equal(Incorrect, SignIn("nobody", "x")("Message"))
        Assert.True(Audited("This UserID is not currently recorded"))
    End Sub

    <Fact>
    Public Sub StoppedApiIsAuditedAndRefused()
        ' With SiteURL on port 8079 the API call fails, and the site audits an exception and
        ' answers Incorrect. The Finally puts 8085 back even if an assertion fails.
        Db.Setting("SiteURL", "http://127.0.0.1:8079")
        Try
            Dim answer = SignIn("ACME\adams", "Directory-Pass1")
            Assert.False(answer("Success"))
            Assert.Equal(Incorrect, answer("Message"))
            Assert.True(Audited("login attempt as an exception has occurred"))
        Finally
            Db.Setting("SiteURL", "http://127.0.0.1:8085")
        End Try
    End Sub

End Class
