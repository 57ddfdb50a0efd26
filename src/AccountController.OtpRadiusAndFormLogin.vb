Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web.Mvc
Imports System.Web.Security
Imports System.Net

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

#Region "Authenticator Functions"

    ''' <summary>
    ''' Implements one-time-password checks and two JSON sign-in endpoints for the account
    ''' controller. The time-based and counter-based checks use OATH.Net generators with a secret
    ''' key, drift, counter and user ID that the caller must already have put in the session. When a
    ''' check succeeds, it writes the new drift or counter back to UserAccounts so later checks
    ''' start from there. The RADIUS login maps a RADIUS user name to a local account, loads server
    ''' settings into the session just before AuthenticateRADIUS uses and removes them, and asks the
    ''' server to accept the password. The forms login compares the submitted password with the
    ''' stored decrypted value, and both POST logins share the session LoginFailureCount against the
    ''' mobile brute-force threshold.
    ''' </summary>
    Public Function TOTPAuthentication(ByVal OneTimePassword As String) As Boolean

        Dim PasswordAccepted As Boolean = False
        ' Maximum drift is counted in minutes, because each loop step below is multiplied by 60
        ' before it becomes a seconds offset.
        Dim TOTPMaxClockDrift As Integer = SystemSettings.TOTPMaxClockDrift

        ' The stored per-user drift is also in minutes. An unset session value converts to 0 for
        ' an Integer, so the search then starts at the real current time.
        Dim TOTPClockDrift As Integer = Session("TOTPClockDrift")
        Dim TOTPTimeStep As Integer = Session("TOTPTimeStep")

        ' Worked example: with a stored drift of 2 and a maximum of 5, the loop tries minute
        ' offsets 2 through 7, which means 120 to 420 seconds ahead of now.
        Dim StartTime As Integer = 0 + TOTPClockDrift
        Dim EndTime As Integer = TOTPMaxClockDrift + TOTPClockDrift

        ' The search only moves forward from the stored drift and stops at the first match, so the
        ' smallest matching offset wins. If the maximum is negative, EndTime is below StartTime,
        ' the loop never runs and the result is False.
        For i As Integer = StartTime To EndTime

            If TOTPPasswordValid(OneTimePassword, TOTPTimeStep, (i * 60)) Then

                ' A match at the stored drift or one minute past it needs no database write. Any
                ' other match stores the new minute offset i, not seconds, so the next login
                ' starts its search there.
                If (i = TOTPClockDrift Or i = TOTPClockDrift + 1) <> True Then
                    UpdateUsersTOTPClockDrift(Session("UserID"), i.ToString)
                End If

                PasswordAccepted = True
                Exit For
            End If

        Next

        Return PasswordAccepted

    End Function

    Public Function TOTPPasswordValid(ByVal OneTimePassword As String, ByVal TimeStep As Integer, ByVal ClockDrift As Integer) As Boolean

        ' The secret must already be in the session. Every call builds a fresh key and generator
        ' from it.
        Dim SecretKEY As String = Session("SecretKey")
        Dim pin As String = OneTimePassword
        Dim match As Boolean = False

        Dim k = New OATH.Net.Key(SecretKEY)
        ' The digit count is fixed here, while the counter-based check reads its digit count from
        ' the session.
        Dim digits As Integer = 6 ' Change to fit your need (6 to 10)
        Dim totp = New OATH.Net.TimeBasedOtpGenerator(k, digits) ' Generator

        '2nd generated pin would be match if you took it 20 seconds after the 1st was generated.
        '60 seconds = -1 minute, and +1 minute. 
        '20 seconds = -20 secs, -40 secs, and +20 seconds
        Dim TimeStepInSeconds As Integer = 60

        Dim actualTime = Common.GetCurrentDateTime
        ' The time is converted to UTC before the drift is applied, because time-based OTP
        ' counters count steps from the Unix epoch in UTC.
        actualTime = actualTime.ToUniversalTime
        Dim CurrentActualTime As DateTime = actualTime.AddSeconds(ClockDrift)
        ' The caller's TimeStep is in seconds and is passed both as a TimeSpan and as a raw
        ' integer to ValidateOtp.
        Dim TOTPtimeStep = TimeSpan.FromSeconds(TimeStep)

        ' This makes nine probes around the drifted time: -60, -45, -30, -15, 0, +15, +30, +45 and
        ' +60 seconds. The method returns True on the first probe that validates.
        For i As Integer = -TimeStepInSeconds To TimeStepInSeconds Step 15 'allow 15 seconds of clock drift for OTP device and PasswordstateMobile

            match = totp.ValidateOtp(pin, CurrentActualTime.AddSeconds(i), TOTPtimeStep, TimeStep) ' Return true if match

            If match Then
                Exit For
            End If

        Next

        Return match

    End Function

    Public Function HOTPAuthentication(ByVal OneTimePassword As String) As Boolean

        Dim PasswordAccepted As Boolean = False

        Dim SecretKEY As String = Session("SecretKey")
        Dim Pin1 As String = OneTimePassword
        Dim match As Boolean = False
        Dim generatedPIN As String = ""

        Dim k = New OATH.Net.Key(SecretKEY)
        ' The digit count comes from the session, so a generator with a different length can never
        ' match a pin of a fixed size.
        Dim HOTPDigits As Integer = Session("HOTPOTPDigits")

        Dim HOTPLookAheadWindowSize As Integer = SystemSettings.HOTPLookAheadWindowSize
        Dim HOTPUserCounter As Integer = Session("HOTPUserCounter")               ' The counter value from the database.

        Dim HOTPClockDrift As Integer = 0

        ' The loop is inclusive at both ends, so it tries window+1 counters. For example, a stored
        ' counter of 10 and a window of 3 try 10, 11, 12 and 13.
        For HOTPClockDrift = 0 + HOTPUserCounter To HOTPLookAheadWindowSize + HOTPUserCounter

            If Not match Then
                generatedPIN = New OATH.Net.CounterBasedOtpGenerator(k, HOTPDigits).GenerateOtp(HOTPClockDrift)
                If Pin1 = generatedPIN Then
                    PasswordAccepted = True
                    match = True
                    ' The method stores the counter after the matched one, so this code and every
                    ' earlier one fall outside the next login's window. A match at 12 stores 13.
                    UpdateUsersHOTPCounter(Session("UserID"), (HOTPClockDrift + 1).ToString)
                    Exit For
                End If
            End If

        Next

        Return PasswordAccepted

    End Function

    Public Sub UpdateUsersTOTPClockDrift(ByVal UserID As String, ByVal TOTPClockDrift As String)

        Dim fieldNames As String = ""
        ' OleDb needs the provider prefix in front of the SQL Server connection string. Its "?"
        ' placeholders are bound by position, not by name.
        Dim myConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
        fieldNames = "UPDATE [UserAccounts] SET TOTPClockDrift = ? WHERE (UserID = ?)"
        Dim myCommand As New OleDbCommand(fieldNames, myConnection)
        ' The parameters must be added in the same order as the placeholders in the UPDATE, so the
        ' drift comes first and UserID second.
        myCommand.Parameters.AddWithValue("TOTPClockDrift", TOTPClockDrift)
        myCommand.Parameters.AddWithValue("UserID", UserID)
        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()
        myCommand.Dispose()
        myConnection.Dispose()

    End Sub

    Public Sub UpdateUsersHOTPCounter(ByVal UserID As String, ByVal HOTPUserCounter As String)

        Dim fieldNames As String = ""
        Dim myConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
        fieldNames = "UPDATE [UserAccounts] SET HOTPUserCounter = ? WHERE (UserID = ?)"
        Dim myCommand As New OleDbCommand(fieldNames, myConnection)
        myCommand.Parameters.AddWithValue("HOTPUserCounter", HOTPUserCounter)
        myCommand.Parameters.AddWithValue("UserID", UserID)
        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()
        myCommand.Dispose()
        myConnection.Dispose()

    End Sub

#End Region

#Region "RADIUS"

    <HttpPost> _
    Function LoginRADIUS(ByVal UserName As String, ByVal Password As String) As ActionResult

        Dim myJsonResponse As New JsonResponse
        myJsonResponse.Success = False
        myJsonResponse.Message = "Username or Password is invalid."
        myJsonResponse.ReturnFlag = ""

        ' The maintenance check runs before anything else, so the failure counter is not touched
        ' while maintenance mode is on.
        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim myJsonMaintenanceResponse As New JsonResponse
            myJsonMaintenanceResponse.Success = False : myJsonMaintenanceResponse.Message = "Maintenance Mode Enabled" : myJsonMaintenanceResponse.ReturnFlag = ""
            Return Json(myJsonMaintenanceResponse)

        End If

        ' An already locked-out session is rejected here without incrementing the counter or
        ' touching the database.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            myJsonResponse.Success = False : myJsonResponse.Message = "Brute Force Lockout."
            Return Json(myJsonResponse)
        End If

        Dim SQL As String = ""
        Dim IPAddress As String = ""

        Dim UserID As String

        If UserName = "" Then
            Session("LoginFailureCount") += 1
            myJsonResponse.Success = False : myJsonResponse.Message = "Username cannot be blank."
            ' The equality test changes the message only on the attempt that reaches the
            ' threshold. Later attempts are stopped by the earlier >= check.
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                myJsonResponse.Success = False : myJsonResponse.Message = "Brute Force Lockout."
                Return Json(myJsonResponse)

            Else
                Return Json(myJsonResponse)

            End If

        ElseIf Password = "" Then
            Session("LoginFailureCount") += 1
            myJsonResponse.Success = False : myJsonResponse.Message = "Password cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                myJsonResponse.Success = False : myJsonResponse.Message = "Brute Force Lockout."
                Return Json(myJsonResponse)

            Else
                Return Json(myJsonResponse)

            End If

        Else
            IPAddress = Common.GetIPAddress()
            ' The submitted RADIUS name is mapped to a local UserID. An empty string means no
            ' account carries that RADIUS name.
            UserID = QueryUsersRADIUSName(UserName)

            If UserID = "" Then
                ' The session identity is set to the submitted name with placeholder names, so the
                ' audit and alert calls that follow run with that identity in the session.
                Session("UserID") = UserName : Session("FirstName") = "Unknown" : Session("Surname") = "Unknown"
                Common.AddAuditing("Login Attempt Failed", "Failed 'RADIUS Authenticator' login attempt for RADIUS Username '" & UserName & "' from the IP Address '" & IPAddress & "'. The RADIUS Username is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                myJsonResponse.Message = "Incorrect Login Details. Please try again."
                Common.SendFailedLoginAttemptAlert(UserName, "Mobile Client")

            Else
                ' The account row is fetched by the mapped UserID. A command built on the empty
                ' SQL string is replaced at 216 before it runs.
                Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
                    connection.Open()

                    Dim command As New SqlCommand(SQL, connection)
                    SQL = SQL & "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords "
                    SQL = SQL & "FROM [UserAccounts] "
                    SQL = SQL & "WHERE UserID = @UserID "
                    command = New SqlCommand(SQL, connection)
                    command.Parameters.AddWithValue("@UserID", UserID)
                    Dim dataReader As SqlDataReader = command.ExecuteReader()
                    If dataReader.HasRows Then

                        While dataReader.Read

                            Session("UserID") = dataReader.Item("UserID").ToString
                            Session("FirstName") = dataReader.Item("FirstName").ToString
                            Session("Surname") = dataReader.Item("Surname").ToString

                            Session("MobileHomePage") = dataReader.Item("MobileHomePage").ToString
                            Session("MobileMaxRecords") = dataReader.Item("MobileMaxRecords").ToString

                            ' Policy settings are loaded after the row's own MobileHomePage and
                            ' MobileMaxRecords are stored, so enabled policy values overwrite
                            ' them.
                            QueryUserAccountPolicySettings(Session("UserID"))

                            ' The RADIUS server settings have to be in the session before
                            ' AuthenticateRADIUS reads them, and AuthenticateRADIUS removes them
                            ' again.
                            QueryRADIUSSessionVariables()

                            If AuthenticateRADIUS(UserName, Password) = True Then

                                ' The forms authentication cookie is issued only after the RADIUS
                                ' server accepts, and the False argument makes it non-persistent.
                                FormsAuthentication.SetAuthCookie(Session("UserID"), False)
                                myJsonResponse.Success = True : myJsonResponse.Message = "Login Successful" : myJsonResponse.ReturnFlag = Session("MobileHomePage")
                                Common.AddAuditing("Login Attempt Succeeded", "Successful 'RADIUS Authenticator' login for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                            Else
                                ' On rejection, the session identity loaded from the account row
                                ' is replaced with the submitted name and placeholders, and the
                                ' failure counter goes up.
                                Session("UserID") = UserName : Session("FirstName") = "Unknown" : Session("Surname") = "Unknown"
                                Common.AddAuditing("Login Attempt Failed", "Failed 'RADIUS Authenticator' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. The RADIUS password was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                myJsonResponse.Message = "Incorrect Login Details. Please try again."
                                Session("LoginFailureCount") += 1
                                Common.SendFailedLoginAttemptAlert(UserName, "Mobile Client")

                            End If

                        End While

                    End If

                    dataReader.Dispose()

                End Using

            End If

            ' This final check picks up the increment from a rejected password. The success path
            ' does not increment, and the count was below the threshold on entry, so a successful
            ' login passes through unchanged.
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                myJsonResponse.Success = False : myJsonResponse.Message = "Brute Force Lockout."
                Return Json(myJsonResponse)

            Else
                Return Json(myJsonResponse)

            End If

        End If

    End Function

    Public Function AuthenticateRADIUS(ByVal UserName As String, ByVal Password As String) As Boolean

        Dim RADIUSAuthenticated As Boolean = False

        Dim RADIUSSecret As String = Session("RADIUSSecret")
        ' The request identifies this host by the first IPv4 address DNS returns for it. First
        ' throws if the host has no IPv4 address.
        Dim LocalIP As String = Dns.GetHostEntry(Dns.GetHostName()).AddressList.First(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork).ToString
        Dim RADIUSServerIP As String = Session("RADIUSServerIP")
        Dim RADIUSServerPort As String = Session("RADIUSServerPort")
        ' The stored timeouts are in seconds and are converted to milliseconds, so a stored 5
        ' becomes 5000.
        Dim RADIUSSendTimeout As String = CInt(Session("RADIUSSendTimeout") * 1000)
        Dim RADIUSReceiveTimeout As String = CInt(Session("RADIUSReceiveTimeout") * 1000)
        Dim RADIUSTTL As String = Session("RADIUSTTL")
        Dim RADIUSRetries As String = Session("RADIUSRetries")
        Dim RADIUSUserName As String = UserName
        Dim RADIUSPassword As String = Password

        Dim client As New Ais.Net.Radius.Client(RADIUSServerIP, RADIUSServerPort, RADIUSSecret) With {.SendTimeout = RADIUSSendTimeout, .ReceiveTimeout = RADIUSReceiveTimeout, .Ttl = RADIUSTTL}
        Dim request As New Ais.Net.Radius.AccessRequest(LocalIP, Ais.Net.Radius.Attributes.ServiceType.Framed, RADIUSUserName, RADIUSPassword, client)

        ' Only an AccessAccept packet counts as success, and any other packet type leaves the
        ' result False. If Send throws, the session clean-up below is skipped.
        If client.Send(request, True, RADIUSRetries).Packet.PacketType = Ais.Net.Radius.PacketType.AccessAccept Then
            ' Access granted
            RADIUSAuthenticated = True

        Else
            ' Access denied

        End If

        ' The removal runs after every completed attempt, so it also clears the decrypted secret.
        ' QueryRADIUSSessionVariables must run again before the next call.
        RemoveSessionVariables()

        Return RADIUSAuthenticated

    End Function

    ''' <summary>
    ''' The removed keys are exactly the seven that QueryRADIUSSessionVariables writes.
    ''' </summary>
    Sub RemoveSessionVariables()

        Session.Remove("RADIUSServerIP") : Session.Remove("RADIUSServerPort") : Session.Remove("RADIUSSecret") : Session.Remove("RADIUSRetries") : Session.Remove("RADIUSSendTimeout") : Session.Remove("RADIUSReceiveTimeout") : Session.Remove("RADIUSTTL")

    End Sub

    Public Sub QueryRADIUSSessionVariables()

        Dim SQL As String = ""

        'Get RADIUS Server Settings 
        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            Dim command As New SqlCommand(SQL, connection)
            SQL = "SELECT RADIUSServerIP, RADIUSServerPort, RADIUSSecret, RADIUSRetries, RADIUSSendTimeout, RADIUSReceiveTimeout, RADIUSTTL "
            SQL = SQL & "FROM [SystemSettings]"
            command = New SqlCommand(SQL, connection)
            Dim dataReader1 As SqlDataReader = command.ExecuteReader()
            ' If SystemSettings returns several rows, the last one read wins. With no rows, the
            ' session keys stay unset and AuthenticateRADIUS gets nothing to read.
            If dataReader1.HasRows Then
                While dataReader1.Read
                    Session("RADIUSServerIP") = dataReader1.Item("RADIUSServerIP").ToString
                    Session("RADIUSServerPort") = dataReader1.Item("RADIUSServerPort").ToString
                    ' The shared secret is stored encrypted and is decrypted before it goes into
                    ' the session.
                    Session("RADIUSSecret") = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader1.Item("RADIUSSecret")))
                    Session("RADIUSRetries") = dataReader1.Item("RADIUSRetries").ToString
                    Session("RADIUSSendTimeout") = dataReader1.Item("RADIUSSendTimeout").ToString
                    Session("RADIUSReceiveTimeout") = dataReader1.Item("RADIUSReceiveTimeout").ToString
                    Session("RADIUSTTL") = dataReader1.Item("RADIUSTTL").ToString
                End While
            End If

            dataReader1.Dispose()
            command.Dispose()

        End Using

    End Sub

    ''' <summary>
    ''' Returns the UserID whose RADIUSUserName matches, or an empty string when none does. If
    ''' several accounts share the name, the last row read is returned.
    ''' </summary>
    Public Function QueryUsersRADIUSName(ByVal RADIUSUsername As String) As String

        Dim SQL As String = ""
        Dim UserID As String = ""

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
            connection.Open()
            Dim command As New SqlCommand(SQL, connection)
            SQL = "SELECT UserID FROM [UserAccounts] WHERE RADIUSUserName = @RADIUSUserName"
            command = New SqlCommand(SQL, connection)
            command.Parameters.AddWithValue("@RADIUSUserName", RADIUSUsername)

            Dim dataReader As SqlDataReader = command.ExecuteReader()
            If dataReader.HasRows Then
                While dataReader.Read
                    UserID = dataReader.Item("UserID").ToString
                End While
            End If
            dataReader.Dispose()
            command.Dispose()

        End Using

        Return UserID

    End Function

