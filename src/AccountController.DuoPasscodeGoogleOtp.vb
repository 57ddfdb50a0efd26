Imports System.Data.OleDb
Imports System.Security.Principal
Imports System.Configuration
Imports System.ServiceModel
Imports System.Web.Mvc
Imports System.Web.Security
Imports BSIDAPI
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web
Imports PasswordstateMobile.Passwordstate
Imports OATH.Net
Imports Ais.Net.Radius
Imports PasswordstateMobile.TwoFactor
Imports System.Security.Cryptography
Imports System.Globalization
Imports Moserware.SecretSplitter
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports PasswordstateMobile.Duo

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

#Region " Two Factor Authentication Methods "
    ''' <summary>
    ''' Signs a user in with a Duo passcode. Duo API credentials come from the SystemSettings table,
    ''' and the Duo username is mapped to a local account. Duo's preauth, auth and auth_status calls
    ''' then run in sequence, and only an "allow" status issues the forms cookie. If Duo returns no
    ''' result or no txid, the client receives the default unknown-user message and no failure is
    ''' counted.
    ''' </summary>
    <HttpPost()>
    Public Function SendPasscode(Username As String, Passcode As String) As ActionResult

        Dim Response As JsonResponse = New JsonResponse()
        Response.Success = False
        Response.Message = "Duo Username Not Known."
        Response.ReturnFlag = ""

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim Response2 As JsonResponse = New JsonResponse()
            Response2.Success = False
            Response2.Message = "Maintenance Mode Enabled"
            Response2.ReturnFlag = ""
            Return Json(Response2)
        End If

        ' A locked-out session is refused before any database or Duo call is made.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        End If

        ' Cleared first so a txid from an earlier request cannot remain after a failed attempt. It
        ' is set again only on an "allow" status.
        Session("txid") = ""

        Dim SQLString As String = ""
        Dim IPAddress As String = ""
        Dim DuoIntegrationKey As String = ""
        Dim DuoSecretKey As String = ""
        Dim DuoAPIHostName As String = ""

        ' The three Duo values are stored AES-encrypted and decrypted after CheckNullByte. If
        ' several SystemSettings rows exist, the last one read wins.
        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            SQLString = "SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM [SystemSettings]"
            Dim command As OleDbCommand = New OleDbCommand(SQLString, Connection)
            Dim DataReader As OleDbDataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                While DataReader.Read
                    DuoIntegrationKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(DataReader.Item("DuoIntegrationKey")))
                    DuoSecretKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(DataReader.Item("DuoSecretKey")))
                    DuoAPIHostName = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(DataReader.Item("DuoAPIHostName")))
                End While
            End If
            DataReader.Dispose()
            command.Dispose()
        End Using

        ' Without an API host no Duo call is possible. This returns before the username checks and
        ' does not count as a failed attempt.
        If DuoAPIHostName = "" Then
            Response.Success = False
            Response.Message = "Duo API Host not specified."
            Return Json(Response)
        End If

        ' Blank inputs count as failures. The lockout message replaces the blank-field message
        ' when the counter equals the limit, for example on the third blank attempt with a limit
        ' of 3.
        If Username = "" Then
            Session("LoginFailureCount") += 1
            Response.Success = False
            Response.Message = "Username cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If
            Return Json(Response)
        ElseIf Passcode = "" Then
            Session("LoginFailureCount") += 1
            Response.Success = False
            Response.Message = "Passcode cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If
            Return Json(Response)
        End If

        IPAddress = GetIPAddress()

        ' The local account is looked up by its Duo username, not its UserID. The Session profile
        ' is filled from the matching row before Duo is contacted.
        Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            Dim command As SqlCommand = New SqlCommand(SQLString, Connection)

            SQLString = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, DuoUserName, CultureInfo "
            SQLString += "FROM [UserAccounts] "
            SQLString += "WHERE (DuoUserName = @DuoUserName)"

            command = New SqlCommand(SQLString, Connection)
            command.Parameters.AddWithValue("@DuoUserName", Username)
            Dim DataReader As SqlDataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                While DataReader.Read
                    Session("UserID") = DataReader.Item("UserID").ToString
                    Session("FirstName") = DataReader.Item("FirstName").ToString
                    Session("Surname") = DataReader.Item("Surname").ToString
                    Session("MobileHomePage") = DataReader.Item("MobileHomePage").ToString
                    Session("MobileMaxRecords") = DataReader.Item("MobileMaxRecords").ToString

                    QueryUserAccountPolicySettings(Session("UserID"))

                    Session("DuoUserName") = DataReader.Item("DuoUserName").ToString
                    Session("UserCultureInfo") = DataReader.Item("CultureInfo").ToString
                End While

                ' The Duo client is built from the decrypted settings. The same dictionary is
                ' first sent to preauth with username and ipaddr, then extended with the passcode
                ' fields for auth.
                Dim ApiCall As DuoApi = New DuoApi(DuoIntegrationKey, DuoSecretKey, DuoAPIHostName)
                Dim preauthData As Dictionary(Of String, String) = New Dictionary(Of String, String)()
                preauthData("username") = Username
                Dim responseIPAddress As String = GetIPAddress()
                preauthData("ipaddr") = responseIPAddress

                ' A preauth result of "auth" or "allow" continues to the passcode step here. Any
                ' other result, such as "deny", fails the attempt.
                Dim preauthResponse As Object = ApiCall.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", preauthData)
                If preauthResponse.ContainsKey("result") Then

                    If preauthResponse("result").ToString().ToLower() = "auth" Or preauthResponse("result").ToString().ToLower() = "allow" Then

                        ' Use the username to setup a call to the auth function
                        preauthData("factor") = "passcode"
                        ' async=1 makes auth return a txid immediately instead of the final
                        ' result. auth_status is then queried once with that txid.
                        preauthData("async") = "1"
                        preauthData("passcode") = Passcode

                        Dim authResponse As Object = ApiCall.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", preauthData)
                        If authResponse.ContainsKey("txid") Then

                            ' now setting to call the status function, to verify you have approved the login request
                            Dim statusData = New Dictionary(Of String, String)
                            statusData("txid") = authResponse("txid").ToString()
                            statusData("ipaddr") = responseIPAddress

                            ' auth_status is called a single time with no polling. Only a result
                            ' of "allow" counts as success; any other result, including a waiting
                            ' state, is treated as a failure.
                            Dim statusResponse As Object = ApiCall.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", statusData)
                            If statusResponse.ContainsKey("result") Then

                                If statusResponse("result").ToString().ToLower() = "allow" Then
                                    ' The txid is kept in Session only for a successful
                                    ' transaction.
                                    Session("txid") = authResponse("txid").ToString()

                                    ' The cookie uses the local UserID from the database row, not
                                    ' the Duo username.
                                    FormsAuthentication.SetAuthCookie(Session("UserID"), False)

                                    Response.Success = True
                                    Response.ReturnFlag = Session("MobileHomePage")
                                    Response.Message = "Login Successful"
                                Else    ' denied
                                    Session("LoginFailureCount") += 1
                                    ' On failure Session("UserID") is overwritten with the Duo
                                    ' username, so the audit entry names the Duo user rather than
                                    ' the mapped account.
                                    Session("UserID") = Username
                                    Session("FirstName") = "Unknown"
                                    Session("Surname") = "Unknown"
                                    AddAuditing("Login Attempt Failed", "Failed 'Duo Passcode Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                                    SendFailedLoginAttemptAlert(Username, "Mobile Client")

                                    Response.Message = "Incorrect Login Details. Please try again."
                                End If
                            Else
                                Session("LoginFailureCount") += 1
                                Session("UserID") = Username
                                Session("FirstName") = "Unknown"
                                Session("Surname") = "Unknown"
                                AddAuditing("Login Attempt Failed", "Failed 'Duo Passcode Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                                SendFailedLoginAttemptAlert(Username, "Mobile Client")

                                Response.Message = "Incorrect Login Details. Please try again."
                            End If

                        End If

                    Else    ' deny or an error
                        Session("LoginFailureCount") += 1
                        Session("UserID") = Username
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        AddAuditing("Login Attempt Failed", "Failed 'Duo Passcode Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                        SendFailedLoginAttemptAlert(Username, "Mobile Client")

                        Response.Message = "Incorrect Login Details. Please try again."
                    End If
                End If
            Else
                ' No local account has this Duo username. The attempt is counted, audited and
                ' alerted without contacting Duo.
                Session("UserID") = Username
                Session("FirstName") = "Unknown"
                Session("Surname") = "Unknown"
                Session("LoginFailureCount") += 1
                AddAuditing("Login Attempt Failed", "Failed 'Duo Passcode Authentication' login attempt for Username '" + Username + "' from the IP Address '" + IPAddress + "'. This Duo Username is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                Response.Message = "Incorrect Login Details. Please try again."

                SendFailedLoginAttemptAlert(Username, "Mobile Client")
            End If

            DataReader.Dispose()
        End Using

        ' Final check after all paths: when the counter equals the limit, the reply becomes the
        ' lockout message.
        If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        End If

        Return Json(Response)

    End Function
#End Region

#Region " Google Authenticator "

    ''' <summary>
    ''' Signs a user in with a Google Authenticator code. The typed ID is mapped through
    ''' GetCorrectUserID, and ExtractGoogleTFSecretKey turns the stored secret into bytes.
    ''' GoogleTOTP then checks the code against those bytes. The secret is placed in Session for the
    ''' check and cleared after a successful login.
    ''' </summary>
    <HttpPost()> _
    Public Function LoginGoogle(UserID As String, GoogleVerificationCode As String) As ActionResult

        ' Instantiate the response object    
        Dim Response As JsonResponse = New JsonResponse()
        Response.Success = False
        Response.Message = "Username or Code is invalid."
        Response.ReturnFlag = ""

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim Response2 As JsonResponse = New JsonResponse()
            Response2.Success = False
            Response2.Message = "Maintenance Mode Enabled"
            Response2.ReturnFlag = ""
            Return Json(Response2)
        End If

        ' A locked-out session is refused before the inputs are even checked.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        End If

        If UserID = "" Then
            Session("LoginFailureCount") += 1
            Response.Success = False
            Response.Message = "UserID cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If
            Return Json(Response)
        ElseIf GoogleVerificationCode = "" Then
            Session("LoginFailureCount") += 1
            Response.Success = False
            Response.Message = "Code cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If
            Return Json(Response)
        End If

        Dim SQLString As String = ""
        Dim IPAddress As String = GetIPAddress()

        Dim CorrectedUserID As String = GetCorrectUserID(UserID)  ' Need to call this function, incase an alternative login ID field (other than UserID) is used to login with
        ' An empty result means no account matched the supplied login value. The attempt fails
        ' before any secret is read.
        If CorrectedUserID = "" Then
            ' Invalid login details supplied, so not going to try and authenticate
            Session("UserID") = UserID
            Session("FirstName") = "Unknown"
            Session("Surname") = "Unknown"
            Session("LoginFailureCount") += 1
            AddAuditing("Login Attempt Failed", "Failed 'Google Authenticator' login attempt for UserID '" + UserID + "' from the IP Address '" + IPAddress + "'. This UserID is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
            Response.Message = "Incorrect Login Details. Please try again."

            SendFailedLoginAttemptAlert(UserID, "Mobile Client")

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If

            Return Json(Response)
        End If

        Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            Dim command As SqlCommand = New SqlCommand(SQLString, Connection)

            SQLString += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, GoogleTFSecretKey, CultureInfo "
            SQLString += "FROM [UserAccounts] "
            SQLString += "WHERE UserID = @UserID "

            command = New SqlCommand(SQLString, Connection)
            command.Parameters.AddWithValue("@UserID", CorrectedUserID)
            Dim DataReader As SqlDataReader = command.ExecuteReader()
            ' With no row for the corrected ID, nothing is set. The default message is returned
            ' without counting a failure.
            If DataReader.HasRows Then
                While DataReader.Read
                    Session("UserID") = DataReader.Item("UserID").ToString
                    Session("FirstName") = DataReader.Item("FirstName").ToString
                    Session("Surname") = DataReader.Item("Surname").ToString
                    Session("MobileHomePage") = DataReader.Item("MobileHomePage").ToString
                    Session("MobileMaxRecords") = DataReader.Item("MobileMaxRecords").ToString

                    QueryUserAccountPolicySettings(Session("UserID"))

                    ' The decrypted value has the form salt¿base64. ExtractGoogleTFSecretKey
                    ' returns the decoded secret bytes, or Nothing when the secret decodes to zero
                    ' bytes.
                    Session("GoogleTFSecretKey") = ExtractGoogleTFSecretKey("UserAccounts", "UserID", CorrectedUserID, "GoogleTFSecretKey", Crypto.AES_Decrypt(CheckNullByte(DataReader.Item("GoogleTFSecretKey"))))
                    Session("UserCultureInfo") = DataReader.Item("CultureInfo").ToString

                    Dim GoogleTOTP As New TwoFactor.GoogleTOTP  ' Using my own classes, as I cannot get The one from Passwordstate to work properly
                    ' Nothing here means the account has no usable secret, such as an empty stored
                    ' value. A user in that state can never pass this check.
                    If Session("GoogleTFSecretKey") Is Nothing OrElse IsDBNull(Session("GoogleTFSecretKey")) Then
                        ' On failure, Session holds the ID as typed with placeholder names,
                        ' replacing the profile loaded from the row.
                        Session("UserID") = UserID
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        Session("LoginFailureCount") += 1
                        AddAuditing("Login Attempt Failed", "Failed 'Google Authenticator' login attempt for UserID '" + CorrectedUserID + "' from the IP Address '" + IPAddress + "'. The User does not have a Google Secret Key associated with their account.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                        Response.Message = "No Secret Key"

                        SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                    Else
                        ' Success requires IsValid's result to compare equal to the string "True".
                        If GoogleTOTP.IsValid(GoogleVerificationCode, Session("GoogleTFSecretKey")) = "True" Then
                            FormsAuthentication.SetAuthCookie(Session("UserID"), False)
                            Response.Success = True
                            Response.Message = "Login Successful"
                            Response.ReturnFlag = Session("MobileHomePage")

                            AddAuditing("Login Attempt Succeeded", "Successful 'Google Authenticator' login for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                            ' The secret bytes are removed from Session once login succeeds.
                            Session("GoogleTFSecretKey") = Nothing
                        Else
                            Session("UserID") = UserID
                            Session("FirstName") = "Unknown"
                            Session("Surname") = "Unknown"
                            Session("LoginFailureCount") += 1
                            AddAuditing("Login Attempt Failed", "Failed 'Google Authenticator' login attempt for UserID '" + CorrectedUserID + "' from the IP Address '" + IPAddress + "'. The Google Verification Code was incorrect.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                            Response.Message = "User or Password incorrect"

                            SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                        End If
                    End If
                End While
            End If
            DataReader.Dispose()
        End Using

        If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        End If

        Return Json(Response)

    End Function

    ''' <summary>
    ''' Splits the decrypted value at the "¿" separator into salt and secret, ignores the salt, and
    ''' Base64-decodes the secret. Example: "s1¿AQID" yields the bytes 1, 2, 3. An empty input gives
    ''' an empty secret, which decodes to zero bytes and returns Nothing. A non-empty value without
    ''' the separator makes SplitValue(1) throw IndexOutOfRangeException, and invalid Base64 throws
    ''' FormatException; neither is caught here.
    ''' </summary>
    Function ExtractGoogleTFSecretKey(ByVal Table As String, ByVal ControlFieldName As String, ByVal ControlFieldValue As String, ByVal PasswordFieldName As String, ByVal PasswordFieldValue As String) As Object

        Dim RetVal As Object

        Dim MyPassword As String
        Dim SplitValue() As String
        Dim SaltValue As String = ""

        ' Get the salt value - not used for google Auth
        If Len(PasswordFieldValue) = 0 Then
            MyPassword = ""
        Else
            SplitValue = PasswordFieldValue.Split("¿"c)
            SaltValue = SplitValue(0)
            MyPassword = SplitValue(1)
        End If

        ' Need to account for a Zero length secret key - Zero Length arrays means the value will come back empty.
        If Convert.FromBase64String(MyPassword).Length = 0 Then
            RetVal = Nothing
        Else
            RetVal = Convert.FromBase64String(MyPassword)
        End If

        Return RetVal

    End Function
