Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.Mvc
Imports System.Web.Security
Imports PasswordstateMobile.Passwordstate

Public Partial Class AccountController
    Inherits Controller

    ''' <summary>
    ''' Both fields are Shared, so each holds a single value for the whole application domain,
    ''' shared by every request and session rather than kept per user, and both start as empty
    ''' strings.
    ''' </summary>
    Private Shared m_state As String = [String].Empty
    Private Shared m_challenge As String = [String].Empty


    ''' <summary>
    ''' Chooses the mobile login page through a fixed chain of gates: mobile access enabled,
    ''' database and app build numbers equal, HTTPS if forced, web server registered, not locked out
    ''' by failed attempts. Only then does MobileAuthenticationOption pick the view. The
    ''' HTTPS-forced and non-forced branches below repeat the same gates and the same view table,
    ''' differing only in the secure-connection check.
    ''' </summary>
    Function Login() As ActionResult

        ' Called before any SystemSettings value is read in this action, so every check below runs
        ' after it.
        Common.QuerySystemSettings()


        'This is used for the logoff function, to redirect back to the required mobile login page
        Session("MobileTheme") = SystemSettings.MobileTheme
        ' Sets Session("Skin") from the same theme value just stored, so both session entries
        ' exist before any view renders or LogOff reads them.
        GetSkin()

        ' A disabled mobile client stops here; no build, HTTPS or lockout check is made and the
        ' user only sees the disabled page.
        If SystemSettings.MobileAccessEnabled = False Then

            Return View("MobileDisabled")

        Else

            ' Both build numbers are strings and are compared with Val, which reads leading digits
            ' and stops at the first character it cannot parse; an empty string gives 0.
            Dim MobileDBVersion As String = SystemSettings.MobileBuildNo
            Dim MobileAppVersion As String = SystemSettings.MobileAppBuildNo

            ' Example: database build "8950" and app build "8900" give 8950 > 8900, so
            ' UpgradeRequired is shown; the reverse gives UpgradeRequired2; only equal values
            ' reach the login checks.
            If Val(MobileDBVersion) > Val(MobileAppVersion) Then

                Return View("UpgradeRequired")

            ElseIf Val(MobileDBVersion) < Val(MobileAppVersion) Then

                Return View("UpgradeRequired2")

            Else

                ' With ForceSSL on, a plain HTTP request gets HttpsRequired and never reaches the
                ' server-registration or lockout checks.
                If SystemSettings.ForceSSL = True Then

                    ' Check if URL is secure
                    If Request.IsSecureConnection = False Then

                        Return View("HttpsRequired")

                    Else

                        ' An unregistered web server shows WebServerNotRegistered whatever the
                        ' authentication option is.
                        If AuthorisedWebServer.WebServerRegistered = True Then

                            ' LoginFailureCount is an untyped session value; before the first
                            ' failed POST it is Nothing, which this late-bound comparison treats
                            ' as 0. With a limit of 3, the page is blocked once three failures
                            ' have been counted in this session.
                            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then

                                Return View("BruteForceLockout")

                            Else

                                ' The chosen option is also put in ViewBag, so the rendered view
                                ' can tell which numeric option led to it.
                                Dim mfa As Integer = SystemSettings.MobileAuthenticationOption

                                ViewBag.AuthenticationOption = mfa
                                ' Options 0 to 9 each map to a fixed view (0 is the default view),
                                ' options 10 to 18 all share one rule, 19 and 20 have their own
                                ' targets, and any other number falls back to the default view.
                                Select Case (mfa)

                                    Case (0)
                                        Return View()
                                    Case (1)
                                        Return View("ADLogin")

                                    Case (2)
                                        Return View("TempPinCode")

                                    Case (3)
                                        Return View("AuthAnvil")

                                    Case (4)
                                        Return View("Google")

                                    Case (5)
                                        ' Session("txid") is reset to an empty string each time
                                        ' this view is chosen, so no earlier value for that key
                                        ' survives into a new login attempt.
                                        Session("txid") = ""
                                        Return View("Duo")

                                    Case (6)
                                        Return View("SafeNet")

                                    Case (7)
                                        Return View("Otp")

                                    Case (8)
                                        Return View("Radius")

                                    Case (9)
                                        Return View("SecurID")

                                    Case (10)
                                        ' Options 10 through 18 all behave identically:
                                        ' FormsBasedAuthentication picks FormLogin when True and
                                        ' ADLoginAuth otherwise.
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (11)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (12)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (13)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (14)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (15)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (16)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (17)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    Case (18)
                                        If SystemSettings.FormsBasedAuthentication = True Then
                                            Return View("FormLogin")
                                        Else
                                            Return View("ADLoginAuth")
                                        End If

                                    ' Option 19 always uses FormLoginOnly, whatever
                                    ' FormsBasedAuthentication is set to.
                                    Case (19)
                                        Return View("FormLoginOnly")

                                    Case (20)
                                        ' redirect to SAML URL
                                        Return Redirect("~\logins\saml.aspx")

                                    ' Unrecognised option numbers, including negatives, render the
                                    ' default Login view, the same as option 0.
                                    Case Else
                                        Return View()

                                End Select

                            End If

                        Else

                            Return View("WebServerNotRegistered")

                        End If

                    End If

                Else

                    ' Non-forced-SSL path: identical to the branch above, but HTTP and HTTPS
                    ' requests are both allowed.
                    If AuthorisedWebServer.WebServerRegistered = True Then

                        ' Same lockout rule as the secure branch; a missing count counts as 0.
                        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then

                            Return View("BruteForceLockout")

                        Else

                            Dim mfa As Integer = SystemSettings.MobileAuthenticationOption

                            ViewBag.AuthenticationOption = mfa
                            ' The option mapping must stay in step with the table in the ForceSSL
                            ' branch, since either branch can serve the page depending on one
                            ' setting.
                            Select Case (mfa)

                                Case (0)
                                    Return View()

                                Case (1)
                                    Return View("ADLogin")

                                Case (2)
                                    Return View("TempPinCode")

                                Case (3)
                                    Return View("AuthAnvil")

                                Case (4)
                                    Return View("Google")

                                Case (5)
                                    Session("txid") = ""
                                    Return View("Duo")

                                Case (6)
                                    Return View("SafeNet")

                                Case (7)
                                    Return View("Otp")

                                Case (8)
                                    Return View("Radius")

                                Case (9)
                                    Return View("SecurID")

                                Case (10)
                                    ' As in the other branch, options 10 to 18 are decided only by
                                    ' FormsBasedAuthentication.
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (11)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (12)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (13)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (14)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (15)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (16)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (17)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (18)
                                    If SystemSettings.FormsBasedAuthentication = True Then
                                        Return View("FormLogin")
                                    Else
                                        Return View("ADLoginAuth")
                                    End If

                                Case (19)
                                    Return View("FormLoginOnly")

                                Case (20)
                                    ' redirect to SAML URL
                                    Return Redirect("~\logins\saml.aspx")

                                ' Fallback to the default view for any option number not listed.
                                Case Else
                                    Return View()

                            End Select

                        End If

                    Else

                        Return View("WebServerNotRegistered")

                    End If


                End If

            End If

        End If


    End Function


    ''' <summary>
    ''' Turns the configured theme stylesheet file name into the short skin name kept in
    ''' Session("Skin"); the match is an exact, case-sensitive string comparison.
    ''' </summary>
    Public Sub GetSkin()

        ' Example: a theme of "kendo.mobile.android.dark.min.css" stores "android.dark"; the two
        ' Android themes keep their dotted suffix while the others keep only the single word.
        Select Case (SystemSettings.MobileTheme)

            Case "kendo.mobile.flat.min.css"
                Session("Skin") = "flat"

            Case "kendo.mobile.fiori.min.css"
                Session("Skin") = "fiori"

            Case "kendo.mobile.ios.min.css"
                Session("Skin") = "ios"

            Case "kendo.mobile.wp8.min.css"
                Session("Skin") = "wp8"

            Case "kendo.mobile.office365.min.css"
                Session("Skin") = "office365"

            Case "kendo.mobile.nova.min.css"
                Session("Skin") = "nova"

            Case "kendo.mobile.meego.min.css"
                Session("Skin") = "meego"

            Case "kendo.mobile.blackberry.min.css"
                Session("Skin") = "blackberry"

            Case "kendo.mobile.material.min.css"
                Session("Skin") = "material"

            Case "kendo.mobile.android.dark.min.css"
                Session("Skin") = "android.dark"

            Case "kendo.mobile.android.light.min.css"
                Session("Skin") = "android.light"

            ' An empty, unknown or differently cased theme name always ends up as "flat", so
            ' Session("Skin") is never left unset by this method.
            Case Else
                Session("Skin") = "flat"
        End Select

    End Sub


    ''' <summary>
    ''' Signs the user out and empties the session, but first keeps the theme values the logoff view
    ''' needs to render.
    ''' </summary>
    Function LogOff() As ActionResult

        ' These reads must happen before Session.Clear below; afterwards both keys would be gone
        ' and the logoff page would have no theme or skin.
        ViewBag.CssFile = Session("MobileTheme")
        ViewBag.Skin = Session("Skin")

        ' Removes the forms authentication ticket so later requests are no longer authenticated
        ' under the old UserID.
        FormsAuthentication.SignOut()
        Session("UserID") = Nothing
        ' Clear drops every key, including LoginFailureCount, and Abandon ends the session so the
        ' next request starts with a new one.
        Session.Clear()
        Session.Abandon()

        FormsAuthentication.SignOut()

        Return View("logoff")

    End Function


    ''' <summary>
    ''' Renders the lockout view directly; nothing is reset, so the failure count stays as it was.
    ''' </summary>
    Function BruteForceLockout() As ActionResult

        Return View()

    End Function


    ''' <summary>
    ''' POST handler for a UserID and PIN login that answers with a JsonResponse instead of a view.
    ''' It sets the forms auth cookie on a match, adds to LoginFailureCount on every failure, and
    ''' turns the reply into a lockout message when the count reaches MobileBrutForceAttempts.
    ''' </summary>
    <HttpPost()>
    Function Login(ByVal UserID As String, ByVal PinNumber As String) As ActionResult

        ' The default reply is a failure with a generic message; only a matching PIN sets Success
        ' to True, and the ReturnFlag is filled only then.
        Dim jr As New JsonResponse With {.Success = False, .Message = "UserID Or Pin Number Is invalid.", .ReturnFlag = ""}

        ' Any non-empty MaintenanceModeUserID rejects every login before the lockout check, and no
        ' failure is counted.
        If SystemSettings.MaintenanceModeUserID <> "" Then

            Dim jr1 As New JsonResponse With {.Success = False, .Message = "Maintenance Mode Enabled", .ReturnFlag = ""}
            Return Json(jr1)

        Else

            ' Requests made once the limit is reached return at once, so no database lookup, audit
            ' entry or alert happens for them.
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                jr.Success = False
                jr.Message = "Brute Force Lockout."
                Return Json(jr)
            End If

            Dim strSQL As String = ""
            Dim ClientIPAddress As String = ""
            Dim UserFound As Boolean = False

            ' A blank UserID or PIN still counts as a failed attempt, so empty submissions move
            ' toward lockout like wrong PINs do.
            If UserID = "" Then

                ' Late-bound addition: when the count is still Nothing, Nothing + 1 gives 1.
                Session("LoginFailureCount") += 1

                jr.Success = False
                jr.Message = "UserID cannot be blank."

                ' Example with a limit of 3: the third failure makes the count 3, so this reply
                ' says "Brute Force Lockout."; the fourth request is then stopped by the >= check
                ' above.
                If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                    jr.Success = False
                    jr.Message = "Brute Force Lockout."
                    Return Json(jr)
                Else
                    Return Json(jr)
                End If

            ElseIf PinNumber = "" Then

                ' Same counting and lockout rule as the blank UserID case.
                Session("LoginFailureCount") += 1

                jr.Success = False
                jr.Message = "Pin Number cannot be blank."

                If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                    jr.Success = False
                    jr.Message = "Brute Force Lockout."
                    Return Json(jr)
                Else
                    Return Json(jr)
                End If

            Else

                'Get client IP address
                ClientIPAddress = Common.GetIPAddress()

                ' A UserID containing a backslash, or forms-based authentication, is looked up
                ' exactly as typed; otherwise the ADDomains branch tries each domain prefix in
                ' turn.
                If SystemSettings.FormsBasedAuthentication = True Or Not UserID.IndexOf("\") = -1 Then

                    'Here we're checking if the UserID supplied in the login box exists in our database. 
                    'If it does, we log them in, if it doesn't, we log in a blank, or "Not in database" user, so we know who logged in

                    Using SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                        ' The connection is disposed at End Using; SQLReader is disposed
                        ' explicitly before that.
                        SQLConnection.Open()
                        Dim SQLCommand As New SqlCommand(strSQL, SQLConnection)
                        Dim SQLReader As SqlDataReader

                        ' Looks up a single account by its full UserID; the value goes in as the
                        ' @UserID parameter, never spliced into the SQL text.
                        strSQL = strSQL & "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo "
                        strSQL = strSQL & "FROM [UserAccounts] "
                        strSQL = strSQL & "WHERE (UserID = @UserID) "

                        SQLCommand = New SqlCommand(strSQL, SQLConnection)
                        SQLCommand.Parameters.AddWithValue("@UserID", UserID)

                        SQLReader = SQLCommand.ExecuteReader()

                        ' No row means an unknown UserID, which is audited and counted like a
                        ' wrong PIN but never authenticated.
                        If SQLReader.HasRows Then
                            While SQLReader.Read()

                                ' These session values are filled in before the PIN is checked, so
                                ' they stay set even when the PIN turns out to be wrong.
                                Session("UserID") = UserID
                                Session("FirstName") = SQLReader("FirstName").ToString
                                Session("Surname") = SQLReader("Surname").ToString
                                Session("MobileHomePage") = SQLReader("MobileHomePage").ToString
                                Session("MobileMaxRecords") = SQLReader("MobileMaxRecords").ToString
                                QueryUserAccountPolicySettings(UserID)

                                ' The stored MobileAccessPin column goes through
                                ' Common.CheckNullByte, then Crypto.AES_Decrypt, then
                                ' Common.ExtractPasswordValue, and the result is kept in the
                                ' session for the comparison below.
                                Session("MobileAccessPin") = Common.ExtractPasswordValue("UserAccounts", "UserID", UserID, "MobileAccessPin", Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("MobileAccessPin"))))

                                Session("UserCultureInfo") = SQLReader("CultureInfo").ToString

                                ' Session("MobileAccessPin") is compared with the submitted PIN as
                                ' a plain string equality.
                                If Session("MobileAccessPin") = PinNumber Then

                                    ' The cookie is not persistent (False), so it lasts only for
                                    ' the browser session.
                                    FormsAuthentication.SetAuthCookie(UserID, False)

                                    jr.Success = True
                                    jr.Message = "Login Successful"
                                    jr.ReturnFlag = CStr(Session("MobileHomePage"))

                                    'Log event in Audit log
                                    Common.AddAuditing("Login Attempt Succeeded", "Successful 'Mobile Pin' login for UserID '" & UserID & "' from the IP Address '" & ClientIPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                Else

                                    ' A wrong PIN writes a failed audit entry, adds to the failure
                                    ' count and sends the failed-login alert, and Success stays
                                    ' False.
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile' login attempt for UserID '" & UserID & "' from the IP Address '" & ClientIPAddress & "'. The Pin Number entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    Session("LoginFailureCount") += 1
                                    jr.Message = "Incorrect Login Details. Please try again."
                                    Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")

                                End If

                            End While
                        Else

                            ' Record attempted login to the database to enable adminsitrator tracking. 
                            Session("UserID") = UserID
                            ' Unknown users are kept in the session under the typed UserID with
                            ' "Unknown" names, but no auth cookie is set.
                            Session("FirstName") = "Unknown"
                            Session("Surname") = "Unknown"

                            Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & ClientIPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                            jr.Message = "Incorrect Login Details. Please try again."
                            Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                            Session("LoginFailureCount") += 1

                        End If

                        SQLReader.Dispose()

                    End Using

                Else

                    ' Bare usernames are resolved against every row in ADDomains; DefaultDomain
                    ' DESC puts the default domain first, so its match wins.
                    Using SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                        SQLConnection.Open()

                        ' strSQL is still empty here because the first branch was not taken, so
                        ' appending gives exactly this query.
                        strSQL = strSQL & "SELECT * "
                        strSQL = strSQL & "FROM [ADDomains] "
                        strSQL = strSQL & "ORDER BY DefaultDomain DESC"

                        Dim SQLCommand2 As New SqlCommand(strSQL, SQLConnection)
                        Dim SQLReader2 As SqlDataReader
                        ' This reader keeps SQLConnection busy until it is disposed, which is why
                        ' each user lookup below opens its own connection.
                        SQLReader2 = SQLCommand2.ExecuteReader()

                        While SQLReader2.Read()

                            ' A new connection per domain lets this query run while SQLReader2 is
                            ' still open on the outer connection.
                            Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                                SQLConnection1.Open()
                                Dim SQLReader1 As SqlDataReader

                                ' Uses = rather than &, so each domain pass starts a fresh query
                                ' instead of adding to the ADDomains text or to the previous pass.
                                strSQL = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo "
                                strSQL = strSQL & "FROM [UserAccounts] "
                                strSQL = strSQL & "WHERE UserID = @UserID "

                                Dim SQLCommand3 As New SqlCommand(strSQL, SQLConnection1)
                                ' Example: UserID "jsmith" with domains CORP (default) and LAB is
                                ' looked up as "CORP\jsmith" and then "LAB\jsmith".
                                SQLCommand3.Parameters.AddWithValue("@UserID", SQLReader2("ADDomainNetBIOS").ToString & "\" & UserID)
                                SQLReader1 = SQLCommand3.ExecuteReader()

                                If SQLReader1.HasRows Then
                                    While SQLReader1.Read()

                                        ' Every domain is still queried, but only the first match
                                        ' sets the session and checks the PIN; later matches are
                                        ' skipped, so one request counts at most one PIN failure.
                                        If UserFound = False Then

                                            UserFound = True

                                            Session("UserID") = SQLReader2("ADDomainNetBIOS").ToString & "\" & UserID
                                            Session("FirstName") = SQLReader1("FirstName").ToString
                                            Session("Surname") = SQLReader1("Surname").ToString
                                            Session("MobileHomePage") = SQLReader1("MobileHomePage").ToString
                                            Session("MobileMaxRecords") = SQLReader1("MobileMaxRecords").ToString
                                            ' Policy settings are loaded for the domain-qualified
                                            ' UserID, the same value stored in the session.
                                            QueryUserAccountPolicySettings(CStr(Session("UserID")))

                                            ' Same decrypt-and-extract chain as the direct lookup,
                                            ' keyed by the domain-qualified UserID.
                                            Session("MobileAccessPin") = Common.ExtractPasswordValue("UserAccounts", "UserID", SQLReader2("ADDomainNetBIOS").ToString & "\" & UserID, "MobileAccessPin", Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader1("MobileAccessPin"))))

                                            Session("UserCultureInfo") = SQLReader1("CultureInfo").ToString

                                            ' The PIN is checked only against the first matching
                                            ' domain account; a wrong PIN there fails the login
                                            ' even if another domain's account would have matched.
                                            If Session("MobileAccessPin") = PinNumber Then

                                                FormsAuthentication.SetAuthCookie(SQLReader2("ADDomainNetBIOS").ToString & "\" & UserID, False)

                                                jr.Success = True
                                                jr.Message = "Login Successful"
                                                jr.ReturnFlag = CStr(Session("MobileHomePage"))

                                                'Log event in Audit log
                                                Common.AddAuditing("Login Attempt Succeeded", "Successful 'Mobile Pin' login for UserID '" & SQLReader2("ADDomainNetBIOS").ToString & "\" & UserID & "' from the IP Address '" & ClientIPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                            Else

                                                Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile Pin' login attempt for UserID '" & SQLReader2("ADDomainNetBIOS").ToString & "\" & UserID & "' from the IP Address '" & ClientIPAddress & "'. The Pin Number entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                                Session("LoginFailureCount") += 1
                                                jr.Message = "Incorrect Login Details. Please try again."
                                                Common.SendFailedLoginAttemptAlert(SQLReader2("ADDomainNetBIOS").ToString & "\" & UserID, "Mobile Client")

                                            End If

                                        End If

                                    End While

                                End If

                                SQLReader1.Dispose()

                            End Using

                        End While

                        ' Reached only when no domain prefix gave a UserAccounts row; with no
                        ' ADDomains rows at all this branch always runs.
                        If UserFound = False Then

                            'Record attempted login to the database to enable adminsitrator tracking. 
                            Session("UserID") = UserID
                            Session("FirstName") = "Unknown"
                            Session("Surname") = "Unknown"

                            Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & ClientIPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                            jr.Message = "Incorrect Login Details. Please try again."
                            Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                            Session("LoginFailureCount") += 1

                        End If

                        ' The outer reader is released before the connection is disposed at End
                        ' Using.
                        SQLReader2.Dispose()

                    End Using

                End If


                ' Uses the same equality rule as the blank-field cases, so the lockout message
                ' appears on the failure that reaches the limit; a successful login adds nothing
                ' and returns the normal reply.
                If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                    jr.Success = False
                    jr.Message = "Brute Force Lockout."
                    Return Json(jr)
                Else
                    Return Json(jr)
                End If

            End If

        End If

    End Function


End Class
