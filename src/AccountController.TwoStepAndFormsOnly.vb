Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Mvc
Imports System.Web.Security
Imports PasswordstateMobile.Passwordstate

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

#Region "Login"
    ''' <summary>
    ''' Logs in with a UserID and the mobile access PIN stored encrypted in UserAccounts. A UserID
    ''' without a backslash is looked up once. A UserID with one is queried once per ADDomains row,
    ''' and only the first matching row is used. The outcome goes back to the client as a
    ''' JsonResponse, and the shared session counter drives lockout.
    ''' </summary>
    <HttpPost> _
   Function LoginMobilePost(ByVal UserID As String, ByVal PinNumber As String) As ActionResult

        ' The response defaults to failure. Branches overwrite only Message, Success and
        ' ReturnFlag, so an unhandled path returns this generic text.
        Dim jsonResult As New JsonResponse
        jsonResult.Success = False
        jsonResult.Message = "UserID Or Pin Number Is invalid."
        jsonResult.ReturnFlag = ""

        ' Maintenance mode refuses the login before the counter or the database is touched, using
        ' a separate response object.
        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim json2 As New JsonResponse
            json2.Success = False
            json2.Message = "Maintenance Mode Enabled"
            json2.ReturnFlag = ""

            Return Json(json2)
        End If

        ' Session("LoginFailureCount") is shared with the other login actions, so failures from
        ' any method count toward this lockout. A fresh session holds Nothing, which late binding
        ' compares and increments as 0.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResult.Success = False
            jsonResult.Message = "Brute Force Lockout."
            Return Json(jsonResult)
        End If

        Dim strSQL As String = ""
        Dim ipAddress As String = ""
        Dim UserAuthed As Boolean = False

        ' A blank UserID or PIN counts as a failure. The equality test returns the lockout message
        ' on the request that lands exactly on MobileBrutForceAttempts. For example, with a limit
        ' of 3 a third blank submission reports lockout instead of "cannot be blank".
        If UserID = "" Then
            Session("LoginFailureCount") += 1
            jsonResult.Success = False
            jsonResult.Message = "UserID cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResult.Success = False
                jsonResult.Message = "Brute Force Lockout."

                Return Json(jsonResult)
            Else
                Return Json(jsonResult)
            End If
        End If

        If PinNumber = "" Then
            Session("LoginFailureCount") += 1
            jsonResult.Success = False
            jsonResult.Message = "Pin Number cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResult.Success = False
                jsonResult.Message = "Brute Force Lockout."

                Return Json(jsonResult)
            Else
                Return Json(jsonResult)
            End If
        End If

        ipAddress = Common.GetIPAddress()

        ' The branch depends on whether the UserID contains a backslash. Without one it does a
        ' single direct lookup; with one it takes the per-domain loop in the Else branch.
        If UserID.IndexOf("\") = -1 Then
            Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                strSQL += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo "
                strSQL += "FROM [UserAccounts] "
                strSQL += "WHERE (UserID = @UserID) "

                Dim myCommand As New SqlCommand(strSQL, connection)

                myCommand.Parameters.AddWithValue("@UserID", UserID)

                Dim dataReader As SqlDataReader = myCommand.ExecuteReader()

                If dataReader.HasRows Then
                    While (dataReader.Read())
                        ' The session identity is the UserID as submitted, not the column value,
                        ' so it keeps the caller's exact text.
                        Session("UserID") = UserID
                        Session("FirstName") = dataReader("FirstName").ToString()
                        Session("Surname") = dataReader("Surname").ToString()
                        Session("MobileHomePage") = dataReader("MobileHomePage").ToString()
                        Session("MobileMaxRecords") = dataReader("MobileMaxRecords").ToString()

                        ' Policy settings are loaded for the user before the PIN is compared, so
                        ' they are in session whether or not the PIN matches.
                        QueryUserAccountPolicySettings(UserID)

                        ' The stored PIN goes through CheckNullByte, then AES_Decrypt, then
                        ' ExtractPasswordValue with the table, key column, key value and column
                        ' name. The plain result is held in session and compared as text with the
                        ' submitted PinNumber.
                        Session("MobileAccessPin") = Common.ExtractPasswordValue("UserAccounts", "UserID", UserID, "MobileAccessPin", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader("MobileAccessPin"))))
                        Session("UserCultureInfo") = dataReader("CultureInfo").ToString()

                        If Session("MobileAccessPin") = PinNumber Then
                            ' A matching PIN issues a non-persistent forms cookie, which lasts
                            ' only for the browser session. ReturnFlag then carries the user's
                            ' MobileHomePage back to the client.
                            FormsAuthentication.SetAuthCookie(UserID, False)

                            jsonResult.Success = True
                            jsonResult.Message = "Login Successful"
                            jsonResult.ReturnFlag = Session("MobileHomePage")

                            Common.AddAuditing("Login Attempt Succeeded", "Successful 'Mobile Pin' login for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                        Else
                            Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. The Pin Number entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                            jsonResult.Message = "Incorrect Login Details. Please try again."
                            ' Only a wrong PIN for a known user increments the counter here.
                            Session("LoginFailureCount") += 1
                            Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                        End If
                    End While
                Else
                    ' An unknown UserID is audited and alerted under the submitted value with
                    ' "Unknown" names. This branch does not change the counter.
                    Session("UserID") = UserID
                    Session("FirstName") = "Unknown"
                    Session("Surname") = "Unknown"
                    Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                    jsonResult.Message = "Incorrect Login Details. Please try again."
                    Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                End If

                dataReader.Dispose()
            End Using
        Else
            Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                ' All configured domains are read, with the highest DefaultDomain values first.
                ' The outer reader stays open for the whole loop below.
                strSQL += "SELECT * "
                strSQL += "FROM [ADDomains] "
                strSQL += "ORDER BY DefaultDomain DESC"

                Dim myCommand As New SqlCommand(strSQL, connection)
                Dim dataReader As SqlDataReader = myCommand.ExecuteReader()

                ' Each domain row opens a second connection, because a SqlConnection with an open
                ' reader cannot run another command on it unless MARS is enabled.
                While (dataReader.Read())
                    Using connection2 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                        connection2.Open()

                        ' strSQL is reassigned with = here, so the outer ADDomains text is not
                        ' carried into this query.
                        strSQL = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo "
                        strSQL += "FROM [UserAccounts] "
                        strSQL += "WHERE UserID = @UserID "

                        Dim myCommand2 As New SqlCommand(strSQL, connection2)

                        ' The parameter is the UserID exactly as typed. Every domain pass
                        ' therefore runs the same lookup, and the domain row itself is not used in
                        ' the query.
                        myCommand2.Parameters.AddWithValue("@UserID", UserID)

                        Dim dataReader2 As SqlDataReader = myCommand2.ExecuteReader()

                        If dataReader2.HasRows Then
                            While (dataReader2.Read())
                                ' UserAuthed makes only the first matching row across all domain
                                ' passes set session values and compare the PIN. Later passes
                                ' still query but skip the body, so at most one audit and one
                                ' counter increment happen.
                                If UserAuthed = False Then
                                    UserAuthed = True

                                    Session("UserID") = UserID
                                    Session("FirstName") = dataReader2("FirstName").ToString()
                                    Session("Surname") = dataReader2("Surname").ToString()
                                    Session("MobileHomePage") = dataReader2("MobileHomePage").ToString()
                                    Session("MobileMaxRecords") = dataReader2("MobileMaxRecords").ToString()

                                    QueryUserAccountPolicySettings(Session("UserID"))

                                    Session("MobileAccessPin") = Common.ExtractPasswordValue("UserAccounts", "UserID", UserID, "MobileAccessPin", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader2("MobileAccessPin"))))
                                    Session("UserCultureInfo") = dataReader2("CultureInfo").ToString()

                                    If Session("MobileAccessPin") = PinNumber Then
                                        FormsAuthentication.SetAuthCookie(UserID, False)

                                        jsonResult.Success = True
                                        jsonResult.Message = "Login Successful"
                                        jsonResult.ReturnFlag = Session("MobileHomePage")

                                        Common.AddAuditing("Login Attempt Succeeded", "Successful 'Mobile Pin' login for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    Else
                                        Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. The Pin Number entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                        jsonResult.Message = "Incorrect Login Details. Please try again."
                                        Session("LoginFailureCount") += 1
                                        Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                                    End If
                                End If
                            End While
                        End If

                        dataReader2.Dispose()
                    End Using
                End While

                    ' The following logic ensures that if the user account is recorded in the DB, but the user doesn't enter the correct Domain information, we wll assume they haven't specified the correct AD Domain to match the record in the DB.
                    If UserAuthed = False Then
                        ' No pass matched, so the attempt is recorded under the submitted UserID
                        ' with "Unknown" names. The counter is left unchanged on this path.
                        Session("UserID") = UserID
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                        jsonResult.Message = "Incorrect Login Details. Please try again."
                        Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                    End If

                ' The outer ADDomains reader is disposed only after the domain loop and the
                ' fallback have finished.
                dataReader.Dispose()
            End Using
        End If

        ' The final check turns the attempt that just reached the limit into a lockout reply,
        ' overriding the message any branch set above.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResult.Success = False
            jsonResult.Message = "Brute Force Lockout."

            Return Json(jsonResult)
        Else
            Return Json(jsonResult)
        End If

    End Function

    ''' <summary>
    ''' Logs in by checking a password through ValidateADAccountViaAPI. A name containing "@" is
    ''' first converted by UPNPreCheck. A name with a backslash is looked up directly. A bare name
    ''' is tried with each domain's NetBIOS prefix, default domains first, until one matches a
    ''' UserAccounts row.
    ''' </summary>
    <HttpPost> _
   Function LoginADPost(ByVal UserID As String, ByVal Password As String) As ActionResult

        Dim jsonResult As New JsonResponse
        jsonResult.Success = False
        jsonResult.Message = "UserID or Password is invalid."
        jsonResult.ReturnFlag = ""

        ' OrginalUserID keeps the submitted text, because UserID may be replaced by UPNPreCheck's
        ' result. noerror turns false only when that conversion fails, which skips all database
        ' work.
        Dim OrginalUserID As String = UserID
        Dim noerror As Boolean = True

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim json2 As New JsonResponse
            json2.Success = False
            json2.Message = "Maintenance Mode Enabled"
            json2.ReturnFlag = ""

            Return Json(json2)
        End If

        Dim strSQL As String = ""
        Dim ipAddress As String = ""
        Dim UserAuthed As Boolean = False

        ' Blank input follows the same counting rule as the other logins: each blank UserID or
        ' Password adds one. The lockout message is returned only when the counter lands exactly
        ' on the limit.
        If UserID = "" Then
            Session("LoginFailureCount") += 1
            jsonResult.Success = False
            jsonResult.Message = "UserID cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResult.Success = False
                jsonResult.Message = "Brute Force Lockout."

                Return Json(jsonResult)
            Else
                Return Json(jsonResult)
            End If
        End If

        If Password = "" Then
            Session("LoginFailureCount") += 1
            jsonResult.Success = False
            jsonResult.Message = "Password cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResult.Success = False
                jsonResult.Message = "Brute Force Lockout."

                Return Json(jsonResult)
            Else
                Return Json(jsonResult)
            End If
        End If
        ipAddress = Common.GetIPAddress()

        If UserID.Contains("@") Then
            UserID = UPNPreCheck(UserID)

            If UserID.Contains("\") = False Then
                noerror = False

                Session("UserID") = OrginalUserID
                Session("FirstName") = "Unknown"
                Session("Surname") = "Unknown"
                Common.AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & OrginalUserID & "' from the IP Address '" & ipAddress & "'. Error = " & UserID, 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                jsonResult.Message = UserID
                jsonResult.Success = False
                Common.SendFailedLoginAttemptAlert(OrginalUserID, "Mobile Client")
            End If
        End If

        If noerror Then
            ' A domain-qualified name, given directly or produced by UPNPreCheck, is matched
            ' against UserAccounts in one query.
            If UserID.IndexOf("\") <> -1 Then
                Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    connection.Open()

                    ' Besides profile fields, this query reads five provider-specific username
                    ' columns, which are copied into session for the logged-in user.
                    strSQL += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, CultureInfo, AuthAnvilUsername, DuoUserName, SafeNetUserName, SecurIDUserID, RADIUSUserName  "
                    strSQL += "FROM [UserAccounts] "
                    strSQL += "WHERE (UserID = @UserID) "

                    Dim myCommand As New SqlCommand(strSQL, connection)

                    myCommand.Parameters.AddWithValue("@UserID", UserID)

                    Dim dataReader As SqlDataReader = myCommand.ExecuteReader()

                    If dataReader.HasRows Then
                        While (dataReader.Read())
                            Session("UserID") = UserID
                            Session("FirstName") = dataReader("FirstName").ToString()
                            Session("Surname") = dataReader("Surname").ToString()
                            Session("MobileHomePage") = dataReader("MobileHomePage").ToString()
                            Session("MobileMaxRecords") = dataReader("MobileMaxRecords").ToString()

                            Session("AuthAnvilUsername") = dataReader("AuthAnvilUsername").ToString()
                            Session("DuoUserName") = dataReader("DuoUserName").ToString()
                            Session("SafeNetUserName") = dataReader("SafeNetUserName").ToString()
                            Session("SecurIDUserID") = dataReader("SecurIDUserID").ToString()
                            Session("RADIUSUserName") = dataReader("RADIUSUserName").ToString()

                            QueryUserAccountPolicySettings(UserID)

                            Session("UserCultureInfo") = dataReader("CultureInfo").ToString()

                            Try
                                ' The API result is a string. Only a case-insensitive "false"
                                ' counts as a wrong password, and any other returned text takes
                                ' the success branch.
                                If ValidateADAccountViaAPI(UserID, Password).ToLower() = "false" Then
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. The Password entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                    jsonResult.Message = "Incorrect Login Details. Please try again."
                                    Session("LoginFailureCount") += 1
                                    jsonResult.Success = False
                                    Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                                Else
                                    jsonResult.Success = True
                                    jsonResult.Message = "Login Successful"
                                    Common.AddAuditing("Login Attempt Succeeded", "Successful 'AD Authentication' login for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                End If
                            Catch ex As Exception
                                ' An exception from the API is audited with its message and
                                ' returns "An Error has occurred." The failure counter is not
                                ' incremented on this path.
                                Common.AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. An exception has occurred with error '" & ex.Message & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                jsonResult.Message = "An Error has occurred."
                                Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                            End Try
                        End While
                    Else
                        Session("UserID") = UserID
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        Common.AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                        jsonResult.Message = "Incorrect Login Details. Please try again."
                        Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                    End If

                    dataReader.Dispose()
                End Using
            Else
                ' For a bare name, LoginUserID holds the domain-qualified candidate built on each
                ' domain pass.
                Dim LoginUserID As String = ""
                Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    connection.Open()

                    strSQL += "SELECT * "
                    strSQL += "FROM [ADDomains] "
                    strSQL += "ORDER BY DefaultDomain DESC"

                    Dim myCommand As New SqlCommand(strSQL, connection)
                    Dim dataReader As SqlDataReader = myCommand.ExecuteReader()

                    While (dataReader.Read())
                        ' As in LoginMobilePost, the second connection is needed because the outer
                        ' ADDomains reader keeps the first connection busy.
                        Using connection2 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                            connection2.Open()

                            strSQL = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, CultureInfo, AuthAnvilUsername, DuoUserName, SafeNetUserName, SecurIDUserID,RADIUSUserName  "
                            strSQL += "FROM [UserAccounts] "
                            strSQL += "WHERE (UserID = @UserID) "

                            Dim myCommand2 As New SqlCommand(strSQL, connection2)
                            ' The candidate is the row's NetBIOS name, a backslash and the typed
                            ' name. For example, "CORP" and "jdoe" give "CORP\jdoe". Because
                            ' domains are ordered by DefaultDomain descending, the default domain
                            ' is tried first.
                            LoginUserID = dataReader("ADDomainNetBIOS").ToString() + "\" + UserID

                            myCommand2.Parameters.AddWithValue("@UserID", LoginUserID)
                            Dim dataReader2 As SqlDataReader = myCommand2.ExecuteReader()

                            If dataReader2.HasRows Then
                                While (dataReader2.Read())
                                    ' The first domain whose qualified name exists in UserAccounts
                                    ' wins. Later domains are still queried but are skipped, so
                                    ' the password is checked at most once.
                                    If UserAuthed = False Then
                                        UserAuthed = True

                                        ' The session identity is the qualified LoginUserID, not
                                        ' the bare name the user typed.
                                        Session("UserID") = LoginUserID
                                        Session("FirstName") = dataReader2("FirstName").ToString()
                                        Session("Surname") = dataReader2("Surname").ToString()
                                        Session("MobileHomePage") = dataReader2("MobileHomePage").ToString()
                                        Session("MobileMaxRecords") = dataReader2("MobileMaxRecords").ToString()

                                        Session("AuthAnvilUsername") = dataReader2("AuthAnvilUsername").ToString()
                                        Session("DuoUserName") = dataReader2("DuoUserName").ToString()
                                        Session("SafeNetUserName") = dataReader2("SafeNetUserName").ToString()
                                        Session("SecurIDUserID") = dataReader2("SecurIDUserID").ToString()
                                        Session("RADIUSUserName") = dataReader2("RADIUSUserName").ToString()

                                        QueryUserAccountPolicySettings(LoginUserID)

                                        Session("UserCultureInfo") = dataReader2("CultureInfo").ToString()

                                        Try
                                            If ValidateADAccountViaAPI(LoginUserID, Password).ToLower() = "false" Then
                                                Common.AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & LoginUserID & "' from the IP Address '" & ipAddress & "' (no domain prefix specified by user). The Password entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                                jsonResult.Message = "Incorrect Login Details. Please try again."
                                                Session("LoginFailureCount") += 1
                                                jsonResult.Success = False
                                                Common.SendFailedLoginAttemptAlert(LoginUserID, "Mobile Client")
                                            Else
                                                jsonResult.Success = True
                                                jsonResult.Message = "Login Successful"
                                                Common.AddAuditing("Login Attempt Succeeded", "Successful 'AD Authentication' login for UserID '" & LoginUserID & "' from the IP Address '" & ipAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                            End If
                                        Catch ex As Exception
                                            Common.AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & LoginUserID & "' from the IP Address '" & ipAddress & "' (no domain prefix specified by user). An exception has occurred with error '" & ex.Message & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                            jsonResult.Message = "An Error has occurred."
                                            Common.SendFailedLoginAttemptAlert(LoginUserID, "Mobile Client")
                                        End Try
                                    End If
                                End While
                            End If

                            dataReader2.Dispose()
                        End Using
                    End While

                        ' The following logic ensures that if the user account is recorded in the DB, but the user doesn't enter the correct Domain information, we wll assume they haven't specified the correct AD Domain to match the record in the DB.
                        If UserAuthed = False Then
                            ' When no domain produced a match, the failure is recorded under the
                            ' bare UserID. The counter is not incremented on this path.
                            Session("UserID") = UserID
                            Session("FirstName") = "Unknown"
                            Session("Surname") = "Unknown"
                            Common.AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "' (no domain prefix specified by user). This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                            jsonResult.Message = "Incorrect Login Details. Please try again."
                            Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                        End If

                    dataReader.Dispose()
                End Using
            End If
        End If

        ' The closing lockout test overrides any branch's message once the counter has reached
        ' MobileBrutForceAttempts.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResult.Success = False
            jsonResult.Message = "Brute Force Lockout."

            Return Json(jsonResult)
        Else
            Return Json(jsonResult)
        End If

    End Function

    ''' <summary>
    ''' Logs in by comparing the submitted password with the decrypted Password column of the
    ''' matching UserAccounts row. On a match it issues a non-persistent forms cookie and returns
    ''' the user's mobile home page, and each wrong password adds to the shared failure counter.
    ''' </summary>
    <HttpPost> _
       Function FormLoginOnly(ByVal UserID As String, ByVal Password As String) As ActionResult

        Dim jsonResult As New JsonResponse
        jsonResult.Success = False
        jsonResult.Message = "UserID Or Password Is invalid."
        jsonResult.ReturnFlag = ""

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim json2 As New JsonResponse
            json2.Success = False
            json2.Message = "Maintenance Mode Enabled"
            json2.ReturnFlag = ""

            Return Json(json2)
        End If

        ' The lockout check comes before any input validation, so a locked session gets no further
        ' feedback about blank fields.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResult.Success = False
            jsonResult.Message = "Brute Force Lockout."
            Return Json(jsonResult)
        End If

        Dim strSQL As String = ""
        Dim ipAddress As String = ""

        ' A blank UserID or Password increments the counter. Only the request that brings it
        ' exactly to the limit is told "Brute Force Lockout."
        If UserID = "" Then
            Session("LoginFailureCount") += 1
            jsonResult.Success = False
            jsonResult.Message = "UserID cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResult.Success = False
                jsonResult.Message = "Brute Force Lockout."

                Return Json(jsonResult)
            Else
                Return Json(jsonResult)
            End If
        End If

        If Password = "" Then
            Session("LoginFailureCount") += 1
            jsonResult.Success = False
            jsonResult.Message = "Password cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResult.Success = False
                jsonResult.Message = "Brute Force Lockout."

                Return Json(jsonResult)
            Else
                Return Json(jsonResult)
            End If
        End If

        ipAddress = Common.GetIPAddress()

        ' UserID is non-blank here, since blank values returned above, so this block always runs.
        If UserID <> "" Then
            Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                ' One query reads the encrypted Password, the profile fields and the provider
                ' username columns, all of which are loaded into session when the row is found.
                strSQL += "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo, AuthAnvilUsername, DuoUserName, SafeNetUserName, SecurIDUserID, RADIUSUserName "
                strSQL += "FROM [UserAccounts] "
                strSQL += "WHERE (UserID = @UserID) "

                Dim myCommand As New SqlCommand(strSQL, connection)

                myCommand.Parameters.AddWithValue("@UserID", UserID)

                Dim dataReader As SqlDataReader = myCommand.ExecuteReader()

                If dataReader.HasRows Then
                    While (dataReader.Read())
                        ' Unlike the other login methods, the session identity comes from the
                        ' database's UserID column rather than the submitted text.
                        Session("UserID") = dataReader("UserID").ToString()
                        Session("FirstName") = dataReader("FirstName").ToString()
                        Session("Surname") = dataReader("Surname").ToString()
                        Session("MobileHomePage") = dataReader("MobileHomePage").ToString()
                        Session("MobileMaxRecords") = dataReader("MobileMaxRecords").ToString()

                        Session("AuthAnvilUsername") = dataReader("AuthAnvilUsername").ToString()
                        Session("DuoUserName") = dataReader("DuoUserName").ToString()
                        Session("SafeNetUserName") = dataReader("SafeNetUserName").ToString()
                        Session("SecurIDUserID") = dataReader("SecurIDUserID").ToString()
                        Session("RADIUSUserName") = dataReader("RADIUSUserName").ToString()

                        ' Policy settings are loaded with the submitted UserID before the password
                        ' is compared.
                        QueryUserAccountPolicySettings(UserID)

                        ' The stored password is decoded the same way as the mobile PIN:
                        ' CheckNullByte, then AES_Decrypt, then ExtractPasswordValue keyed by
                        ' table, column and UserID. It is then compared as text with the submitted
                        ' Password.
                        Session("Password") = Common.ExtractPasswordValue("UserAccounts", "UserID", UserID, "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader("Password"))))

                        Session("UserCultureInfo") = dataReader("CultureInfo").ToString()

                        If Session("Password") = Password Then
                            ' A match issues a non-persistent forms cookie and returns the user's
                            ' MobileHomePage as ReturnFlag, mirroring the PIN login.
                            FormsAuthentication.SetAuthCookie(UserID, False)

                            jsonResult.Success = True
                            jsonResult.Message = "Login Successful"
                            jsonResult.ReturnFlag = Session("MobileHomePage")

                            Common.AddAuditing("Login Attempt Succeeded", "Successful 'Forms' login for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                        Else
                            Common.AddAuditing("Login Attempt Failed", "Failed 'Forms' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. The Pin Number entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                            jsonResult.Message = "Incorrect Login Details. Please try again."
                            ' Only a wrong password for an existing account increments the
                            ' counter.
                            Session("LoginFailureCount") += 1
                            Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                        End If
                    End While
                Else
                    ' An unknown UserID gets "Unknown" names and is audited and alerted. The
                    ' counter is left unchanged on this path.
                    Session("UserID") = UserID
                    Session("FirstName") = "Unknown"
                    Session("Surname") = "Unknown"
                    Common.AddAuditing("Login Attempt Failed", "Failed 'Forms' login attempt for UserID '" & UserID & "' from the IP Address '" & ipAddress & "'. This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                    jsonResult.Message = "Incorrect Login Details. Please try again."
                    Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                End If

                dataReader.Dispose()
            End Using
        End If

        ' The final lockout check replaces the message once the counter has reached the limit. For
        ' example, with a limit of 5, a fifth wrong password reports "Brute Force Lockout." rather
        ' than "Incorrect Login Details".
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResult.Success = False
            jsonResult.Message = "Brute Force Lockout."

            Return Json(jsonResult)
        Else
            Return Json(jsonResult)
        End If

    End Function

#End Region

End Class