#End Region

#Region "Forms Sign In"

    ''' <summary>
    ''' Resolves a bare user name to the domain-qualified UserID stored in UserAccounts. Names that
    ''' already contain a backslash, and every name under forms-based authentication, are returned
    ''' unchanged.
    ''' </summary>
    Public Function GetCorrectUserID(ByVal UserID As String) As String

        Dim sUserID As String = ""
        Dim SQL As String = ""
        Dim sDomain As String = ""
        Dim UserAccountPresentInDomain As Boolean = False

        If UserID.IndexOf("\") <> -1 Then
            sUserID = UserID
        Else
            If SystemSettings.FormsBasedAuthentication = True Then
                sUserID = UserID
            Else
                Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
                    connection.Open()

                    Dim command As New SqlCommand(SQL, connection)
                    SQL = SQL & "SELECT * "
                    SQL = SQL & "FROM [ADDomains] "
                    ' Domains with the higher DefaultDomain value are tried first, and that order
                    ' decides which match wins when an account exists in several domains.
                    SQL = SQL & "ORDER BY DefaultDomain DESC"
                    command = New SqlCommand(SQL, connection)
                    Dim dataReader As SqlDataReader = command.ExecuteReader()

                    While dataReader.Read()
                        ' A second connection is opened for each lookup because the first
                        ' connection is still busy with the open domain reader.
                        Using retrieveConnection As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
                            retrieveConnection.Open()

                            Dim retrieveCommand As New SqlCommand(SQL, retrieveConnection)
                            SQL = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, CultureInfo "
                            SQL = SQL & "FROM [UserAccounts] "
                            SQL = SQL & "WHERE UserID = @UserID "
                            retrieveCommand = New SqlCommand(SQL, retrieveConnection)
                            sDomain = dataReader.Item("ADDomainNetBIOS").ToString & "\" & UserID
                            retrieveCommand.Parameters.AddWithValue("@UserID", sDomain)
                            Dim reader As SqlDataReader = retrieveCommand.ExecuteReader()

                            If reader.HasRows Then
                                While reader.Read
                                    ' Only the first matching domain is kept, and later matches
                                    ' are ignored. If no domain matches, the method returns an
                                    ' empty string.
                                    If UserAccountPresentInDomain = False Then
                                        UserAccountPresentInDomain = True
                                        sUserID = sDomain
                                    End If
                                End While
                            End If

                            reader.Dispose()

                        End Using

                    End While

                    dataReader.Dispose()

                End Using

            End If

        End If

        Return sUserID

    End Function

    ''' <summary>
    ''' Overlays the user's mobile settings in the session with values from enabled account
    ''' policies. Callers store the account's own values first, so a user with no matching policy
    ''' rows keeps them.
    ''' </summary>
    Public Sub QueryUserAccountPolicySettings(ByVal UserID As String)

        Dim SQL As String = ""
        Dim myConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
        myConnection.Open()

        SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.* "
        SQL = SQL & "FROM [UserAccountPolicies] "
        ' The first branch returns policies assigned directly to the user through the ACL.
        SQL = SQL & "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
        SQL = SQL & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = UserAccountPoliciesACL.UserID "
        SQL = SQL & "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccounts.UserID = ?) "

        SQL = SQL & "UNION ALL "

        SQL = SQL & "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.* "
        SQL = SQL & "FROM [UserAccountPolicies] "
        SQL = SQL & "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
        ' The second branch returns policies that reach the user through security group
        ' membership.
        SQL = SQL & "LEFT OUTER JOIN SecurityGroupsMembership ON SecurityGroupsMembership.SecurityGroupID = UserAccountPoliciesACL.SecurityGroupID "
        SQL = SQL & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
        SQL = SQL & "WHERE (UserAccountPolicies.Enabled = 1) AND (SecurityGroupsMembership.UserID = ?) "

        SQL = SQL & "UNION ALL "

        SQL = SQL & "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.* "
        ' The third branch returns policies whose ACL entry has UserID '0' and SecurityGroupID 0.
        ' It has no user filter, so it yields one row for every account.
        SQL = SQL & "FROM [UserAccounts], [UserAccountPolicies] "
        SQL = SQL & "INNER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
        SQL = SQL & "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccountPoliciesACL.UserID = '0') AND (UserAccountPoliciesACL.SecurityGroupID = 0) "

        SQL = SQL & "ORDER BY UserAccounts.UserID"

        Dim myCommand As New OleDbCommand(SQL, myConnection)
        ' The two "?" placeholders are bound by position, in the order the parameters are added,
        ' and both take the same UserID.
        myCommand.Parameters.AddWithValue("@UserID", UserID)
        myCommand.Parameters.AddWithValue("@UserID", UserID)
        Dim dataReader1 As OleDbDataReader = myCommand.ExecuteReader()
        If dataReader1.HasRows Then
            While dataReader1.Read
                ' Each row with a non-empty value overwrites the session, so the last non-empty
                ' value in UserID order decides the result.
                If dataReader1.Item("MobileHomePage").ToString <> "" Then
                    Session("MobileHomePage") = dataReader1.Item("MobileHomePage").ToString
                End If
                If dataReader1.Item("MobileMaxRecords").ToString <> "" Then
                    Session("MobileMaxRecords") = dataReader1.Item("MobileMaxRecords").ToString
                End If

            End While
        End If
        dataReader1.Dispose()
        myCommand.Dispose()
        myConnection.Dispose()

    End Sub

    <HttpPost> _
     Function FormLogin(ByVal UserID As String, ByVal Password As String) As ActionResult

        Dim myJsonResponse As New JsonResponse
        myJsonResponse.Success = False
        myJsonResponse.Message = "UserID Or Password Is invalid."
        myJsonResponse.ReturnFlag = ""

        ' As in the RADIUS login, maintenance mode short-circuits before any input checks.
        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim myJsonMaintenanceResponse As New JsonResponse
            myJsonMaintenanceResponse.Success = False : myJsonMaintenanceResponse.Message = "Maintenance Mode Enabled" : myJsonMaintenanceResponse.ReturnFlag = ""
            Return Json(myJsonMaintenanceResponse)

        End If

        Dim SQL As String = ""
        Dim IPAddress As String = ""

        If UserID = "" Then
            Session("LoginFailureCount") += 1
            myJsonResponse.Success = False : myJsonResponse.Message = "UserID cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                myJsonResponse.Success = False : myJsonResponse.Message = "Brute Force Lockout."
                Return Json(myJsonResponse)

            Else
                Return Json(myJsonResponse)

            End If

        ElseIf Password = "" Then
            Session("LoginFailureCount") += 1
            myJsonResponse.Success = False : myJsonResponse.Message = "Password cannot be blank."
            If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                myJsonResponse.Success = False : myJsonResponse.Message = "Brute Force Lockout."
                Return Json(myJsonResponse)

            Else
                Return Json(myJsonResponse)

            End If

        Else
            IPAddress = Common.GetIPAddress()

            If SystemSettings.FormsBasedAuthentication = "True" Or UserID <> "" Then

                Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
                    connection.Open()

                    Dim command As New SqlCommand(SQL, connection)
                    SQL = SQL & "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo, AuthAnvilUsername, DuoUserName, SafeNetUserName, SecurIDUserID, RADIUSUserName "
                    SQL = SQL & "FROM [UserAccounts] "
                    SQL = SQL & "WHERE (UserID = @UserID) "
                    command = New SqlCommand(SQL, connection)
                    command.Parameters.AddWithValue("@UserID", UserID)
                    Dim dataReader1 As SqlDataReader = command.ExecuteReader()
                    If dataReader1.HasRows Then
                        While dataReader1.Read
                            ' The session is filled from the account row before the password is
                            ' compared, so these values are present whether or not the password
                            ' matches.
                            Session("UserID") = dataReader1.Item("UserID").ToString
                            Session("FirstName") = dataReader1.Item("FirstName").ToString
                            Session("Surname") = dataReader1.Item("Surname").ToString
                            Session("MobileHomePage") = dataReader1.Item("MobileHomePage").ToString
                            Session("MobileMaxRecords") = dataReader1.Item("MobileMaxRecords").ToString

                            ' The account's user names for the other authenticators are kept in
                            ' the session for the login steps that follow.
                            Session("AuthAnvilUsername") = dataReader1.Item("AuthAnvilUsername").ToString
                            Session("DuoUserName") = dataReader1.Item("DuoUserName").ToString
                            Session("SafeNetUserName") = dataReader1.Item("SafeNetUserName").ToString
                            Session("SecurIDUserID") = dataReader1.Item("SecurIDUserID").ToString
                            Session("RADIUSUserName") = dataReader1.Item("RADIUSUserName").ToString

                            ' This call overwrites the mobile settings stored just above with any
                            ' enabled policy values.
                            QueryUserAccountPolicySettings(UserID)

                            ' The stored password is decrypted and passed through
                            ' Common.ExtractPasswordValue, and the result, kept in the session, is
                            ' what gets compared with the submitted password.
                            Session("Password") = Common.ExtractPasswordValue("UserAccounts", "UserID", UserID, "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader1.Item("Password"))))
                            Session("UserCultureInfo") = dataReader1.Item("CultureInfo").ToString

                            If Session("Password") = Password Then
                                myJsonResponse.Success = True : myJsonResponse.Message = "Login Successful"
                                Common.AddAuditing("Login Attempt Succeeded", "Successful 'Forms' login for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                            Else
                                Common.AddAuditing("Login Attempt Failed", "Failed 'Forms' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. The Password entered was incorrect.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                myJsonResponse.Message = "Incorrect Login Details. Please try again."
                                Session("LoginFailureCount") += 1
                                Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")

                            End If

                        End While

                    Else

                        ' An unknown UserID produces the same generic message as a wrong password,
                        ' and the session holds the submitted UserID with placeholder names.
                        Session("UserID") = UserID : Session("FirstName") = "Unknown" : Session("Surname") = "Unknown"
                        Common.AddAuditing("Login Attempt Failed", "Failed 'Forms' login attempt for UserID '" & UserID & "' from the IP Address '" & IPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                        myJsonResponse.Message = "Incorrect Login Details. Please try again."
                        Common.SendFailedLoginAttemptAlert(UserID, "Mobile Client")

                    End If

                    dataReader1.Dispose()

                End Using

            End If

            ' As in the RADIUS login, a failure that brings the count to the threshold changes the
            ' reply to a lockout message.
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                myJsonResponse.Success = False : myJsonResponse.Message = "Brute Force Lockout."
                Return Json(myJsonResponse)

            Else
                Return Json(myJsonResponse)

            End If

        End If

    End Function

#End Region

    ''' <summary>
    ''' Each of these parameterless actions only renders the view with its own name.
    ''' </summary>
    Function LoginMobile() As ActionResult
        Return View()
    End Function

    Function LoginEmailTemp() As ActionResult
        Return View()
    End Function

    Function LoginAuthAnvilPost() As ActionResult
        Return View()
    End Function

    Function LoginGoogleAuth() As ActionResult
        Return View()
    End Function

    Function LoginDuoPushPost() As ActionResult
        Return View()
    End Function

    Function LoginSafeNetPost() As ActionResult
        Return View()
    End Function

    Function LoginOtp() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' This parameterless overload renders the RADIUS login page. The [HttpPost] attribute on the
    ''' two-argument LoginRADIUS lets MVC pick between them by HTTP verb.
    ''' </summary>
    Function LoginRADIUS() As ActionResult
        Return View()
    End Function

    Function LoginSecurIDPost() As ActionResult
        Return View()
    End Function

End Class
