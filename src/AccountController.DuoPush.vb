Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports PasswordstateMobile.Passwordstate
Imports System.Web.Security
Imports System.Web.Mvc
Imports System.Configuration
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports OATH.Net
Imports Ais.Net.Radius
Imports PasswordstateMobile.Duo
Imports Newtonsoft.Json

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

    <System.Web.Mvc.HttpPost()>
    Function SendDuoPush(ByVal Username As String, ByVal Passcode As String, ByVal SelectedDeviceId As String) As ActionResult

        ' Default reply, used as-is when preauth returns no "result" key or a push call returns no
        ' "txid".
        Dim jsonResponse As New JsonResponse With {
            .Success = False,
            .Message = "Duo Username Not Known.",
            .ReturnFlag = ""
        }

        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim jsonResponse2 As New JsonResponse With {
                .Success = False,
                .Message = "Maintenance Mode Enabled",
                .ReturnFlag = ""
            }

            Return Json(jsonResponse2)
        End If

        ' Checked before any database or Duo work, so a locked-out session costs nothing further;
        ' the count persists in session across posts.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        ' Clears any earlier transaction so LoginDuoPush cannot poll a stale push if this attempt
        ' fails before a new txid is stored.
        Session("txid") = ""

        Dim sSQL As String = ""
        Dim sDuoIntegrationKey As String = ""
        Dim sDuoSecretKey As String = ""
        Dim sDuoAPIHostName As String = ""

        ' The OLE DB provider name is prefixed to the same connection string the SqlConnection
        ' below uses unchanged.
        Using connection As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            sSQL = "SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM [SystemSettings]"

            Dim oCommand As OleDbCommand = New OleDbCommand(sSQL, connection)

            Dim oDataReader As OleDbDataReader = oCommand.ExecuteReader

            ' With no SystemSettings row all three values stay "", which the host check below
            ' turns into an error; with several rows the last row wins.
            If oDataReader.HasRows = True Then
                Do While oDataReader.Read()
                    ' The three Duo values are stored encrypted and decrypted through
                    ' Crypto.AES_Decrypt after CheckNullByte.
                    sDuoIntegrationKey = Crypto.AES_Decrypt(CheckNullByte(oDataReader("DuoIntegrationKey"))) ' We need to decrypt the value
                    sDuoSecretKey = Crypto.AES_Decrypt(CheckNullByte(oDataReader("DuoSecretKey"))) ' We need to decrypt the value
                    sDuoAPIHostName = Crypto.AES_Decrypt(CheckNullByte(oDataReader("DuoAPIHostName"))) ' We need to decrypt the value
                Loop
            End If
            oDataReader.Dispose()
            oCommand.Dispose()

        End Using


        ' Only the host is checked; empty keys would still reach DuoApi.
        If sDuoAPIHostName = "" Then
            jsonResponse.Success = False
            jsonResponse.Message = "Duo API Host not specified."
            Return Json(jsonResponse)
        End If

        '=============================
        ' Check if they haven't supplied Username as well. 
        '=============================
        If Username = "" Then
            ' Only a blank username raises the failure count in this method. With
            ' MobileBrutForceAttempts = 5 and a count of 4, this post makes it 5 and the lockout
            ' reply below is returned instead of the blank-name message.
            Session("LoginFailureCount") += 1

            jsonResponse.Success = False
            jsonResponse.Message = "Username cannot be blank."

            ' Once the count reaches MobileBrutForceAttempts, every blank post returns
            ' "Brute Force Lockout.".
            If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
                jsonResponse.Success = False
                jsonResponse.Message = "Brute Force Lockout."
                Return Json(jsonResponse)
            End If

            Return Json(jsonResponse)
        End If

        ' Used only in audit text; a second lookup at the preauth step supplies the address sent
        ' to Duo.
        Dim sIPAddress As String = GetIPAddress()

        ' First we need to check if the Duo Username has been specified against any User Account
        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            connection.Open()

            Dim command As New SqlCommand(sSQL, connection)
            Dim oDataReader As SqlDataReader

            sSQL = "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, DuoUserName, CultureInfo "
            sSQL += "FROM [UserAccounts] "
            sSQL += "WHERE (DuoUserName = @DuoUserName)"

            ' Replaces the command built just above, which still held the SystemSettings query
            ' text.
            command = New SqlCommand(sSQL, connection)

            ' Parameterised, so the typed name is never spliced into the SQL.
            command.Parameters.AddWithValue("@DuoUserName", Username)

            oDataReader = command.ExecuteReader

            If oDataReader.HasRows Then

                ' If several accounts share the Duo username, each row overwrites the session
                ' values and the last row read stays.
                While oDataReader.Read()
                    Session("UserID") = oDataReader("UserID").ToString()
                    Session("FirstName") = oDataReader("FirstName").ToString()
                    Session("Surname") = oDataReader("Surname").ToString()
                    Session("MobileHomePage") = oDataReader("MobileHomePage").ToString()
                    Session("MobileMaxRecords") = oDataReader("MobileMaxRecords").ToString()

                    ' Called per row, once Session("UserID") holds that row's id.
                    QueryUserAccountPolicySettings(Session("UserID"))

                    Session("DuoUserName") = oDataReader("DuoUserName").ToString()

                    Session("UserCultureInfo") = oDataReader("CultureInfo").ToString()
                End While


                Dim duoApi As New Duo.DuoApi(sDuoIntegrationKey, sDuoSecretKey, sDuoAPIHostName)

                Dim parameters As New Dictionary(Of String, String)
                ' Duo receives the name exactly as typed, the same value matched against
                ' DuoUserName.
                parameters("username") = Username

                Dim sUserIPAddress As String = GetIPAddress()
                parameters("ipaddr") = sUserIPAddress

                ' Preauth reports whether Duo will let this user authenticate and lists their
                ' devices under "devices".
                Dim results As Object = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", parameters)


                If results.ContainsKey("result") Then

                    ' Duo's "auth" means a second factor is needed and "allow" means none is; both
                    ' go on to the push, while any other result falls to the failure branch.
                    If results("result").ToString().ToLower() = "auth" Or results("result").ToString().ToLower = "allow" Then
                        ' Account is good to go, so we'll send the push request. 

                        parameters("factor") = "push"
                        ' Async makes Duo return a txid at once rather than waiting for the user
                        ' to answer, which is what LoginDuoPush polls.
                        parameters("async") = "1"

                        If SelectedDeviceId <> "" Then
                            ' if we have a SelectedDeviceId, then we'll just send to that device. 
                            parameters("device") = SelectedDeviceId

                            Dim pushResults As Object = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", parameters)

                            If pushResults.ContainsKey("txid") Then

                                Session("txid") = pushResults("txid").ToString()

                                jsonResponse.Success = True
                                jsonResponse.Message = "Push Notification Sent"
                            End If

                        Else

                            ' Let's be a bit smart about this, and if they only have one device then push to that one - Only one push will be sent. 
                            Dim devices As New ArrayList

                            ' Devices stays empty if preauth returned no "devices" key, which then
                            ' falls through to "auto".
                            For Each pair As KeyValuePair(Of String, Object) In results
                                If pair.Key = "devices" Then
                                    devices = pair.Value
                                End If
                            Next

                            ' One or zero listed devices skip the picker and let Duo choose with
                            ' "auto".
                            If devices.Count > 1 Then

                                'Build a table for each device possible
                                Dim tableDevices As New StringBuilder

                                tableDevices.AppendFormat("<div id='devicesList'><table id='tableDevices'>")
                                Dim deviceIndex As Integer = 0
                                ' Only devices carrying a "number" key become rows and are
                                ' counted. For three devices where two have "number", deviceIndex
                                ' ends at 2 and the picker is returned; if only one has it,
                                ' deviceIndex is 1 and "auto" is used.
                                For counter As Integer = 0 To devices.Count - 1
                                    If devices(counter).ContainsKey("number") Then
                                        If devices(counter)("number") <> "" Then
                                            ' The row shows the phone number, or the device name
                                            ' when the number is blank, and its button posts the
                                            ' device id back through UseThisDevice with the "push"
                                            ' factor; &#34; is the HTML entity for a double quote
                                            ' inside the onclick attribute.
                                            tableDevices.AppendFormat("<tr><td>{0}</td><td>{1}</td><td><a data-role='button' class='nav-button km-widget km-button' onclick='UseThisDevice(&#34;" + devices(counter)("device") + "&#34;,&#34;push&#34;)'><span class='km-text'>Use Device</span></a></td></tr>", "Device: ", devices(counter)("number"))
                                        Else
                                            tableDevices.AppendFormat("<tr><td>{0}</td><td>{1}</td><td><a data-role='button' class='nav-button km-widget km-button' onclick='UseThisDevice(&#34;" + devices(counter)("device") + "&#34;,&#34;push&#34;)'><span class='km-text'>Use Device</span></a></td></tr>", "Device: ", devices(counter)("name"))
                                        End If

                                        deviceIndex += 1
                                    End If
                                Next
                                tableDevices.AppendFormat("</table></div>")


                                If deviceIndex = 1 Then
                                    parameters("device") = "auto"
                                Else
                                    ' The _DevicesList partial view renders this markup, and the
                                    ' request ends here with no push sent.
                                    ViewBag.Devices = tableDevices.ToString()

                                    If Request.Url.AbsoluteUri.IndexOf("LoginDuoPushPost") > -1 Then
                                        jsonResponse.Success = True
                                        Return PartialView("_DevicesList")
                                    Else
                                        jsonResponse.Success = True
                                        Return PartialView("_DevicesList")
                                    End If
                                End If

                            Else
                                parameters("device") = "auto"
                            End If

                            ' Reached only when no device was selected; a non-empty device means a
                            ' push can be sent.
                            If parameters("device") <> "" Then
                                ' We have found a device to send to
                                Dim pushResults As Object = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", parameters)

                                If pushResults.ContainsKey("txid") Then

                                    ' Stored for LoginDuoPush to poll; Success is set only when
                                    ' Duo returned a txid.
                                    Session("txid") = pushResults("txid").ToString()

                                    jsonResponse.Success = True
                                    jsonResponse.Message = "Push Notification Sent"
                                End If
                            Else
                                ' They have configured a device, but its become invalid in API - Send back to login page with message
                                Session("UserID") = Username
                                Session("FirstName") = "Unknown"
                                Session("Surname") = "Unknown"
                                AddAuditing("Login Attempt Failed", "Failed 'Duo Push Authentication' login attempt for Username '" + Username + "' from the IP Address '" + sIPAddress + "'. The Device '" + SelectedDeviceId + " could not be found for their account.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                                jsonResponse.Message = "Device not found."
                                SendFailedLoginAttemptAlert(Username, "Mobile Client")
                            End If
                        End If


                    Else
                        ' Overwrites the account details loaded above, so a preauth denial or
                        ' enrolment result leaves no real identity in the session.
                        Session("UserID") = Username
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"

                        AddAuditing("Login Attempt Failed", "Failed 'Duo Push Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & sIPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                        SendFailedLoginAttemptAlert(Username, "Mobile Client")
                        jsonResponse.Message = "Incorrect Login Details. Please try again."
                    End If

                End If

            Else
                ' Reached when no account has this Duo username; Duo is not contacted at all.
                Session("UserID") = Username
                Session("FirstName") = "Unknown"
                Session("Surname") = "Unknown"

                AddAuditing("Login Attempt Failed", "Failed 'Duo Push Authentication' login attempt for Username '" + Username + "' from the IP Address '" + sIPAddress + "'. This Duo Username is not currently recorded in the database.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                jsonResponse.Message = "Incorrect Login Details. Please try again."

                SendFailedLoginAttemptAlert(Username, "Mobile Client")
            End If

            ' The reader is disposed only after every branch that uses it has finished.
            oDataReader.Dispose()

        End Using

        ' Runs after the Duo steps and replaces their message with the lockout reply when the
        ' count equals the limit exactly.
        If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        Return Json(jsonResponse)

    End Function

    ''' <summary>
    ''' Scans each device dictionary's pairs, remembering its "device" value and comparing its
    ''' "name" case-insensitively with DeviceName. The first match wins and "" comes back when none
    ''' matches. For [{device:"DPX1", name:"Phone"}] and "phone" the result is "DPX1", provided
    ''' "device" is enumerated before "name" in that dictionary.
    ''' </summary>
    Function GetDeviceID(Devices As ArrayList, DeviceName As String) As String
        Dim DeviceID As String = ""

        Dim deviceChecking As String = ""
        For Each item As Object In Devices
            For Each key As KeyValuePair(Of String, Object) In item

                If key.Key.ToString() = "device" Then
                    deviceChecking = key.Value.ToString()
                End If

                If key.Key.ToString() = "name" Then
                    ' Once an id is found, later devices with the same name cannot replace it.
                    If DeviceID = "" Then
                        If key.Value.ToString().ToLower = DeviceName.ToLower() Then
                            DeviceID = deviceChecking
                        End If

                    End If

                End If
            Next
            ' Reset per device so one device's id never pairs with the next device's name.
            deviceChecking = ""
        Next


        Return DeviceID

    End Function


    <System.Web.Mvc.HttpPost()>
    Function LoginDuoPush() As ActionResult

        ' Returned unchanged when Duo's status result is missing or is a value other than waiting,
        ' deny or allow.
        Dim jsonResponse As New JsonResponse With {
            .Success = False,
            .Message = "Dou Authentication Failed.",
            .ReturnFlag = ""
        }

        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If


        Dim sSQL As String = ""
        Dim sIPAddress As String = ""
        Dim sDuoIntegrationKey As String = ""
        Dim sDuoSecretKey As String = ""
        Dim sDuoAPIHostName As String = ""

        ' First we need to get the required Duo Authentication params
        Using connection As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            sSQL = "SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM [SystemSettings]"

            Dim oCommand As OleDbCommand = New OleDbCommand(sSQL, connection)

            Dim oDataReader As OleDbDataReader = oCommand.ExecuteReader

            If oDataReader.HasRows = True Then
                Do While oDataReader.Read()
                    sDuoIntegrationKey = Crypto.AES_Decrypt(CheckNullByte(oDataReader("DuoIntegrationKey"))) ' We need to decrypt the value
                    sDuoSecretKey = Crypto.AES_Decrypt(CheckNullByte(oDataReader("DuoSecretKey"))) ' We need to decrypt the value
                    sDuoAPIHostName = Crypto.AES_Decrypt(CheckNullByte(oDataReader("DuoAPIHostName"))) ' We need to decrypt the value
                Loop
            End If
            oDataReader.Dispose()
            oCommand.Dispose()

        End Using


        sIPAddress = GetIPAddress()
        Dim duoApi As New Duo.DuoApi(sDuoIntegrationKey, sDuoSecretKey, sDuoAPIHostName)

        Dim parameters As New Dictionary(Of String, String)
        ' The transaction id ties this status check to the push sent earlier in the same session.
        parameters("txid") = Session("txid")

        Dim sUserIPAddress As String = GetIPAddress()
        parameters("ipaddr") = sUserIPAddress

        ' An empty txid means no push succeeded in this session, so Duo is not called.
        If Session("txid") = "" Then
            jsonResponse.Message = "Push Not Sent Yet"
        Else
            ' A GET returns the current state of the push rather than waiting for the user's
            ' answer.
            Dim results As Object = duoApi.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", parameters)

            If results.ContainsKey("result") Then

                Select Case results("result").ToString().ToLower()
                    Case "waiting"
                        ' Not final; the client keeps polling until Duo reports allow or deny.
                        jsonResponse.Message = "Waiting for Acceptance"

                    Case "deny"
                        ' Only the name fields are cleared, so the audit entry and alert still
                        ' carry the Duo user's UserID.
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"

                        jsonResponse.Message = "Dou Authentication Failed"
                        AddAuditing("Login Attempt Failed", "Failed 'Duo Push Authentication' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & sIPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)
                        SendFailedLoginAttemptAlert(Session("UserID"), "Duo Push Authentication")
                    Case "allow"
                        ' The False argument gives a session cookie rather than a persistent one,
                        ' so the login ends when the browser closes.
                        FormsAuthentication.SetAuthCookie(Session("UserID"), False)

                        jsonResponse.Success = True
                        jsonResponse.Message = "Login Successful"
                        ' The client uses this to open the user's chosen mobile home page.
                        jsonResponse.ReturnFlag = Session("MobileHomePage")

                        AddAuditing("Login Attempt Succeeded", "Successful 'Duo Push Authentication' login for UserID '" & Session("UserID") & "' from the IP Address '" & sIPAddress & "'.", 0, 0, ENM_AUDITPRIORITY.NORMAL)

                End Select

            End If
        End If

        ' Same exact-limit lockout override as in SendDuoPush, applied after any status handling.
        If Session("LoginFailureCount") = SystemSettings.MobileBrutForceAttempts Then
            jsonResponse.Success = False
            jsonResponse.Message = "Brute Force Lockout."
            Return Json(jsonResponse)
        End If

        Return Json(jsonResponse)


    End Function

End Class
