Imports System.Net
Imports System.Web.Mvc
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports OATH
Imports System.Text
Imports System.Configuration
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Net.Mail
Imports System.Globalization
Imports System.DirectoryServices.Protocols
Imports PasswordstateMobile.Duo

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

#Region "Duo Authentication Mobile Related Methods"

    ''' <summary>
    ''' Starts a Duo SMS login for a mobile client and answers with JSON, or with the device-picker
    ''' partial view. It reads the Duo keys, then looks up the local account by Duo username and
    ''' fills the session from it. Next it calls Duo preauth and, if Duo allows it, calls auth with
    ''' factor sms. It stores the returned txid in the session. Failures are audited and alerted,
    ''' and the response is built from the defaults set below.
    ''' </summary>
    <HttpPost()> _
    Public Function SendDuoSMS(ByVal Username As String, ByVal Passcode As String, ByVal SelectedDeviceId As String) As ActionResult

        ' These defaults are what the caller gets on any path that doesn't overwrite them. One
        ' such path is preauth returning no "result" key; another is auth returning no "txid". In
        ' both cases Success stays False and the message stays "Duo Username Not Known."
        Dim jsonResponse As New JsonResponse
        jsonResponse.Success = False
        jsonResponse.Message = "Duo Username Not Known."
        jsonResponse.ReturnFlag = ""

        ' Any non-empty maintenance user id blocks the request before the session or database is
        ' touched. A separate response object is returned, so the defaults above are never sent
        ' here.
        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim jsonResponseMaintenanceMode As New JsonResponse
            jsonResponseMaintenanceMode.Success = False
            jsonResponseMaintenanceMode.Message = "Maintenance Mode Enabled"
            jsonResponseMaintenanceMode.ReturnFlag = ""

            Return Json(jsonResponseMaintenanceMode)
        End If

        ' The txid is cleared before any work, so a txid from an earlier attempt in the same
        ' session does not survive when this attempt fails or returns early.
        Session.Item("txid") = ""

        Dim sql As String = ""
        Dim IPAddress As String = ""
        Dim ikey As String = ""
        Dim skey As String = ""
        Dim host As String = ""

        ' The connection string from configuration gets the SQLNCLI11 provider prefixed, because
        ' it is opened through OLE DB rather than SqlClient.
        Using conn As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()

            sql = "SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM [SystemSettings]"

            Dim command As New OleDb.OleDbCommand(sql, conn)

            ' Run the query and get the results into a data reader
            Dim reader = command.ExecuteReader()

            ' Read each Row of results 
            If reader.HasRows Then
                While reader.Read()
                    ' Each stored Duo value goes through Common.CheckNullByte and then
                    ' AES_Decrypt. If the settings table held several rows, the values from the
                    ' last row read would be the ones used.
                    ikey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(reader("DuoIntegrationKey")))
                    skey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(reader("DuoSecretKey")))
                    host = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(reader("DuoAPIHostName")))
                End While
            End If

            ' Cleanup our readers and command objects
            reader.Dispose()
            command.Dispose()
        End Using


        ' The host decides the target of every Duo call, so an empty host ends the request early.
        ' This also happens when the settings table has no rows, since host then keeps its empty
        ' initial value.
        If host = "" Then
            jsonResponse.Success = False
            jsonResponse.Message = "Duo API Host not specified."
            Return Json(jsonResponse)
        End If

        ' A blank username is the only case where this method raises the session failure counter.
        ' With a threshold of 5 and a stored count of 4, the count becomes 5, the equality test
        ' matches, and "Brute Force Lockout." is returned. At any other count, "Username cannot be
        ' blank." is returned.
        If Username = "" Then
            ' A valid UserAccount was not returned from the previous method
            Session.Item("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "Username cannot be blank."

            If Session.Item("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."
                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        End If

        ' The address is used only in the audit messages below. A second copy is taken later for
        ' the Duo ipaddr parameter.
        IPAddress = Common.GetIPAddress()

        'Get Duo Username from the PasswordState database
        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            ' The lookup matches on the DuoUserName column, so the username sent by the client is
            ' a Duo username, not a login name. The value is passed as the @DuoUserName parameter
            ' rather than joined into the SQL text.
            sql = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, DuoUserName, CultureInfo "
            sql += "FROM [UserAccounts] "
            sql += "WHERE (DuoUserName = @DuoUserName)"

            Dim command As New SqlCommand(sql, sqlConnection1)
            command.Parameters.AddWithValue("@DuoUserName", Username)

            ' Run the query and get the results into a data reader
            Dim reader = command.ExecuteReader()

            ' Every matching row overwrites the session keys, so with duplicate Duo usernames the
            ' last row read wins. QueryUserAccountPolicySettings runs once per row. The session
            ' holds the account data before Duo has approved anything.
            If reader.HasRows Then
                While reader.Read()

                    Session.Item("UserID") = reader("UserID").ToString
                    Session.Item("FirstName") = reader("FirstName").ToString
                    Session.Item("Surname") = reader("Surname").ToString

                    Session.Item("MobileHomePage") = reader("MobileHomePage").ToString
                    Session.Item("MobileMaxRecords") = reader("MobileMaxRecords").ToString

                    QueryUserAccountPolicySettings(Session.Item("UserID")) ' Need to query and set the "SecurityLevel" ( Lowest, Med, Highest ) of the account               

                    Session.Item("DuoUserName") = reader("DuoUserName").ToString
                    Session.Item("UserCultureInfo") = reader("CultureInfo").ToString
                End While

                ' A client is built from the decrypted integration key, secret key and host. One
                ' parameter dictionary is reused for preauth and auth, so username and ipaddr are
                ' sent with both calls.
                Dim duoApi As New Duo.DuoApi(ikey, skey, host)
                Dim paramters = New Dictionary(Of String, String)

                paramters.Item("username") = Username
                Dim tmpIPAddress As String = Common.GetIPAddress()
                paramters.Item("ipaddr") = tmpIPAddress

                ' Preauth returns a result and, for enrollable users, a devices list. Only "auth"
                ' and "allow" continue, compared case-insensitively. Any other value takes the
                ' failure branch further down.
                Dim response = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramters)
                If response.ContainsKey("result") Then
                    If response("result").ToString().ToLower() = "auth" Or response("result").ToString().ToLower() = "allow" Then

                        ' The factor is sms, and async=1 makes Duo return a txid at once instead
                        ' of waiting for the user. The txid stored in the session is what later
                        ' status checks can use.
                        paramters.Item("factor") = "sms"
                        paramters.Item("async") = "1"

                        ' When the client already chose a device, for example after picking from
                        ' the device list, preauth's device data is skipped and that device id
                        ' goes straight to auth.
                        If SelectedDeviceId <> "" Then
                            paramters.Item("device") = SelectedDeviceId

                            Dim responseAuth2 = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramters)
                            If responseAuth2.ContainsKey("txid") Then

                                Session.Item("txid") = responseAuth2("txid").ToString()

                                jsonResponse.Success = True
                                jsonResponse.Message = "SMS Sent"
                            End If

                        Else
                            ' These lists start empty, so a preauth response with no "devices" key
                            ' gives zero valid devices. The request then falls through to the
                            ' "auto" device.
                            Dim tmp2 As New ArrayList()
                            Dim validDevice As New ArrayList()

                            ' The preauth dictionary is scanned for the "devices" entry. Its value
                            ' is assigned to an ArrayList through late binding.
                            For Each result In response
                                Dim kvp = DirectCast(result, KeyValuePair(Of String, Object))
                                If kvp.Key = "devices" Then
                                    tmp2 = kvp.Value
                                End If
                            Next

                            For i As Integer = 0 To tmp2.Count - 1
                                ' A device is kept only if it has a non-empty "number". For
                                ' example, devices [A with "+1…", B with no number] give one valid
                                ' device, so the code goes on with device "auto" instead of
                                ' showing a list.
                                If tmp2(i).ContainsKey("number") AndAlso tmp2(i)("number") <> "" Then
                                    validDevice.Add(tmp2(i))
                                End If
                            Next

                            ' The picker is built only when at least two devices have numbers.
                            ' With zero or one, Duo is asked to choose by sending "auto".
                            If validDevice.Count > 1 Then
                                'Build a string of devices to return to the client, which will be appending to the DOM
                                Dim sb As New StringBuilder
                                Dim countValidDevice As Integer = 0

                                sb.AppendFormat("<div id='devicesList'><table id='tableDevices'>")
                                For i As Integer = 0 To validDevice.Count - 1
                                    ' The device id is placed inside the onclick call, with &#34;
                                    ' standing for the double quotes within the single-quoted
                                    ' attribute. "sms" is passed as the second argument. Format
                                    ' item {0} becomes the "Device: " label and {1} the phone
                                    ' number.
                                    sb.AppendFormat("<tr><td>{0}</td><td>{1}</td><td><a data-role='button' class='nav-button km-widget km-button' onclick='UseThisDevice(&#34;" + validDevice(i)("device") + "&#34;,&#34;sms&#34;)'><span class='km-text'>Use Device</span></a></td></tr>", "Device: ", validDevice(i)("number"))
                                    countValidDevice += 1
                                Next
                                sb.AppendFormat("</table></div>")

                                If countValidDevice = 1 Then
                                    paramters.Item("device") = "auto"
                                Else
                                    ' The markup travels through ViewBag to the _DevicesList view
                                    ' rather than through JSON. The client therefore gets HTML on
                                    ' this path.
                                    ViewBag.Devices = sb.ToString

                                    ' Both branches return the same partial view and end the
                                    ' request before auth. No txid is set, and jsonResponse is not
                                    ' sent.
                                    If Request.Url.AbsoluteUri.IndexOf("LoginDuoPushPost") > -1 Then
                                        jsonResponse.Success = True
                                        Return PartialView("_DevicesList")
                                    Else
                                        jsonResponse.Success = True
                                        Return PartialView("_DevicesList")
                                    End If
                                End If
                            Else
                                paramters.Item("device") = "auto"
                            End If

                            ' At this point device is either the chosen id path's "auto" or was
                            ' set just above. Auth is then called with factor, async and device
                            ' added to the preauth parameters.
                            If paramters.Item("device") <> "" Then
                                Dim responseAuth2 = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramters)
                                If responseAuth2.ContainsKey("txid") Then
                                    Session.Item("txid") = responseAuth2("txid").ToString()

                                    jsonResponse.Success = True
                                    jsonResponse.Message = "SMS Sent"
                                End If
                            Else
                                'No valid phone number, so redirect back with error message that Duo has not been setup with Phone Numbers
                                Session.Item("UserID") = Username
                                Session.Item("FirstName") = "Unknown"
                                Session.Item("Surname") = "Unknown"

                                ' The audit text includes the client IP and the selected device
                                ' id. The failure is also sent through the failed-login alert for
                                ' the mobile client.
                                Common.AddAuditing("Login Attempt Failed", "Failed 'Duo SMS Authentication' login attempt for Username '" & Username & "' from the IP Address '" & IPAddress & "'. The Device '" & SelectedDeviceId & " could not be found for their account.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                jsonResponse.Message = "Device not found."

                                Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
                            End If
                        End If
                    Else
                        ' Reached when preauth returns a result other than auth or allow, such as
                        ' deny or enroll. Because the session UserID was set to Username just
                        ' before, the audit message shows the username.
                        Session.Item("UserID") = Username
                        Session.Item("FirstName") = "Unknown"
                        Session.Item("Surname") = "Unknown"

                        Common.AddAuditing("Login Attempt Failed", "Failed 'Duo SMS Authentication' login attempt for UserID '" & Session.Item("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                        Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")

                        jsonResponse.Message = "Incorrect Login Details. Please try again."
                    End If
                End If
            Else
                ' Reached when no UserAccounts row has this Duo username. Duo is never called in
                ' this case, and the failure is audited and alerted in the same way as a Duo
                ' denial.
                Session.Item("UserID") = Username
                Session.Item("FirstName") = "Unknown"
                Session.Item("Surname") = "Unknown"

                Common.AddAuditing("Login Attempt Failed", "Failed 'Duo SMS Authentication' login attempt for Username '" & Username & "' from the IP Address '" & IPAddress & "'. This Duo Username is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                jsonResponse.Message = "Incorrect Login Details. Please try again."
                Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")

            End If

            reader.Dispose()

        End Using

        ' This check runs after every path that reaches it, successful sends included. With a
        ' threshold of 3 and a session count of 3, even an "SMS Sent" result is replaced by the
        ' lockout message and Success becomes False.
        If Session.Item("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        Return Json(jsonResponse)

    End Function

    ''' <summary>
    ''' Starts a Duo phone-call login. It follows the same settings, account, preauth and auth
    ''' sequence as the SMS action, but with factor "phone" and the message "Phone Call Connected".
    ''' Audit texts name 'Duo Phone Call', and picker buttons pass "phone" so the client can repeat
    ''' the request with the chosen device.
    ''' </summary>
    <HttpPost()> _
    Public Function SendDuoCall(ByVal Username As String, ByVal Passcode As String, ByVal SelectedDeviceId As String) As ActionResult

        Dim jsonResponse As New JsonResponse
        jsonResponse.Success = False
        jsonResponse.Message = "Duo Username Not Known."
        jsonResponse.ReturnFlag = ""

        ' The maintenance check comes first, so no session key, database row or Duo call is
        ' touched while maintenance mode is on.
        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim jsonResponseMaintenanceMode As New JsonResponse
            jsonResponseMaintenanceMode.Success = False
            jsonResponseMaintenanceMode.Message = "Maintenance Mode Enabled"
            jsonResponseMaintenanceMode.ReturnFlag = ""

            Return Json(jsonResponseMaintenanceMode)
        End If

        ' Clearing the txid here means a caller that reads it after a failed call finds it empty
        ' rather than holding an older transaction.
        Session.Item("txid") = ""

        Dim sql As String = ""
        Dim IPAddress As String = ""
        Dim ikey As String = ""
        Dim skey As String = ""
        Dim host As String = ""

        ' The Duo credentials are read again on every request instead of being cached, so changes
        ' to the settings row apply to the next call.
        Using conn As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()

            sql = "SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM [SystemSettings]"

            Dim command As New OleDb.OleDbCommand(sql, conn)

            ' Run the query and get the results into a data reader
            Dim reader = command.ExecuteReader()

            ' Read each Row of results 
            If reader.HasRows Then
                While reader.Read()
                    ikey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(reader("DuoIntegrationKey")))
                    skey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(reader("DuoSecretKey")))
                    host = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(reader("DuoAPIHostName")))
                End While
            End If

            ' Cleanup our readers and command objects
            reader.Dispose()
            command.Dispose()
        End Using


        If host = "" Then
            jsonResponse.Success = False
            jsonResponse.Message = "Duo API Host not specified."
            Return Json(jsonResponse)
        End If

        ' The counter is shared with the SMS action through the same session key. Blank usernames
        ' on either action therefore count toward one threshold.
        If Username = "" Then
            ' A valid UserAccount was not returned from the previous method
            Session.Item("LoginFailureCount") += 1
            jsonResponse.Success = False
            jsonResponse.Message = "Username cannot be blank."

            If Session.Item("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."
                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        End If

        IPAddress = Common.GetIPAddress()

        'Get Duo Username from the PasswordState database
        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            sql = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, DuoUserName, CultureInfo "
            sql += "FROM [UserAccounts] "
            sql += "WHERE (DuoUserName = @DuoUserName)"

            Dim command As New SqlCommand(sql, sqlConnection1)
            command.Parameters.AddWithValue("@DuoUserName", Username)

            ' Run the query and get the results into a data reader
            Dim reader = command.ExecuteReader()

            ' Session values are filled from the account before Duo answers. The failure branches
            ' below reset UserID and the names but leave MobileHomePage, MobileMaxRecords,
            ' DuoUserName and UserCultureInfo as loaded.
            If reader.HasRows Then
                While reader.Read()

                    Session.Item("UserID") = reader("UserID").ToString
                    Session.Item("FirstName") = reader("FirstName").ToString
                    Session.Item("Surname") = reader("Surname").ToString

                    Session.Item("MobileHomePage") = reader("MobileHomePage").ToString
                    Session.Item("MobileMaxRecords") = reader("MobileMaxRecords").ToString

                    QueryUserAccountPolicySettings(Session.Item("UserID")) ' Need to query and set the "SecurityLevel" ( Lowest, Med, Highest ) of the account               

                    Session.Item("DuoUserName") = reader("DuoUserName").ToString
                    Session.Item("UserCultureInfo") = reader("CultureInfo").ToString
                End While

                Dim duoApi As New Duo.DuoApi(ikey, skey, host)
                Dim paramters = New Dictionary(Of String, String)

                paramters.Item("username") = Username
                Dim tmpIPAddress As String = Common.GetIPAddress()
                paramters.Item("ipaddr") = tmpIPAddress

                ' The preauth call is the same as for SMS. Whether a phone call is possible is
                ' decided only by the device filtering and the auth response below.
                Dim response = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramters)
                If response.ContainsKey("result") Then
                    If response("result").ToString().ToLower() = "auth" Or response("result").ToString().ToLower() = "allow" Then

                        ' With factor phone and async=1, Duo places the call and returns a txid
                        ' without waiting for the user to answer.
                        paramters.Item("factor") = "phone"
                        paramters.Item("async") = "1"

                        ' A non-empty SelectedDeviceId skips preauth's device list. Duo then
                        ' receives the client's device id unchanged.
                        If SelectedDeviceId <> "" Then
                            paramters.Item("device") = SelectedDeviceId

                            Dim responseAuth2 = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramters)
                            If responseAuth2.ContainsKey("txid") Then

                                Session.Item("txid") = responseAuth2("txid").ToString()

                                jsonResponse.Success = True
                                jsonResponse.Message = "Phone Call Connected"
                            End If

                        Else

                            Dim tmp2 As New ArrayList()
                            Dim validDevice As New ArrayList()

                            For Each result In response
                                Dim kvp = DirectCast(result, KeyValuePair(Of String, Object))
                                If kvp.Key = "devices" Then
                                    tmp2 = kvp.Value
                                End If
                            Next

                            For i As Integer = 0 To tmp2.Count - 1
                                ' The same filter as SMS applies: a device must have a non-empty
                                ' number to be offered or to count toward showing the picker.
                                If tmp2(i).ContainsKey("number") AndAlso tmp2(i)("number") <> "" Then
                                    validDevice.Add(tmp2(i))
                                End If
                            Next

                            If validDevice.Count > 1 Then
                                'Build a string of devices to return to the client, which will be appending to the DOM
                                Dim sb As New StringBuilder
                                Dim countValidDevice As Integer = 0

                                sb.AppendFormat("<div id='devicesList'><table id='tableDevices'>")
                                For i As Integer = 0 To validDevice.Count - 1
                                    ' The second argument to the client function is "phone", so a
                                    ' choice made in this list continues as a call rather than an
                                    ' SMS.
                                    sb.AppendFormat("<tr><td>{0}</td><td>{1}</td><td><a data-role='button' class='nav-button km-widget km-button' onclick='UseThisDevice(&#34;" + validDevice(i)("device") + "&#34;,&#34;phone&#34;)'><span class='km-text'>Use Device</span></a></td></tr>", "Device: ", validDevice(i)("number"))
                                    countValidDevice += 1
                                Next
                                sb.AppendFormat("</table></div>")

                                If countValidDevice = 1 Then
                                    paramters.Item("device") = "auto"
                                Else
                                    ViewBag.Devices = sb.ToString

                                    If Request.Url.AbsoluteUri.IndexOf("LoginDuoPushPost") > -1 Then
                                        jsonResponse.Success = True
                                        Return PartialView("_DevicesList")
                                    Else
                                        jsonResponse.Success = True
                                        Return PartialView("_DevicesList")
                                    End If
                                End If
                            Else
                                paramters.Item("device") = "auto"
                            End If

                            ' On success, the txid replaces the empty value set at the start and
                            ' Success becomes True. Without a txid in the reply, the default
                            ' failure response is kept.
                            If paramters.Item("device") <> "" Then
                                Dim responseAuth2 = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramters)
                                If responseAuth2.ContainsKey("txid") Then
                                    Session.Item("txid") = responseAuth2("txid").ToString()

                                    jsonResponse.Success = True
                                    jsonResponse.Message = "Phone Call Connected"
                                End If
                            Else
                                'No valid phone number, so redirect back with error message that Duo has not been setup with Phone Numbers
                                Session.Item("UserID") = Username
                                Session.Item("FirstName") = "Unknown"
                                Session.Item("Surname") = "Unknown"

                                Common.AddAuditing("Login Attempt Failed", "Failed 'Duo Phone Call' login attempt for Username '" & Username & "' from the IP Address '" & IPAddress & "'. The Device '" & SelectedDeviceId & " could not be found for their account.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                jsonResponse.Message = "Device not found."

                                Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
                            End If
                        End If
                    Else
                        Session.Item("UserID") = Username
                        Session.Item("FirstName") = "Unknown"
                        Session.Item("Surname") = "Unknown"

                        Common.AddAuditing("Login Attempt Failed", "Failed 'Duo Phone Call' login attempt for UserID '" & Session.Item("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                        Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")

                        jsonResponse.Message = "Incorrect Login Details. Please try again."
                    End If
                End If
            Else
                Session.Item("UserID") = Username
                Session.Item("FirstName") = "Unknown"
                Session.Item("Surname") = "Unknown"

                Common.AddAuditing("Login Attempt Failed", "Failed 'Duo Phone Call' login attempt for Username '" & Username & "' from the IP Address '" & IPAddress & "'. This Duo Username is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                jsonResponse.Message = "Incorrect Login Details. Please try again."
                Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")

            End If

            reader.Dispose()

        End Using

        ' The lockout test uses >= here but = in the blank-username branch. Once the count passes
        ' the threshold, this check alone produces the lockout response.
        If Session.Item("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        Return Json(jsonResponse)

    End Function
#End Region

    ''' <summary>
    ''' Renders the view with its default name. The Duo actions return it as a partial, and the
    ''' picker markup it shows comes from ViewBag.Devices.
    ''' </summary>
    Public Function _DevicesList() As ActionResult
        Return View()
    End Function

End Class
