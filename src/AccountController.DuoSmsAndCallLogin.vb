Imports System.Web.Mvc
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Net
Imports System.Xml.Serialization
Imports System.Web
Imports System.Web.Security
Imports System.Web.Configuration
Imports System.Net.Security

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

#Region "Duo Login"

    ''' <summary>
    ''' Verifies a Duo passcode for a Duo username and, on success, issues the forms authentication
    ''' cookie and returns the user's MobileHomePage in ReturnFlag. It runs in this order: the
    ''' maintenance and lockout gates, loading the Duo keys, input checks, the account lookup, then
    ''' three Duo calls: preauth, auth with the passcode, and auth_status. Every failure path that
    ''' adds to LoginFailureCount ends at the shared lockout check, which can replace the message.
    ''' </summary>
    <System.Web.Mvc.HttpPost()>
    Function LoginDuoSMS(Username As String, Passcode As String) As ActionResult
        ' This default failure message is what reaches the client when preauth returns no "result"
        ' key or auth returns no "txid", because those branches set nothing and leave the counter
        ' alone.
        Dim JsonData As JsonResponse

        JsonData = New JsonResponse()
        JsonData.Success = False
        JsonData.Message = "Duo Username Not Known."
        JsonData.ReturnFlag = ""

        'If Maintenance Mode Enabled, return null user account with warning message
        If SystemSettings.MaintenanceModeUserID <> "" Then
            JsonData = New JsonResponse()
            JsonData.Success = False
            ' Set HTML encoded message
            JsonData.Message = "Maintenance Mode Enabled"
            JsonData.ReturnFlag = ""
            Return Json(JsonData)
        End If

        ' Refuse further attempts once the Brute Force lockout has been reached
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            JsonData.Success = False
            JsonData.Message = "Brute Force Lockout."
            Return Json(JsonData)
        End If

        ' Cleared on every attempt so that LoginDuoCall, which polls with this txid, sees an empty
        ' value until this method stores one from an allowed auth_status.
        Session("txid") = ""

        Dim IPAddress As String = ""
        Dim SQLQuery As String = ""
        Dim DuoIntegrationKey As String = ""
        Dim DuoSecretKey As String = ""
        Dim DuoAPIHostName As String = ""

        ' The Duo keys are stored encrypted in SystemSettings. Each column is passed through
        ' CheckNullByte and then AES_Decrypt. If there are several rows, the last one read wins.
        ' If there are none, all three stay empty and the host check below returns.
        Using dbConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            dbConnection.Open()

            SQLQuery = "SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM [SystemSettings]"
            Dim Command As New OleDb.OleDbCommand(SQLQuery, dbConnection)
            Dim Reader As OleDb.OleDbDataReader = Command.ExecuteReader()
            If Reader.HasRows Then
                While Reader.Read()
                    DuoIntegrationKey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(Reader("DuoIntegrationKey")))
                    DuoSecretKey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(Reader("DuoSecretKey")))
                    DuoAPIHostName = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(Reader("DuoAPIHostName")))
                End While
            End If

            Reader.Dispose()
            Command.Dispose()

        End Using

        ' Checked before the inputs are validated, so a missing host never counts as a failed
        ' login.
        If DuoAPIHostName = "" Then
            ' Tell user Duo API Host not specified
            JsonData.Success = False
            JsonData.Message = "Duo API Host not specified."
            Return Json(JsonData)
        End If

        'If Login False, increment Failed Login counter, and lock them out if required.
        If Username = "" Then
            ' A blank field counts as a failed attempt. For example, with MobileBrutForceAttempts
            ' = 3 and two earlier failures, the count becomes 3 and the lockout message replaces
            ' "Username cannot be blank.".
            Session("LoginFailureCount") += 1
            JsonData.Success = False
            JsonData.Message = "Username cannot be blank."

            ' Set Brute Force lockout message
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                JsonData.Success = False
                JsonData.Message = "Brute Force Lockout."
                Return Json(JsonData)
            End If

            Return Json(JsonData)
        ElseIf Passcode = "" Then
            Session("LoginFailureCount") += 1
            JsonData.Success = False
            JsonData.Message = "Passcode cannot be blank."

            ' Set Brute Force lockout message
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                JsonData.Success = False
                JsonData.Message = "Brute Force Lockout."
                Return Json(JsonData)
            End If

            Return Json(JsonData)
        End If

        ' Used only in the audit text. The Duo calls below read the address again through their
        ' own call.
        IPAddress = Common.GetIPAddress()

        Using dbConnection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            dbConnection.Open()
            Dim Command As New SqlClient.SqlCommand(SQLQuery, dbConnection)

            ' Check the UserAccounts table to get the information specific to this user
            SQLQuery = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, DuoUserName, CultureInfo "
            SQLQuery &= "FROM [UserAccounts] "
            SQLQuery &= "WHERE (DuoUserName = @DuoUserName)"
            ' The lookup is parameterised on DuoUserName. If several accounts match, the Session
            ' values come from the last row, and QueryUserAccountPolicySettings runs once for each
            ' row.
            Dim Command2 As New SqlClient.SqlCommand(SQLQuery, dbConnection)

            Command2.Parameters.AddWithValue("@DuoUserName", Username)
            Dim Reader2 As SqlClient.SqlDataReader = Command2.ExecuteReader()
            If Reader2.HasRows = True Then
                While Reader2.Read()

                    Session("UserID") = Reader2("UserID").ToString
                    Session("FirstName") = Reader2("FirstName").ToString
                    Session("Surname") = Reader2("Surname").ToString
                    Session("MobileHomePage") = Reader2("MobileHomePage").ToString
                    Session("MobileMaxRecords") = Reader2("MobileMaxRecords").ToString

                    ' Called with the UserID just stored, so the policy lookup uses the matched
                    ' account, not the Duo username.
                    QueryUserAccountPolicySettings(Session("UserID"))

                    Session("DuoUserName") = Reader2("DuoUserName").ToString
                    Session("UserCultureInfo") = Reader2("CultureInfo").ToString

                End While

                ' The client is built from the decrypted keys. duo_params carries username and
                ' ipaddr into preauth and is reused for auth, so the auth call sends the same two
                ' values plus the factor fields added below.
                Dim duoClient As New Duo.DuoApi(DuoIntegrationKey, DuoSecretKey, DuoAPIHostName)
                Dim duo_params As New Dictionary(Of String, String)()
                duo_params("username") = Username
                Dim DuoIPAddress = Common.GetIPAddress()
                duo_params("ipaddr") = DuoIPAddress

                Dim duo_result = duoClient.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", duo_params)


                ' Only "auth" or "allow" goes on to check the passcode. Any other preauth result
                ' takes the failure branch further down.
                If duo_result.ContainsKey("result") Then

                    ' If "allow" don't even need 2FA
                    ' If Username was OK, result will be auth or allow.
                    If duo_result("result").ToString.ToLower = "auth" Or duo_result("result").ToString.ToLower = "allow" Then

                        ' With async set to 1, the auth call returns a txid instead of the final
                        ' outcome, so the outcome is then read from auth_status using that txid.
                        duo_params("factor") = "passcode"
                        duo_params("async") = "1"
                        duo_params("passcode") = Passcode

                        Dim duo_result2 = duoClient.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", duo_params)

                        If duo_result2.ContainsKey("txid") Then
                            Dim duo_params2 As New Dictionary(Of String, String)()
                            duo_params2("txid") = duo_result2("txid").ToString()
                            duo_params2("ipaddr") = DuoIPAddress

                            Dim duo_result3 = duoClient.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", duo_params2)
                            If duo_result3.ContainsKey("result") Then
                                ' Only an auth_status result of "allow" logs the user in. The txid
                                ' is kept in Session only here, which is the value LoginDuoCall
                                ' later polls.
                                If duo_result3("result").ToString.ToLower = "allow" Then
                                    Session("txid") = duo_result2("txid").ToString
                                    ' Set the Authentication Cookie and redirect
                                    FormsAuthentication.SetAuthCookie(Session("UserID"), False)

                                    JsonData.Success = True
                                    JsonData.ReturnFlag = Session("MobileHomePage")
                                    JsonData.Message = "Login Successful"

                                Else
                                    ' On failure, Session("UserID") is overwritten with the
                                    ' entered Duo username and the names are set to "Unknown". The
                                    ' audit text below therefore records the Duo username, not the
                                    ' account's UserID.
                                    Session("LoginFailureCount") += 1
                                    Session("UserID") = Username
                                    Session("FirstName") = "Unknown"
                                    Session("Surname") = "Unknown"
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'Duo SMS Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
                                    JsonData.Message = "Incorrect Login Details. Please try again."
                                End If
                            Else
                                Session("LoginFailureCount") += 1
                                Session("UserID") = Username
                                Session("FirstName") = "Unknown"
                                Session("Surname") = "Unknown"
                                Common.AddAuditing("Login Attempt Failed", "Failed 'Duo SMS Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
                                JsonData.Message = "Incorrect Login Details. Please try again."
                            End If
                        End If
                    Else
                        Session("LoginFailureCount") += 1
                        Session("UserID") = Username
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        Common.AddAuditing("Login Attempt Failed", "Failed 'Duo SMS Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                        Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
                        JsonData.Message = "Incorrect Login Details. Please try again."
                    End If

                End If
            Else
                ' Reached when no account has this DuoUserName. Unlike the Duo rejections, the
                ' audit text says the username is not recorded in the database.
                Session("LoginFailureCount") += 1
                Session("UserID") = Username
                Session("FirstName") = "Unknown"
                Session("Surname") = "Unknown"
                Common.AddAuditing("Login Attempt Failed", "Failed 'Duo SMS Authentication' login attempt for Username '" & Username & "' from the IP Address '" & IPAddress & "'. This Duo Username is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                JsonData.Message = "Incorrect Login Details. Please try again."
                Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
            End If

            Reader2.Dispose()
        End Using

        ' Set Brute Force lockout message
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            ' Runs after every path through the lookup. A success leaves the counter unchanged, so
            ' it only fires once failures reach MobileBrutForceAttempts.
            JsonData.Success = False
            JsonData.Message = "Brute Force Lockout."
            Return Json(JsonData)
        End If

        Return Json(JsonData)
    End Function

    ''' <summary>
    ''' Polls Duo's auth_status for the txid that LoginDuoSMS left in Session, and is meant to be
    ''' called repeatedly while the result is "waiting". It takes no arguments: the identity and
    ''' home page come entirely from Session("UserID") and Session("MobileHomePage") set earlier.
    ''' </summary>
    <System.Web.Mvc.HttpPost()>
    Function LoginDuoCall() As ActionResult
        Dim JsonData As JsonResponse

        JsonData = New JsonResponse()
        JsonData.Success = False
        JsonData.Message = "Dou Authentication Failed."
        JsonData.ReturnFlag = ""

        ' Refuse further attempts once the Brute Force lockout has been reached
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            JsonData.Success = False
            JsonData.Message = "Brute Force Lockout."
            Return Json(JsonData)
        End If

        Dim SQLQuery As String = ""
        Dim IPAddress As String = ""
        Dim DuoIntegrationKey As String = ""
        Dim DuoSecretKey As String = ""
        Dim DuoAPIHostName As String = ""

        ' Loads the Duo keys the same way as LoginDuoSMS, but with no empty-host check before the
        ' client is built.
        Using dbConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            dbConnection.Open()

            SQLQuery = "SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM [SystemSettings]"
            Dim Command As New OleDb.OleDbCommand(SQLQuery, dbConnection)
            Dim Reader As OleDb.OleDbDataReader = Command.ExecuteReader()
            If Reader.HasRows Then
                While Reader.Read()
                    DuoIntegrationKey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(Reader("DuoIntegrationKey")))
                    DuoSecretKey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(Reader("DuoSecretKey")))
                    DuoAPIHostName = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(Reader("DuoAPIHostName")))
                End While
            End If

            Reader.Dispose()
            Command.Dispose()

        End Using

        IPAddress = Common.GetIPAddress()

        Dim duoClient As New Duo.DuoApi(DuoIntegrationKey, DuoSecretKey, DuoAPIHostName)
        Dim duo_params As New Dictionary(Of String, String)()
        ' The stored txid is read here. A new LoginDuoSMS attempt clears it, so polling stops
        ' matching the old transaction.
        duo_params("txid") = Session("txid")
        Dim DuoIPAddress = Common.GetIPAddress()
        duo_params("ipaddr") = DuoIPAddress


        ' An empty txid returns a failure message without calling Duo or touching
        ' LoginFailureCount.
        If Session("txid") = "" Then
            JsonData.Message = "Phone call not connected yet"
        Else
            Dim duo_result = duoClient.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", duo_params)

            If duo_result.ContainsKey("result") Then
                ' "waiting" leaves the counter alone. "deny" adds one and raises the audit and
                ' alert. "allow" sets the cookie. Any other result, or a missing "result" key,
                ' keeps the default failure message.
                Select Case duo_result("result").ToString.ToLower
                    Case Is = "waiting"
                        JsonData.Message = "Waiting for Phone Call to be Accepted"
                    Case Is = "deny"
                        ' Unlike the SMS path, Session("UserID") is kept here, so the audit and
                        ' alert name the account's UserID.
                        Session("LoginFailureCount") += 1
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        JsonData.Message = "Connecting user's phone failed"
                        Common.AddAuditing("Login Attempt Failed", "Failed 'Connecting user's phone' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                        Common.SendFailedLoginAttemptAlert(Session("UserID"), "Duo Phone Call Authentication")
                    Case Is = "allow"
                        ' Set the Authentication Cookie and redirect
                        FormsAuthentication.SetAuthCookie(Session("UserID"), False)

                        JsonData.Success = True
                        JsonData.Message = "Login Successful"
                        JsonData.ReturnFlag = Session("MobileHomePage")
                        Common.AddAuditing("Login Attempt Succeeded", "Successful 'Duo Phone Call' login for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                End Select
            End If

        End If

        ' Set Brute Force lockout message
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            ' The same final check as LoginDuoSMS. Only the "deny" case can have pushed the count
            ' up during this call.
            JsonData.Success = False
            JsonData.Message = "Brute Force Lockout."
            Return Json(JsonData)
        End If

        Return Json(JsonData)

    End Function


#End Region


End Class