#End Region

#Region " One-Time Password "

    ''' <summary>
    ''' Signs a user in with a one-time password from a TOTP or HOTP token. First it runs the same
    ''' maintenance, lockout and blank checks as LoginGoogle, then maps the ID through
    ''' GetCorrectUserID. The OTP secret and token parameters are loaded into Session. OTPType then
    ''' chooses TOTPAuthentication or HOTPAuthentication, and each is given only the typed code.
    ''' </summary>
    <HttpPost()> _
    Public Function LoginOtp(UserID As String, OneTimePassword As String) As ActionResult

        ' Instantiate the response object    
        Dim Response As JsonResponse = New JsonResponse()
        Response.Success = False
        Response.Message = "Username or Code is invalid."
        Response.ReturnFlag = ""

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim Response2 As JsonResponse = New JsonResponse()
            Response2.Success = False
            Response2.Message = "Maintenance Mode Enabled"
            Response2.ReturnFlag = ""
            Return Json(Response2)
        End If

        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        End If

        If UserID = "" Then
            Session("LoginFailureCount") += 1
            Response.Success = False
            Response.Message = "UserID cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If
            Return Json(Response)
        ElseIf OneTimePassword = "" Then
            Session("LoginFailureCount") += 1
            Response.Success = False
            Response.Message = "Password cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If
            Return Json(Response)
        End If

        Dim SQLString As String = ""
        Dim IPAddress As String = GetIPAddress()

        Dim CorrectedUserID As String = GetCorrectUserID(UserID)  ' Need to call this function, incase an alternative login ID field (other than UserID) is used to login with
        ' An empty mapped ID fails the attempt before any OTP data is read.
        If CorrectedUserID = "" Then
            ' Invalid login details supplied, so not going to try and authenticate
            Session("UserID") = UserID
            Session("FirstName") = "Unknown"
            Session("Surname") = "Unknown"
            Session("LoginFailureCount") += 1
            AddAuditing("Login Attempt Failed", "Failed 'One-Time Password' login attempt for UserID '" + UserID + "' from the IP Address '" + IPAddress + "'. This UserID is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
            Response.Message = "Incorrect Login Details. Please try again."

            SendFailedLoginAttemptAlert(UserID, "Mobile Client")

            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                Response.Success = False
                Response.Message = "Brute Force Lockout."
                Return Json(Response)
            End If

            Return Json(Response)
        End If

        Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            Dim command As SqlCommand = New SqlCommand(SQLString, Connection)

            ' Besides the secret, the row supplies the time step, clock drift, HOTP counter, digit
            ' count and OTP type. All of them are copied into Session as text before the OTP check
            ' runs.
            SQLString += "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, TOTPTimeStep, TOTPClockDrift, HOTPUserCounter, HOTPOTPDigits, OTPType, OTPSecretKey, CultureInfo "
            SQLString += "FROM [UserAccounts] "
            SQLString += "WHERE UserID = @UserID "

            command = New SqlCommand(SQLString, Connection)
            command.Parameters.AddWithValue("@UserID", CorrectedUserID)
            Dim DataReader As SqlDataReader = command.ExecuteReader()
            ' With no row for the corrected ID, the default message is returned and no failure is
            ' counted.
            If DataReader.HasRows Then
                While DataReader.Read
                    Session("UserID") = DataReader.Item("UserID").ToString
                    Session("FirstName") = DataReader.Item("FirstName").ToString
                    Session("Surname") = DataReader.Item("Surname").ToString
                    Session("MobileHomePage") = DataReader.Item("MobileHomePage").ToString
                    Session("MobileMaxRecords") = DataReader.Item("MobileMaxRecords").ToString

                    QueryUserAccountPolicySettings(Session("UserID"))

                    ' The secret is AES-decrypted, then passed through ExtractPasswordValue. An
                    ' empty result is handled below as a missing secret.
                    Session("SecretKey") = ExtractPasswordValue("UserAccounts", "UserID", UserID, "OTPSecretKey", Crypto.AES_Decrypt(CheckNullByte(DataReader.Item("OTPSecretKey"))))
                    Session("TOTPTimeStep") = DataReader.Item("TOTPTimeStep").ToString
                    Session("TOTPClockDrift") = DataReader.Item("TOTPClockDrift").ToString
                    Session("HOTPUserCounter") = DataReader.Item("HOTPUserCounter").ToString
                    Session("HOTPOTPDigits") = DataReader.Item("HOTPOTPDigits").ToString
                    Session("OTPType") = DataReader.Item("OTPType").ToString
                    Session("UserCultureInfo") = DataReader.Item("CultureInfo").ToString

                    Dim AuthResult As Boolean = False

                    ' An empty secret fails the attempt without calling either OTP check.
                    If Session("SecretKey") = "" Then
                        Session("UserID") = UserID
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        Session("LoginFailureCount") += 1
                        AddAuditing("Login Attempt Failed", "Failed 'One-Time Password' login attempt for UserID '" + CorrectedUserID + "' from the IP Address '" + IPAddress + "'. The User does not have a Secret Key associated with their account.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                        Response.Message = "No Secret Key"
                        SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                    Else

                        If Session("OTPType") = "0" Or Session("OTPType") = "2" Then ' Time Based OTP ( Google or Microsoft Authenticator )   - Setup default records as Google Authenticator with 6 Digits
                            AuthResult = TOTPAuthentication(OneTimePassword)    ' Returns True or False
                        Else    ' HOTP or MOTP - event based OTP
                            ' Every OTPType other than "0" and "2" goes to the event-based check,
                            ' not only the HOTP and MOTP codes.
                            AuthResult = HOTPAuthentication(OneTimePassword)   ' Returns True or False
                        End If

                        If AuthResult = True Then
                            FormsAuthentication.SetAuthCookie(Session("UserID"), False)
                            Response.Success = True
                            Response.Message = "Login Successful"
                            Response.ReturnFlag = Session("MobileHomePage")
                            AddAuditing("Login Attempt Succeeded", "Successful 'One-Time Password' login for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                            Session("GoogleTFSecretKey") = Nothing
                        Else
                            ' As in LoginGoogle, a failure replaces the loaded profile in Session
                            ' with the typed ID and placeholder names.
                            Session("UserID") = UserID
                            Session("FirstName") = "Unknown"
                            Session("Surname") = "Unknown"
                            Session("LoginFailureCount") += 1
                            AddAuditing("Login Attempt Failed", "Failed 'One-Time Password' login attempt for UserID '" + CorrectedUserID + "' from the IP Address '" + IPAddress + "'. The One-Time Password was incorrect.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                            Response.Message = "Incorrect Login Details. Please try again."

                            SendFailedLoginAttemptAlert(UserID, "Mobile Client")
                        End If
                    End If

                End While
            End If

            DataReader.Dispose()
        End Using

        ' When the counter equals the limit, the reply becomes the lockout message. On the other
        ' branch, the OTP secret is removed from Session before returning.
        If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        Else
            Session.Remove("SecretKey")
            Return Json(Response)
        End If

    End Function

#End Region

End Class
