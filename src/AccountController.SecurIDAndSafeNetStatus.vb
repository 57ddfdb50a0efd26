Imports System.Data.SqlClient
Imports System.Web.Mvc
Imports System.Web.Security
Imports System.Net
Imports System.IO
Imports System.Net.Security
Imports System.Web
Imports System.Web.Script.Serialization


Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

    '
    ' POST: /Account/LoginSecurID

    <HttpPost()>
    Public Function LoginSecurID(ByVal Username As String, ByVal Passcode As String) As ActionResult
        ' Response starts as a failure with a generic message. Each branch below overwrites only
        ' the fields it needs, so any path that leaves Message or Success alone returns these
        ' defaults. returnValue starts at "0" and is always replaced by the API reply before it is
        ' tested.
        Dim strSQL As String = ""
        Dim IPAddress As String = ""
        Dim returnValue As String = "0"
        Dim Response As New JsonResponse
        Response.Success = False
        Response.Message = "Username or Passcode is invalid."
        Response.ReturnFlag = ""

        ' A non-empty MaintenanceModeUserID refuses every login before the failure counter, the
        ' database or the remote API is touched. A separate response object is returned, so the
        ' default message above is never seen on this path.
        If SystemSettings.MaintenanceModeUserID <> "" Then
            Dim maintenanceModeResponse As New JsonResponse
            maintenanceModeResponse.Success = False
            maintenanceModeResponse.Message = "Maintenance Mode Enabled"
            maintenanceModeResponse.ReturnFlag = ""
            Return Json(maintenanceModeResponse)
        End If

        ' Session("LoginFailureCount") is one per-session counter shared by every login action in
        ' this controller. Once it reaches MobileBrutForceAttempts, requests are refused here
        ' without any credential check. On a fresh session the value is Nothing, which VB late
        ' binding treats as 0, both in this comparison and in the later += 1.
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        End If

        ' A blank Username counts as a failed attempt. The equality test catches the request that
        ' lands exactly on the limit. For example, with a limit of 5 and a counter of 4, the
        ' counter becomes 5 and the lockout message is returned at once; higher values were
        ' already rejected above.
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
        End If

        If Passcode = "" Then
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

        ' The client IP is read once and reused in every audit message this request writes.
        IPAddress = Common.GetIPAddress()

        Using objConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            ' The account is matched on its SecurIDUserID column, so the Username the client sends
            ' is the SecurID name, not the internal UserID. The row's own UserID then becomes the
            ' session identity.
            strSQL &= "SELECT UserID, FirstName, Surname, MobileHomePage, MobileMaxRecords, SecurIDUserID, CultureInfo "
            strSQL &= "FROM [UserAccounts] "
            strSQL &= "WHERE SecurIDUserID = @SecurIDUserID "

            Dim objCommand2 As New SqlCommand(strSQL, objConnection)
            objCommand2.Parameters.AddWithValue("@SecurIDUserID", Username)
            Dim objDataReader2 As SqlDataReader = objCommand2.ExecuteReader()

            If objDataReader2.HasRows Then
                ' If several rows share the same SecurIDUserID, the whole remote check runs once
                ' per row. The last row's outcome is what remains in Response and in session.
                Do While objDataReader2.Read()
                    Session("UserID") = objDataReader2("UserID").ToString()
                    Session("FirstName") = objDataReader2("FirstName").ToString()
                    Session("Surname") = objDataReader2("Surname").ToString()
                    Session("MobileHomePage") = objDataReader2("MobileHomePage").ToString()
                    Session("MobileMaxRecords") = objDataReader2("MobileMaxRecords").ToString()

                    ' processNextS is cleared before each attempt and is set to "True" only when
                    ' the server answers with code 2 below.
                    Session("processNextS") = ""
                    Session("myHandle") = ""

                    ' This must come after UserID is stored in session, because it reads that
                    ' session value as its argument.
                    QueryUserAccountPolicySettings(Session("UserID"))

                    Session("SecurIDUserID") = objDataReader2("SecurIDUserID").ToString()

                    Session("UserCultureInfo") = objDataReader2("CultureInfo").ToString()

                    returnValue = "0"

                    ' Set up the ServicePointManager to support the appropriate TLS versions.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    ' Tell CLR not to validate this request's certificate
                    ' In case you have self hosted CRSF service, the certification is invalid. So we always return true 
                    Dim objRequest As HttpWebRequest = DirectCast(WebRequest.Create(SystemSettings.SiteURL.TrimEnd("/") + "/api/authenticate/SecurID"), HttpWebRequest)
                    objRequest.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function() True)
                    ' The request is a JSON POST to the site's own /api/authenticate/SecurID
                    ' endpoint. TrimEnd("/") keeps a SiteURL ending in a slash from producing a
                    ' double slash.
                    objRequest.ContentType = "text/json"
                    objRequest.Method = "POST"

                    ' The anonymous object serializes to {"UserName":...,"Passcode":...}. The
                    ' request stream must be written and closed, which End Using does, before
                    ' GetResponse is called.
                    Using streamWriter As StreamWriter = New StreamWriter(objRequest.GetRequestStream())
                        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
                        Dim userDetails = New With {.UserName = Username, .Passcode = Passcode}
                        Dim jsondata = serializer.Serialize(userDetails)
                        streamWriter.Write(jsondata)
                    End Using

                    ' HttpWebRequest.GetResponse throws a WebException on a connection failure or
                    ' a non-success HTTP status. No handler here catches it, so it leaves the
                    ' action.
                    Dim objResponse As HttpWebResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
                    Using streamReader As StreamReader = New StreamReader(objResponse.GetResponseStream())
                        returnValue = streamReader.ReadToEnd()
                    End Using

                    returnValue = returnValue.Replace("""", "") ' Remove the quotes from the API response

                    ' Codes -1 and 101 take the unreachable-server path. The session identity
                    ' falls back to the raw Username, with both names set to "Unknown", before the
                    ' failure alert is sent under that name.
                    If returnValue = "-1" Or returnValue = "101" Then
                        Common.AddAuditing("Login Attempt Failed", "Failed 'SecurID' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = Cannot communicate with Authentication Manager Server. Please contact your Security Administrator to investigate.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                        Session("UserID") = Username
                        Session("FirstName") = "Unknown"
                        Session("Surname") = "Unknown"
                        Response.Message = "Failure - RSA Server Not Available."
                        Session("LoginFailureCount") += 1
                        Response.Success = False
                        Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")
                    Else
                        ' The case labels match the ACM_* names in the trailing comments. Every
                        ' code other than "0" is a failure that increments the shared counter.
                        Select Case returnValue
                            Case "0" ' ACM_OK
                                ' Success resets the shared counter to 0, so earlier failures in
                                ' this session stop counting toward lockout. ReturnFlag hands the
                                ' user's MobileHomePage to the client, and the forms cookie is
                                ' non-persistent.
                                Session("LoginFailureCount") = 0
                                FormsAuthentication.SetAuthCookie(Session("UserID"), False)
                                Response.Success = True
                                Response.Message = "Login Successful"
                                Response.ReturnFlag = Session("MobileHomePage")
                                Common.AddAuditing("Login Attempt Succeeded", "Successful 'SecurID' login for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                            Case "1" ' ACM_ACCESS_DENIED
                                Response.Success = False
                                Common.AddAuditing("Login Attempt Failed", "Failed 'SecurID' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = please check your Username, pin or passcode are correct, that you haven't reused a passcode in the past minute, or possibly your SecurID account may be locked.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                Response.Message = "Incorrect Login Details. Please try again."
                                Session("LoginFailureCount") += 1
                                Response.Success = False
                                Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")
                            ' Code 2 keeps the looked-up names in session and sets processNextS,
                            ' and it writes no audit entry. It still counts as a failure.
                            Case "2" ' ACM_NEXT_CODE_REQUIRED
                                Session("processNextS") = "True"
                                Response.Message = "Failure - Next passcode is required. Try Again"
                                Session("LoginFailureCount") += 1
                                Response.Success = False
                                Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")
                            Case "5" ' ACM_NEW_PIN_REQUIRED
                                Common.AddAuditing("Login Attempt Failed", "Failed 'SecurID' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = A new PIN is required for the user's Token.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                Session("UserID") = Username
                                Session("FirstName") = "Unknown"
                                Session("Surname") = "Unknown"
                                Response.Message = "Failure - New Pin Required."
                                Session("LoginFailureCount") += 1
                                Response.Success = False
                                Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")
                            Case Else
                                ' A code of 16 or less indexes the 17-entry list below, where the
                                ' position equals the code. For example, "4" gives strError(4) =
                                ' "ACM_NEXT_CODE_BAD". Blank entries log an empty name. Codes
                                ' above 16 are logged as the raw number instead.
                                If CInt(returnValue) <= 16 Then
                                    Dim strError As New ArrayList
                                    strError.Add("ACM_OK")
                                    strError.Add("ACM_ACCESS_DENIED")
                                    strError.Add("ACM_NEXT_CODE_REQUIRED")
                                    strError.Add("")
                                    strError.Add("ACM_NEXT_CODE_BAD")
                                    strError.Add("ACM_NEW_PIN_REQUIRED")
                                    strError.Add("ACM_NEW_PIN_ACCEPTED")
                                    strError.Add("ACM_NEW_PIN_REJECTED")
                                    strError.Add("ACM_SHELL_OK")
                                    strError.Add("ACM_SHELL_BAD")
                                    strError.Add("ACM_TIME_OK")
                                    strError.Add("")
                                    strError.Add("")
                                    strError.Add("ACM_SUSPECT_ACK")
                                    strError.Add("")
                                    strError.Add("")
                                    strError.Add("ACM_LOG_ACK")

                                    Common.AddAuditing("Login Attempt Failed", "Failed 'SecurID' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = Access denied - Please ask your Security Administrator to investigate reason of '" & strError(CInt(returnValue)) & "'.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)

                                Else
                                    Common.AddAuditing("Login Attempt Failed", "Failed 'SecurID' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = Access denied - Please ask your Security Administrator to investigate. SecurID Error code = " & returnValue & ".", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                                End If

                                ' Every unlisted code resets the identity to the submitted
                                ' Username with "Unknown" names, and returns the raw code in the
                                ' message, for example "Failure - Error = 7".
                                Session("UserID") = Username
                                Session("FirstName") = "Unknown"
                                Session("Surname") = "Unknown"
                                Response.Message = "Failure - Error = " & returnValue
                                Session("LoginFailureCount") += 1
                                Response.Success = False
                                Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")
                        End Select
                    End If

                Loop
            Else
                ' When no row has this SecurID name, the attempt is audited and alerted under the
                ' submitted Username. This path does not change the failure counter.
                Session("UserID") = Username
                Session("FirstName") = "Unknown"
                Session("Surname") = "Unknown"
                Common.AddAuditing("Login Attempt Failed", "Failed 'SecurID' login attempt for Username '" & Username & "' from the IP Address '" & IPAddress & "'. This SecurID Username is not currently recorded in the database.", 0, 0, Common.ENM_AUDITPRIORITY.NORMAL)
                Response.Message = "Incorrect Login Details. Please try again."
                Common.SendFailedLoginAttemptAlert(Username, "Mobile Client")
            End If

            objDataReader2.Dispose()
        End Using

        ' This final check catches the attempt that just raised the counter to the limit. It
        ' replaces any branch's message. For example, with a limit of 3, a wrong passcode moves
        ' the counter from 2 to 3 and the client sees "Brute Force Lockout." instead of "Incorrect
        ' Login Details".
        If Session("LoginFailureCount") >= SystemSettings.MobileBrutForceAttempts Then
            Response.Success = False
            Response.Message = "Brute Force Lockout."
            Return Json(Response)
        End If

        Return Json(Response)
    End Function

    ''' <summary>
    ''' Returns True only when the BSIDAPI client, built from this registry path, reports status 1.
    ''' An exception during construction or during the status check yields False, the same result as
    ''' a server that is down.
    ''' </summary>
    Function PrimaryAuthServerAlive() As Boolean
        Dim isAlive As Boolean = False

        Try
            Dim objOATHConnection As New CRYPTOCard.BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI")
            If objOATHConnection.CheckServerStatus() = 1 Then
                isAlive = True
            End If
        Catch ex As Exception
            Return False
        End Try

        Return isAlive

    End Function

    ''' <summary>
    ''' Same as PrimaryAuthServerAlive, except that "ServiceURL2" is passed as a second constructor
    ''' argument. Any exception likewise yields False.
    ''' </summary>
    Function FailOverAuthServerAlive() As Boolean
        Dim isAlive As Boolean = False

        Try
            Dim objOATHConnection As New CRYPTOCard.BSIDAPI("SOFTWARE\CRYPTOCard\BlackShield ID\BSIDAPI", "ServiceURL2")
            If objOATHConnection.CheckServerStatus() = 1 Then
                isAlive = True
            End If
        Catch ex As Exception
            Return False
        End Try

        Return isAlive

    End Function

End Class
