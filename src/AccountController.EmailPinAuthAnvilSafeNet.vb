Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Net
Imports System.Configuration
Imports System.Web.Mvc
Imports System.Web.Security
Imports CRYPTOCard

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

#Region "Login Functions"

#Region "Log On Utility"

    ''' <summary>
    ''' Compares the submitted PIN with Session("TemporaryPinCode"), which is stored elsewhere, and
    ''' also needs Session("TemporaryPinCodeUserID") to equal Session("UserID"). The UserID argument
    ''' is checked only for blank and used in the audit and alert text; it takes no part in the
    ''' match.
    ''' </summary>
    <HttpPost>
    Function LoginTempPinCode(UserID As String, PinNumber As String) As ActionResult
        ' Starts as Success with no message. Every path below sets both Success and Message before
        ' it returns.
        Dim jsonResponse As New JsonResponse
        jsonResponse.Success = True
        jsonResponse.ReturnFlag = ""

        ' Maintenance mode returns a new response before the lockout check and leaves the counter
        ' unchanged.
        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim jsonErrResponse As New JsonResponse
            jsonErrResponse.Success = False
            jsonErrResponse.Message = "Maintenance Mode Enabled"
            jsonErrResponse.ReturnFlag = ""
            Return Json(jsonErrResponse)
        End If

        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        Dim IPAddress As String = ""

        If UserID = "" Then
            Session("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "UserID cannot be blank."

            ' The entry guard has already returned for any count at or above the limit, and this
            ' path adds exactly one, so the equality test catches the same case as >=. For
            ' example, with a limit of 3, a count going from 2 to 3 shows "Brute Force Lockout.".
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        ElseIf PinNumber = "" Then
            Session("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "Pin Code cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        Else
            IPAddress = Common.GetIPAddress()

            ' Both conditions must hold. A wrong PIN leaves the stored PIN in place, so repeated
            ' guesses are limited only by LoginFailureCount.
            If Session("TemporaryPinCode") = PinNumber And Session("TemporaryPinCodeUserID") = Session("UserID") Then
                FormsAuthentication.SetAuthCookie(Session("UserID"), False)

                ' Clearing the PIN after success means a second call with the same PIN fails. A
                ' blank PinNumber is rejected earlier, so an emptied PIN can never match.
                Session("TemporaryPinCode") = String.Empty

                jsonResponse.Success = True
                jsonResponse.Message = "Login Successful"
                jsonResponse.ReturnFlag = Session("MobileHomePage")

                Common.AddAuditing("Login Attempt Succeeded", "Successful 'Email Temporary Pin' login for UserID '\" + UserID + "' from the IP Address '" + IPAddress + "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
            Else
                Common.AddAuditing("Login Attempt Failed", "Failed 'Email Temporary Pin' login attempt for UserID '" + UserID + "' from the IP Address '" + IPAddress + "'. The Pin Number entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                jsonResponse.Message = "Incorrect Login Details. Please try again."
                jsonResponse.Success = False
                Session("LoginFailureCount") += 1

                Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")
            End If

            ' Runs after either outcome. A success adds nothing to the count, so this only fires
            ' after a failed match.
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        End If
    End Function

    ''' <summary>
    ''' Empties the stored PIN so LoginTempPinCode can no longer match it, for the reason given at
    ''' the success branch.
    ''' </summary>
    <HttpPost>
    Sub ClearTempPinCode()
        Session("TemporaryPinCode") = String.Empty
    End Sub

    ''' <summary>
    ''' Finds the account by AuthAnvilUsername, then checks that the AuthAnvil URL answers a plain
    ''' HTTP request. Only then does it call the SOAP TokenValidator's Authenticate with the token
    ''' type and site ID from SystemSettings. A true result issues the forms cookie.
    ''' </summary>
    <HttpPost>
    Function LoginAuthAnvil(Username As String, Passcode As String) As ActionResult
        Dim jsonResponse As New JsonResponse
        jsonResponse.Success = False
        jsonResponse.Message = "Username or Passcode is invalid."
        jsonResponse.ReturnFlag = ""

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim jsonErrResponse As New JsonResponse
            jsonErrResponse.Success = False
            jsonErrResponse.Message = "Maintenance Mode Enabled"
            jsonErrResponse.ReturnFlag = ""
            Return Json(jsonErrResponse)
        End If

        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        Dim sql As String = ""
        Dim IPAddress As String = ""

        ' A missing URL is checked before the input fields and does not count as a failed attempt.
        If SystemSettings.AuthAnvilURL = "" Then
            jsonResponse.Success = False
            jsonResponse.Message = "AuthAnvil URL not specified."

            Return Json(jsonResponse)

        ElseIf Username = "" Then
            Session("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "Username cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        ElseIf Passcode = "" Then
            Session("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "Passcode cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        Else
            IPAddress = Common.GetIPAddress()

            Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                sqlConnection1.Open()
                Dim reader As SqlDataReader
                Dim command As New SqlCommand(sql, sqlConnection1)

                ' Parameterised on AuthAnvilUsername. Every matching row repeats the Session fill
                ' and the whole AuthAnvil round trip.
                sql += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, AuthAnvilUsername, CultureInfo "
                sql += "FROM [UserAccounts] "
                sql += "WHERE AuthAnvilUsername = @AuthAnvilUsername "

                command = New SqlCommand(sql, sqlConnection1)
                command.Parameters.AddWithValue("@AuthAnvilUsername", Username)
                reader = command.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        Session("UserID") = reader("UserID").ToString()
                        Session("FirstName") = reader("FirstName").ToString()
                        Session("Surname") = reader("Surname").ToString()
                        Session("MobileHomePage") = reader("MobileHomePage").ToString()
                        Session("MobileMaxRecords") = reader("MobileMaxRecords").ToString()

                        QueryUserAccountPolicySettings(Session("UserID"))

                        Session("AuthAnvilUsername") = reader("AuthAnvilUsername").ToString()
                        Session("UserCultureInfo") = reader("CultureInfo").ToString()

                        ' BasicHttpSecurityMode.Transport makes WCF require an https address, so
                        ' AuthAnvilURL must use that scheme for the client to be created.
                        Dim endpointAddress As New EndpointAddress(New Uri(SystemSettings.AuthAnvilURL))

                        Dim basicHTTP As New BasicHttpBinding()

                        basicHTTP.Security.Mode = BasicHttpSecurityMode.Transport

                        Dim wsdlCall As String = SystemSettings.AuthAnvilURL
                        ' A GET to the same URL serves as the availability probe. GetResponse
                        ' throws a WebException for 4xx and 5xx statuses, so only other non-OK
                        ' statuses reach the "Server Unavailable" branch.
                        Dim request As HttpWebRequest = WebRequest.Create(wsdlCall)
                        Dim response As HttpWebResponse = request.GetResponse()

                        If response.StatusCode = HttpStatusCode.OK Then
                            Dim client As AuthAnvil.TokenValidatorSoapClient = New AuthAnvil.TokenValidatorSoapClient(basicHTTP, endpointAddress)

                            ' ListenUri is pointed at the same address used for the endpoint.
                            client.Endpoint.ListenUri = endpointAddress.Uri

                            Dim isAuthenticated As Boolean = client.Authenticate(Username, Passcode, SystemSettings.AuthAnvilTokenType, SystemSettings.AuthAnvilSiteID)

                            If isAuthenticated Then
                                FormsAuthentication.SetAuthCookie(Session("UserID"), False)

                                jsonResponse.Success = True
                                jsonResponse.Message = "Login Successful"
                                jsonResponse.ReturnFlag = Session("MobileHomePage")

                                Common.AddAuditing("Login Attempt Succeeded", "Successful 'AuthAnvil' login for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                            Else
                                ' A rejected passcode is audited against the account's UserID and
                                ' adds one to LoginFailureCount.
                                Common.AddAuditing("Login Attempt Failed", "Failed 'AuthAnvil' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. The AuthAnvil Username or Passcode entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                jsonResponse.Message = "Incorrect Login Details. Please try again."
                                Session("LoginFailureCount") += 1

                                Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")
                            End If
                        Else
                            ' Returns from inside the row loop and the Using block without
                            ' changing the counter.
                            jsonResponse.Success = False
                            jsonResponse.Message = "AuthAnvil Server Unavailable."

                            Return Json(jsonResponse)
                        End If
                    End While
                Else
                    ' For an unknown username, Session("UserID") takes the entered name and the
                    ' names become "Unknown". LoginFailureCount is not changed on this path.
                    Session("UserID") = Username
                    Session("FirstName") = "Unknown"
                    Session("Surname") = "Unknown"

                    Common.AddAuditing("Login Attempt Failed", "Failed 'AuthAnvil' login attempt for Username '" + Username + "' from the IP Address '" + IPAddress + "'. This Username is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                    jsonResponse.Message = "Incorrect Login Details. Please try again."

                    Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
                End If

                reader.Dispose()
            End Using

            ' Each matching row can add one failure, so the count may pass the limit without
            ' equalling it. The entry guard on the next call still rejects it.
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        End If
    End Function

    ''' <summary>
    ''' Finds the account by SafeNetUsername, then picks a live authentication server, primary first
    ''' and failover second. It then calls BSIDAPI.Authenticate and maps its integer result. Only
    ''' code 1 logs in. The m_challenge and m_state members are passed to every call, and they are
    ''' cleared only on codes 0, 2, 7, 8 and 1.
    ''' </summary>
    <HttpPost>
    Function LoginSafeNet(Username As String, Passcode As String) As ActionResult
        Dim jsonResponse As New JsonResponse
        jsonResponse.Success = False
        jsonResponse.Message = "Username or Passcode is invalid."
        jsonResponse.ReturnFlag = ""

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim jsonErrResponse As New JsonResponse
            jsonErrResponse.Success = False
            jsonErrResponse.Message = "Maintenance Mode Enabled"
            jsonErrResponse.ReturnFlag = ""
            Return Json(jsonErrResponse)
        End If

        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        Dim sql As String = ""
        Dim IPAddress As String = ""

        If Username = "" Then
            Session("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "Username cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        ElseIf Passcode = "" Then
            Session("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "Passcode cannot be blank."

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        Else
            IPAddress = Common.GetIPAddress()

            Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                sqlConnection1.Open()
                Dim reader As SqlDataReader
                Dim command As New SqlCommand(sql, sqlConnection1)

                ' Parameterised on SafeNetUsername. If several rows match, the server check and
                ' Authenticate run once for each row.
                sql += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, SafeNetUsername, CultureInfo "
                sql += "FROM [UserAccounts] "
                sql += "WHERE SafeNetUsername = @SafeNetUsername "

                command = New SqlCommand(sql, sqlConnection1)
                command.Parameters.AddWithValue("@SafeNetUsername", Username)
                reader = command.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        Session("UserID") = reader("UserID").ToString()
                        Session("FirstName") = reader("FirstName").ToString()
                        Session("Surname") = reader("Surname").ToString()
                        Session("MobileHomePage") = reader("MobileHomePage").ToString()
                        Session("MobileMaxRecords") = reader("MobileMaxRecords").ToString()

                        QueryUserAccountPolicySettings(Session("UserID"))

                        Session("SafeNetUsername") = reader("SafeNetUsername").ToString()
                        Session("UserCultureInfo") = reader("CultureInfo").ToString()

                        ' The default instance is used when the primary server is alive. When only
                        ' the failover is alive, it is replaced by an instance built with
                        ' "ServiceURL2".
                        Dim cryptoAPI As New BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI")
                        Dim ValidateAgainstAuthServer As Boolean = False

                        ' If neither server is alive, the attempt is audited and alerted, but
                        ' Authenticate is not called and LoginFailureCount stays as it was.
                        If PrimaryAuthServerAlive() = False Then
                            If FailOverAuthServerAlive() = False Then
                                Common.AddAuditing("Login Attempt Failed", "Failed 'SafeNet' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = 'SafeNet Server appears to be Unavailable'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                jsonResponse.Message = "SafeNet Server appears to be Unavailable."

                                Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")
                            Else
                                ValidateAgainstAuthServer = True
                                cryptoAPI = New BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI", "ServiceURL2")
                            End If
                        Else
                            ValidateAgainstAuthServer = True
                        End If

                        If ValidateAgainstAuthServer Then
                            Dim result As Integer = cryptoAPI.Authenticate(Username, String.Empty, String.Empty, Passcode, m_challenge, m_state)

                            ' Codes 0, 2, 7 and 8 count as a wrong passcode and add one to the
                            ' counter. Codes 3, 4 and 6 report a required PIN or password change
                            ' without counting. Code 5 asks for the next passcode. Any other code
                            ' is reported as unknown.
                            Select Case result
                                Case 0, 2, 7, 8
                                    m_state = String.Empty
                                    m_challenge = String.Empty

                                    ' The audit is written before Session("UserID") is
                                    ' overwritten, so the log names the account's UserID rather
                                    ' than the entered username.
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'SafeNet' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = 'Check UserName and Passcode'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    Session("UserID") = Username
                                    Session("FirstName") = "Unknown"
                                    Session("Surname") = "Unknown"
                                    jsonResponse.Message = "Incorrect Login Details. Please try again."
                                    Session("LoginFailureCount") += 1
                                Case 1
                                    m_state = String.Empty
                                    m_challenge = String.Empty

                                    FormsAuthentication.SetAuthCookie(Session("UserID"), False)

                                    jsonResponse.Success = True
                                    jsonResponse.Message = "Login Successful"
                                    jsonResponse.ReturnFlag = Session("MobileHomePage")

                                    Common.AddAuditing("Login Attempt Succeeded", "Successful 'SafeNet' login for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                Case 3
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'SafeNet' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = 'A new PIN needs to be allocated'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    Session("UserID") = Username
                                    Session("FirstName") = "Unknown"
                                    Session("Surname") = "Unknown"
                                    jsonResponse.Message = "Failure - A new PIN needs to be allocated."
                                Case 4
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'SafeNet' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = 'A new PIN needs to be allocated'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    Session("UserID") = Username
                                    Session("FirstName") = "Unknown"
                                    Session("Surname") = "Unknown"
                                    jsonResponse.Message = "Failure - A new PIN needs to be allocated."
                                Case 5
                                    ' Leaves m_challenge, m_state and the Session identity as they
                                    ' are, so the next call passes the same challenge and state
                                    ' back to Authenticate.
                                    jsonResponse.Message = "Please re-authenticate using your next passcode."
                                Case 6
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'SafeNet' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = 'A new static password is required'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    Session("UserID") = Username
                                    Session("FirstName") = "Unknown"
                                    Session("Surname") = "Unknown"
                                    jsonResponse.Message = "Failure - new static password is required."
                                Case Else
                                    Session("UserID") = Username
                                    Session("FirstName") = "Unknown"
                                    Session("Surname") = "Unknown"

                                    Common.AddAuditing("Login Attempt Failed", "Failed 'SafeNet' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = 'Unknown return code'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                    jsonResponse.Message = "Failure - Unknown return code."
                            End Select
                        End If
                    End While
                Else
                    ' An unknown username takes the entered name into Session and is audited and
                    ' alerted, but LoginFailureCount is not changed.
                    Session("UserID") = Username
                    Session("FirstName") = "Unknown"
                    Session("Surname") = "Unknown"

                    Common.AddAuditing("Login Attempt Failed", "Failed 'SafeNet' login attempt for Username '" + Username + "' from the IP Address '" + IPAddress + "'. This Username is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                    jsonResponse.Message = "Incorrect Login Details. Please try again."

                    Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
                End If

                reader.Dispose()
            End Using

            ' Only codes 0, 2, 7 and 8 raise the count on this path. With several matching rows,
            ' the count could step past the limit, which the entry guard on the next call still
            ' catches.
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."

                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        End If
    End Function

#End Region

#End Region

End Class
