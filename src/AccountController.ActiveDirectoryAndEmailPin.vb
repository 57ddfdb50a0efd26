Imports System.Data.SqlClient
Imports System.Web.Mvc
Imports System.Web.Security
Imports PasswordstateMobile.Passwordstate
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Net.Mail

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

    '
    ' POST: /Account/LoginAD
    <HttpPost()>
    Function LoginAD(ByVal UserID As String, ByVal Password As String) As ActionResult

        ' The response starts as a generic failure. Each branch below overwrites Message and
        ' Success, and the exit check at the end can still replace the reply with the lockout
        ' message.
        Dim jsonResp As New JsonResponse
        jsonResp.Success = False
        jsonResp.Message = "UserID or Password is invalid."
        jsonResp.ReturnFlag = ""

        ' Assume that the User Principal Name is valid
        Dim ValidUserPrincipalName As Boolean = True

        ' Keeps the name exactly as typed. UPNPreCheck replaces UserID with either a
        ' domain-qualified ID or an error text, and the failure audit and alert below need the
        ' original input.
        Dim OriginalUserID = UserID

        ' Any non-empty maintenance-mode user blocks every AD login before input is checked or the
        ' failure counter is touched.
        If SystemSettings.MaintenanceModeUserID <> "" Then

            Dim jsonRespMaintenanceMode As New JsonResponse
            jsonRespMaintenanceMode.Success = False
            jsonRespMaintenanceMode.Message = "Maintenance Mode Enabled"
            jsonRespMaintenanceMode.ReturnFlag = ""

            Return Json(jsonRespMaintenanceMode)
        End If

        Dim sql As String = ""
        Dim IPAddress = ""
        Dim UserIDFound As Boolean = False

        ' A blank field counts as a failed attempt. LoginFailureCount is a late-bound Session
        ' value, so an unset counter acts as zero. With a limit of 3, the third blank submission
        ' returns the lockout message instead of the blank-field message.
        If UserID = "" Then
            Session("LoginFailureCount") += 1
            jsonResp.Success = False
            jsonResp.Message = "UserID cannot be blank."
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                jsonResp.Success = False
                jsonResp.Message = "Brute Force Lockout."
                Return Json(jsonResp)
            Else
                Return Json(jsonResp)
            End If
        ElseIf Password = "" Then
            Session("LoginFailureCount") += 1
            jsonResp.Success = False
            jsonResp.Message = "Password cannot be blank."
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                jsonResp.Success = False
                jsonResp.Message = "Brute Force Lockout."
                Return Json(jsonResp)
            Else
                Return Json(jsonResp)
            End If

        ElseIf Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResp.Success = False
            jsonResp.Message = "Brute Force Lockout."
            Return Json(jsonResp)

        Else

            ' The client address is resolved once and reused in every audit entry written for this
            ' request.
            IPAddress = GetIPAddress()

            ' Do some checking for UserPrincipa/UserID Name
            If UserID.Contains("@") Then  ' If the User Principal Name contains @ - do some testing..
                ' UPNPreCheck returns a domain-qualified UserID only for a single match. For zero
                ' or multiple matches it returns a readable error text, which the next test
                ' detects by the absence of a backslash.
                UserID = UPNPreCheck(UserID)
                If Not UserID.Contains("\") Then ' Either Multiple Matching Entries Found or UserID was not found
                    ValidUserPrincipalName = False  ' if no \ it must have failed, in the function, so no need to change variable name

                    Session("UserID") = OriginalUserID
                    Session("FirstName") = "Unknown"
                    Session("Surname") = "Unknown"
                    AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & OriginalUserID & "' from the IP Address '" & IPAddress & "'. Error = " & UserID, 0, 0, ENM_AUDITPRIORITY.NORMAL)
                    ' The error text from UPNPreCheck goes to the client unchanged, so the user
                    ' sees whether the UPN was missing or duplicated.
                    jsonResp.Message = UserID
                    jsonResp.Success = False
                    Session("LoginFailureCount") += 1

                    SendFailedLoginAttemptAlert(OriginalUserID, "Mobile Client")

                End If
            End If

            ' After a failed UPN check nothing else runs, and control drops to the final lockout
            ' test.
            If ValidUserPrincipalName Then

                If UserID.IndexOf("\") <> -1 Then

                    Using con As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                        con.Open()

                        ' sql is still empty at this point, so += builds the query from scratch.
                        ' The UserID is bound as a parameter rather than concatenated into the
                        ' text.
                        sql += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, CultureInfo, AuthAnvilUsername, DuoUserName, SafeNetUserName, SecurIDUserID, RADIUSUserName "
                        sql += "FROM [UserAccounts] "
                        sql += "WHERE (UserID = @UserID) "

                        Dim command As New SqlCommand(sql, con)
                        command.Parameters.AddWithValue("@UserID", UserID)

                        Dim reader As SqlDataReader
                        reader = command.ExecuteReader()
                        ' Every returned row runs the password check. With more than one row, the
                        ' values from the last row are what end up in the response.
                        If reader.HasRows Then
                            While reader.Read()

                                ' Set the Session("UserID") as the modified UserID variable so it contains the domain prefix
                                Session("UserID") = UserID
                                Session("FirstName") = reader("FirstName").ToString()
                                Session("Surname") = reader("Surname").ToString()
                                Session("MobileHomePage") = reader("MobileHomePage").ToString()
                                Session("MobileMaxRecords") = reader("MobileMaxRecords").ToString()

                                Session("AuthAnvilUsername") = reader("AuthAnvilUsername").ToString()
                                Session("DuoUserName") = reader("DuoUserName").ToString()
                                Session("SafeNetUserName") = reader("SafeNetUserName").ToString()
                                Session("SecurIDUserID") = reader("SecurIDUserID").ToString()
                                Session("RADIUSUserName") = reader("RADIUSUserName").ToString()

                                ' Query the Account Policies for this User, and store in Session variables
                                QueryUserAccountPolicySettings(UserID)

                                Session("UserCultureInfo") = reader("CultureInfo").ToString()

                                Try

                                    ' The password is validated by the site's own AD API, not
                                    ' here. Its text result is compared case-insensitively:
                                    ' "False" or "false" means rejection, and any other value,
                                    ' including "True", counts as success. The API helper turns
                                    ' network errors into "False", so those also arrive here as a
                                    ' rejection.
                                    If ValidateADAccountViaAPI(UserID, Password).ToLower = "false" Then


                                        AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. The Password entered was incorrect.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                                        Session("LoginFailureCount") += 1

                                        jsonResp.Message = "Incorrect Login Details. Please try again."
                                        jsonResp.Success = False

                                        SendFailedLoginAttemptAlert(UserID, "Mobile Client")

                                    Else

                                        ' A non-persistent forms authentication cookie is issued
                                        ' for the domain-qualified ID. The Session values set
                                        ' above become the signed-in user's profile.
                                        FormsAuthentication.SetAuthCookie(UserID, False)

                                        jsonResp.Success = True
                                        jsonResp.Message = "Login Successful"
                                        ' ReturnFlag gives the client the MobileHomePage stored
                                        ' for this user.
                                        jsonResp.ReturnFlag = Session("MobileHomePage")

                                        AddAuditing("Login Attempt Succeeded", "Successful 'AD Authentication' login for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                                    End If

                                Catch ex As Exception

                                    ' An exception raised inside this Try is audited with its
                                    ' message and reported to the client as a generic error. The
                                    ' failure counter is not incremented on this path.
                                    AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. An exception has occurred with error '" & ex.Message & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                                    jsonResp.Message = "An Error has occurred."

                                    SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                                End Try

                            End While

                        Else ' if No Rows - then the UserID was not found in the database

                            ' An unknown ID is still stored in Session with placeholder names, and
                            ' the attempt is audited, counted and alerted like a wrong password.
                            ' The client gets the same message as for a bad password, so the two
                            ' cases look identical from outside.
                            Session("UserID") = UserID
                            Session("FirstName") = "Unknown"
                            Session("Surname") = "Unknown"
                            AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                            Session("LoginFailureCount") += 1
                            jsonResp.Message = "Incorrect Login Details. Please try again."


                            SendFailedLoginAttemptAlert(UserID, "Mobile Client")

                        End If

                        reader.Dispose()

                    End Using

                Else

                    Dim TestUserID = ""

                    Using con As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                        con.Open()

                        ' Domains are read with the default one first, because DefaultDomain is
                        ' sorted descending. When the same user name exists in several domains,
                        ' the default domain's account wins.
                        sql += "SELECT * "
                        sql += "FROM [ADDomains] "
                        sql += "ORDER BY DefaultDomain DESC"

                        Dim command As New SqlCommand(sql, con)
                        Dim reader As SqlDataReader
                        reader = command.ExecuteReader()

                        While reader.Read()

                            ' A second connection is opened for each domain because the outer
                            ' reader still holds the first connection open. Without MARS, a
                            ' SqlConnection can run only one active reader.
                            Using cn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                                cn.Open()

                                ' Example: a domain whose NetBIOS name is DOMAINA, with input
                                ' jsmith, gives DOMAINA\jsmith. That value must match
                                ' UserAccounts.UserID exactly.
                                TestUserID = reader("ADDomainNetBIOS").ToString() & "\" & UserID

                                ' sql is reassigned here, not appended to, which discards the
                                ' ADDomains query text and any text from an earlier iteration.
                                sql = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, CultureInfo, AuthAnvilUsername, DuoUserName, SafeNetUserName, SecurIDUserID,RADIUSUserName  "
                                sql += "FROM [UserAccounts] "
                                sql += "WHERE UserID = @UserID "

                                Dim com As New SqlCommand(sql, cn)
                                com.Parameters.AddWithValue("@UserID", TestUserID)

                                Dim SubReader As SqlDataReader
                                SubReader = com.ExecuteReader()
                                If SubReader.HasRows Then
                                    While SubReader.Read()

                                        ' Only the first matching account is authenticated. Later
                                        ' domains are still queried, but their rows are skipped
                                        ' once UserIDFound is set.
                                        If UserIDFound = False Then

                                            ' Set the Session("UserID") as the modified UserID variable so it contains the domain prefix
                                            UserIDFound = True

                                            Session("UserID") = TestUserID
                                            Session("FirstName") = SubReader("FirstName").ToString()
                                            Session("Surname") = SubReader("Surname").ToString()
                                            Session("MobileHomePage") = SubReader("MobileHomePage").ToString()
                                            Session("MobileMaxRecords") = SubReader("MobileMaxRecords").ToString()

                                            Session("AuthAnvilUsername") = SubReader("AuthAnvilUsername").ToString()
                                            Session("DuoUserName") = SubReader("DuoUserName").ToString()
                                            Session("SafeNetUserName") = SubReader("SafeNetUserName").ToString()
                                            Session("SecurIDUserID") = SubReader("SecurIDUserID").ToString()
                                            Session("RADIUSUserName") = SubReader("RADIUSUserName").ToString()

                                            ' Query the Account Policies for this User, and store in Session variables
                                            QueryUserAccountPolicySettings(TestUserID)

                                            Session("UserCultureInfo") = SubReader("CultureInfo").ToString()


                                            Try
                                                ' A wrong password for the first matched domain ends
                                                ' the attempt. Other domains with the same user name
                                                ' are never tried with this password.
                                                If ValidateADAccountViaAPI(TestUserID, Password).ToLower = "false" Then

                                                    AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & TestUserID & "' from the IP Address '" & IPAddress & "' (no domain prefix specified by user). The Password entered was incorrect.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                                                    Session("LoginFailureCount") += 1

                                                    jsonResp.Message = "Incorrect Login Details. Please try again."
                                                    jsonResp.Success = False

                                                    SendFailedLoginAttemptAlert(TestUserID, "Mobile Client")

                                                Else

                                                    ' The cookie carries the prefixed TestUserID, not
                                                    ' the bare name the user typed.
                                                    FormsAuthentication.SetAuthCookie(TestUserID, False)

                                                    jsonResp.Success = True
                                                    jsonResp.Message = "Login Successful"
                                                    jsonResp.ReturnFlag = Session("MobileHomePage")

                                                    AddAuditing("Login Attempt Succeeded", "Successful 'AD Authentication' login for UserID '" & TestUserID & "' from the IP Address '" & IPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                                                End If

                                            Catch ex As Exception

                                                AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & TestUserID & "' from the IP Address '" & IPAddress & "' (no domain prefix specified by user). An exception has occurred with error '" & ex.Message & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                                                jsonResp.Message = "An Error has occurred."

                                                SendFailedLoginAttemptAlert(TestUserID, "Mobile Client")
                                            End Try

                                        End If

                                    End While

                                End If

                                SubReader.Dispose()

                            End Using

                        End While

                        ' UserIDFound stays False only when no configured domain produced a
                        ' matching account. That includes the case where ADDomains is empty and
                        ' the loop never ran.
                        If Not UserIDFound Then

                            ' The bare name, without any domain prefix, is recorded and audited
                            ' because no qualified form of it matched.
                            Session("UserID") = UserID
                            Session("FirstName") = "Unknown"
                            Session("Surname") = "Unknown"

                            AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "' (no domain prefix specified by user). This UserID is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                            Session("LoginFailureCount") += 1
                            jsonResp.Message = "Incorrect Login Details. Please try again."

                            SendFailedLoginAttemptAlert(UserID, "Mobile Client")

                        End If

                        reader.Dispose()

                    End Using


                End If
            End If

        End If


        ' Every path that did not return early ends here. If any failure in this request pushed
        ' the session counter up to the limit, the reply becomes the lockout message.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResp.Success = False
            jsonResp.Message = "Brute Force Lockout."
            Return Json(jsonResp)
        Else
            Return Json(jsonResp)
        End If


    End Function


    ''' <summary>
    ''' Turns a User Principal Name into the stored domain-qualified UserID, or into an error text
    ''' for the caller to show. The UPN is lowercased before lookup. Example: a single match such as
    ''' DOMAINA\jsmith is returned as is. A count of "0" gives the not-found text, and any other
    ''' result, such as "2", gives the duplicate text.
    ''' </summary>
    Function UPNPreCheck(ByVal UserID As String) As String

        ' The initial "True" is always overwritten by one of the branches below.
        Dim ReturnValue = "True"

        Dim LiveUserID As String = ""

        LiveUserID = LCase(UserID)

        Dim ReturnResult = GetUserByUserPrincipalName(LiveUserID)

        ' A backslash marks a real UserID, since a count string never contains one. A single match
        ' whose UserID has no backslash also falls into the Select, where it is reported as a
        ' duplicate.
        If ReturnResult.Contains("\") Then
            ReturnValue = ReturnResult
        Else

            Select Case ReturnResult

                Case "0"
                    ReturnValue = "UserPrincipalName was not found in the database. Please try again."

                Case Else
                    ReturnValue = "Duplicate UserPrincipalNames found. Please contact Administrator."

            End Select

        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Counts UserAccounts rows with the given UPN. Exactly one match returns that row's UserID.
    ''' Otherwise the count itself is returned as text, such as "0" or "3", which UPNPreCheck
    ''' interprets.
    ''' </summary>
    Function GetUserByUserPrincipalName(ByVal UserPrincipalName As String) As String

        Dim sql As String = ""
        Dim returnResult As String = ""
        Dim FoundMatch = 0
        Dim UserID = ""

        ' OleDb needs a provider name, so the SQL Server Native Client provider is prefixed to the
        ' shared connection string.
        Dim myConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        myConnection.Open()

        sql = "SELECT UserID "
        sql += "FROM [UserAccounts] "
        ' OleDb parameters are positional: the ? is bound by order, and the name passed to
        ' AddWithValue plays no part in matching.
        sql += "WHERE (UserPrincipalName = ?)"

        Dim myCommand2 As New OleDb.OleDbCommand(sql, myConnection)
        myCommand2.Parameters.AddWithValue("UserPrincipalName", UserPrincipalName)

        Dim reader2 As OleDb.OleDbDataReader
        reader2 = myCommand2.ExecuteReader()

        If reader2.HasRows Then

            While reader2.Read()

                ' UserID keeps the last row read. It is used only when FoundMatch ends at exactly
                ' 1.
                UserID = reader2("UserID").ToString()
                FoundMatch = FoundMatch + 1

            End While

        End If

        reader2.Dispose()
        myCommand2.Dispose()
        myConnection.Dispose()

        If FoundMatch = 1 Then
            returnResult = UserID
        Else
            returnResult = FoundMatch.ToString()
        End If

        Return returnResult

    End Function


    ''' <summary>
    ''' Asks the site's authentication API to check an AD username and password, and returns the
    ''' API's "success" value as text, normally "True" or "False". Any exception is caught, audited
    ''' and returned as "False". That covers a network error, an error HTTP status, unparseable JSON
    ''' and a missing success field, so callers only ever see accept or reject.
    ''' </summary>
    Public Function ValidateADAccountViaAPI(ByVal UserID As String, ByVal Password As String) As String

        Dim returnResult As String = "False"

        Try

            ' Force the Web Service to use TLS 1.2
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            ' The TLS setting above is process-wide in .NET, so it also applies to later outgoing
            ' connections. TrimEnd removes trailing slashes from SiteURL, so a SiteURL ending in
            ' "/" still yields a single slash before api.
            Dim request = DirectCast(WebRequest.Create(SystemSettings.SiteURL.TrimEnd("/"c) & "/api/authenticate/ActiveDirectory"), HttpWebRequest)

            request.ContentType = "text/json"
            request.Method = "POST"

            Using streamWriter = New StreamWriter(request.GetRequestStream())

                ' The anonymous type's property names become the JSON keys UserID and Password.
                Dim parameters = New With {.UserID = UserID, .Password = Password}

                Dim json As String = New JavaScriptSerializer().Serialize(parameters)

                streamWriter.Write(json)

            End Using

            ' GetResponse throws a WebException for error HTTP statuses, and the Catch below turns
            ' that into "False".
            Dim webresponse = DirectCast(request.GetResponse(), HttpWebResponse)

            Using Reader = New StreamReader(webresponse.GetResponseStream)

                returnResult = Reader.ReadToEnd()

            End Using

            ' A JSON boolean token prints as "True" or "False". If the response has no success
            ' field, SelectToken yields Nothing and ToString throws, which also ends in "False".
            returnResult = Newtonsoft.Json.Linq.JObject.Parse(returnResult).SelectToken("success").ToString

            Return returnResult

        Catch ex As Exception

            AddAuditing("Login Attempt Failed", "Failed 'AD Authentication' login attempt as an exception has occurred. Error = " & ex.Message, 0, 0, ENM_AUDITPRIORITY.NORMAL)
            returnResult = "False"

        End Try

        ' This line is reached only after an exception, because the Try block returns directly on
        ' success.
        Return returnResult

    End Function

    '
    ' POST: /Account/InitiateEmailPinCode
    <HttpPost()>
    Function InitiateEmailPinCode(ByVal UserID As String) As ActionResult

        ' Success starts True and is cleared only for a missing email address, an unknown user or
        ' lockout. A found user with an address therefore gets Success True whether or not
        ' EmailPinCode actually sent mail.
        Dim jsonResp As New JsonResponse
        jsonResp.Success = True
        jsonResp.ReturnFlag = ""

        Dim sql As String = ""
        Dim IPAddress = ""
        Dim UserIDFound As Boolean = False

        If SystemSettings.MaintenanceModeUserID <> "" Then

            Dim jsonRespMaintenanceMode As New JsonResponse
            jsonRespMaintenanceMode.Success = False
            jsonRespMaintenanceMode.Message = "Maintenance Mode Enabled"
            jsonRespMaintenanceMode.ReturnFlag = ""

            Return Json(jsonRespMaintenanceMode)

        End If

        ' A blank ID counts as a failed attempt. No password is involved here, only the ID the PIN
        ' is to be sent for.
        If UserID = "" Then
            Session("LoginFailureCount") += 1
            jsonResp.Success = False
            jsonResp.Message = "UserID cannot be blank."
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                jsonResp.Success = False
                jsonResp.Message = "Brute Force Lockout."
                Return Json(jsonResp)
            Else
                Return Json(jsonResp)
            End If
        Else

            IPAddress = GetIPAddress()

            ' Test to see if Secondary Authentication is enabled for transition from Stand-Alone to Forms Based Authentication. If it is, then we need to assume the User ID requires the Domain Prefix
            If SystemSettings.FormsBasedAuthentication = "True" Or UserID.IndexOf("\") <> -1 Then

                ' With forms-based authentication on, or a backslash already in the ID, the input
                ' is used as the full UserID and no domain search is done.
                Using con As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                    con.Open()

                    sql += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, TempPinCodeEmailAddress, CultureInfo "
                    sql += "FROM [UserAccounts] "
                    sql += "WHERE UserID = @UserID "

                    Dim command As New SqlCommand(sql, con)
                    command.Parameters.AddWithValue("@UserID", UserID)

                    Dim reader As SqlDataReader
                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()

                            ' Set the Session("UserID") as the modified UserID variable so it contains the domain prefix
                            Session("UserID") = UserID
                            Session("FirstName") = reader("FirstName").ToString()
                            Session("Surname") = reader("Surname").ToString()
                            Session("MobileHomePage") = reader("MobileHomePage").ToString()
                            Session("MobileMaxRecords") = reader("MobileMaxRecords").ToString()

                            ' Query the Account Policies for this User, and store in Session variables
                            QueryUserAccountPolicySettings(UserID)

                            Session("UserCultureInfo") = reader("CultureInfo").ToString()

                            ' The stored address is AES-decrypted after CheckNullByte, then passed
                            ' through ExtractPasswordValue along with the row's identity. An empty
                            ' result means no PIN email address is available.
                            Dim TempPinCodeEmailAddress = ExtractPasswordValue("UserAccounts", "UserID", UserID, "TempPinCodeEmailAddress", Crypto.AES_Decrypt(CheckNullByte(reader("TempPinCodeEmailAddress"))))

                            If TempPinCodeEmailAddress = "" Then

                                jsonResp.Success = False
                                jsonResp.Message = "Incorrect Login Details. Please try again."

                            Else

                                ' EmailPinCode reads Session("UserID"), so it must run after
                                ' Session("UserID") is set above. The new PIN is stored against
                                ' that ID.
                                EmailPinCode(TempPinCodeEmailAddress, IPAddress)

                            End If

                        End While

                    Else ' if No Rows - then the UserID was not found in the database

                        ' An unknown ID is audited and alerted, and the client gets the same
                        ' message as for a missing address. The failure counter is not changed on
                        ' this path.
                        Session("UserID") = UserID
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        AddAuditing("Login Attempt Failed", "Failed 'Email Temporary Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                        SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                        jsonResp.Success = False
                        jsonResp.Message = "Incorrect Login Details. Please try again."

                    End If

                    reader.Dispose()

                End Using

            Else

                Dim TestUserID = ""

                Using con As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                    con.Open()

                    sql += "SELECT * "
                    sql += "FROM [ADDomains] "
                    sql += "ORDER BY DefaultDomain DESC"

                    Dim command As New SqlCommand(sql, con)
                    Dim reader As SqlDataReader
                    reader = command.ExecuteReader()

                    While reader.Read()

                        ' A separate connection per candidate keeps the outer ADDomains reader
                        ' usable while each lookup runs.
                        Using cn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                            cn.Open()

                            TestUserID = reader("ADDomainNetBIOS").ToString() & "\" & UserID

                            sql = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, TempPinCodeEmailAddress, CultureInfo "
                            sql += "FROM [UserAccounts] "
                            sql += "WHERE UserID = @UserID "

                            Dim com As New SqlCommand(sql, cn)
                            com.Parameters.AddWithValue("@UserID", TestUserID)

                            Dim SubReader As SqlDataReader
                            SubReader = com.ExecuteReader()
                            If SubReader.HasRows Then
                                While SubReader.Read()

                                    If UserIDFound = False Then

                                        UserIDFound = True

                                        ' Set the Session("UserID") as the modified UserID variable so it contains the domain prefix
                                        Session("UserID") = TestUserID
                                        Session("FirstName") = SubReader("FirstName").ToString()
                                        Session("Surname") = SubReader("Surname").ToString()
                                        Session("MobileHomePage") = SubReader("MobileHomePage").ToString()
                                        Session("MobileMaxRecords") = SubReader("MobileMaxRecords").ToString()

                                        ' Query the Account Policies for this User, and store in Session variables
                                        QueryUserAccountPolicySettings(TestUserID)

                                        Session("UserCultureInfo") = SubReader("CultureInfo").ToString()

                                        Dim TempPinCodeEmailAddress = ExtractPasswordValue("UserAccounts", "UserID", TestUserID, "TempPinCodeEmailAddress", Crypto.AES_Decrypt(CheckNullByte(SubReader("TempPinCodeEmailAddress"))))

                                        If TempPinCodeEmailAddress = "" Then

                                            jsonResp.Success = False
                                            jsonResp.Message = "Incorrect Login Details. Please try again."

                                        Else

                                            EmailPinCode(TempPinCodeEmailAddress, IPAddress)

                                        End If

                                    End If

                                End While

                            End If

                            SubReader.Dispose()

                        End Using

                    End While

                    ' No configured domain had a matching account, so the bare input is recorded
                    ' and audited.
                    If UserIDFound = False Then

                        Session("UserID") = UserID
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"

                        jsonResp.Success = False
                        AddAuditing("Login Attempt Failed", "Failed 'Email Temporary Pin' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                        jsonResp.Message = "Incorrect Login Details. Please try again."
                        SendFailedLoginAttemptAlert(UserID, "Mobile Client")

                    End If

                    reader.Dispose()

                End Using

            End If

            ' The lockout check runs after the lookup and any email. It uses the session's counter
            ' from this request and earlier ones.
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                jsonResp.Success = False
                jsonResp.Message = "Brute Force Lockout."
                Return Json(jsonResp)
            Else
                Return Json(jsonResp)
            End If

        End If

    End Function

    ''' <summary>
    ''' Generates a temporary PIN, stores it in Session with the current Session("UserID"), and
    ''' mails it to the given address. With no mail server configured, it returns before generating
    ''' anything, leaving any earlier Session PIN untouched.
    ''' </summary>
    Sub EmailPinCode(ByVal TempPinCodeEmailAddress As String, ByVal UserIPAddress As String)

        Dim TemporaryPinCode = ""

        If SystemSettings.MailServer = "" Then
            Exit Sub
        End If

        ' Both length bounds are TempPinCodeLength, so the PIN always has exactly that length. The
        ' remaining RandomPassword arguments are positional options defined by that generator.
        TemporaryPinCode = RandomPassword.Generate(True, False, SystemSettings.TempPinCodeLength, SystemSettings.TempPinCodeLength, False, False, True, False, False, False, "", False, "", 0, 0, "P", "D")

        Session("TemporaryPinCode") = TemporaryPinCode
        ' The PIN is stored together with the ID it was issued for.
        Session("TemporaryPinCodeUserID") = Session("UserID")

        Dim MailClient = New SmtpClient()

        ' Timeout is in milliseconds: 300000 is five minutes for the synchronous Send below.
        MailClient.Timeout = 300000

        MailClient.Host = SystemSettings.MailServer
        MailClient.Port = SystemSettings.MailServerPort

        If SystemSettings.MailTLS = True Then
            MailClient.EnableSsl = True
        End If

        ' Explicit SMTP credentials are used only when MB_SendViaMB is the string "True".
        ' Otherwise SmtpClient's default credential handling applies.
        If SystemSettings.MB_SendViaMB = "True" Then

            MailClient.UseDefaultCredentials = False

            ' Apply Domain Name to Username if entered
            If SystemSettings.MB_DomainName <> "" Then
                ' Example: MB_DomainName DOMAINA and MB_UserName svcmail give the account
                ' DOMAINA\svcmail.
                MailClient.Credentials = New NetworkCredential(SystemSettings.MB_DomainName + "\" + SystemSettings.MB_UserName, SystemSettings.MB_Password)
            Else
                MailClient.Credentials = New NetworkCredential(SystemSettings.MB_UserName, SystemSettings.MB_Password)
            End If

        End If

        MailClient.DeliveryMethod = SmtpDeliveryMethod.Network


        Dim MailMsg As New MailMessage()
        MailMsg.To.Clear()
        MailMsg.IsBodyHtml = True

        ' The PIN appears both in the subject and in the HTML body.
        MailMsg.Subject = "Passwordstate Temporary Pin Code - " & Session("TemporaryPinCode")

        Dim Body = "<span style=""font-family: 'verdana','sans-serif'; font-size: 1em;"">A Temporary Pin Code authentication request has been made using your Passwordstate account, from the IP Address of " & UserIPAddress & ". "
        Body += "If you believe this is in error, please ask your Passwordstate Security Administrators to investigate.<br><br>"
        Body += "Please authenticate using the following details:<br><br>"

        Body += "Temporary Pin Code: <strong>" & Session("TemporaryPinCode") & "</strong><br>"

        ' Only the plural changes: a value of 1 gives "1 minute", and any other value, such as 5,
        ' gives "5 minutes".
        If SystemSettings.TempPinCodeExpires = 1 Then
            Body += "Pin Code Expires In: <strong>" & SystemSettings.TempPinCodeExpires.ToString & " minute</strong> (from the time this email was originally sent).<br><br>"
        Else
            Body += "Pin Code Expires In: <strong>" & SystemSettings.TempPinCodeExpires.ToString & " minutes</strong> (from the time this email was originally sent).<br><br>"
        End If

        Body += "Passwordstate " & SystemSettings.Version & " -  Secure Password Management.<br>"

        Body += "<a href='" & SystemSettings.SiteURL & "'>" & SystemSettings.SiteURL & "</a>"

        Body += "</span>"

        ' MailAddress throws FormatException for an invalid sender or recipient. Nothing here
        ' catches it, so it propagates out of EmailPinCode and the calling action.
        MailMsg.From = New MailAddress(SystemSettings.MB_SMTPAddress)
        MailMsg.[To].Add(New MailAddress(TempPinCodeEmailAddress))
        MailMsg.Body = Body
        MailClient.Send(MailMsg)
        ' The message and client are disposed only after Send has completed.
        MailMsg.Dispose()
        MailClient.Dispose()

    End Sub

End Class
