Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web.SessionState

''' <summary>
''' Helpers shared by the controllers: settings, auditing, alerts, permissions and stored values.
''' </summary>
Public Module Common

    ''' <summary>
    ''' Audit priority values passed as AddAuditing's Priority argument; NORMAL is stored as 1.
    ''' </summary>
    Public Enum ENM_AUDITPRIORITY
        NORMAL = 1
    End Enum

    Private ReadOnly Property ConnectionString As String
        Get
            Return ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
        End Get
    End Property

    ' Runs the SQL with the given parameter names and values; its rows, and the count it changed.
    Private Function Query(ByVal sql As String, ParamArray nameValues() As Object) As DataTable
        ' Each call opens and disposes its own connection, so results come back fully buffered in
        ' the DataTable rather than as a live reader.
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            ' Arguments come in name/value pairs: Query(sql, "@A", 5, "@B", x) binds @A at i = 0
            ' and @B at i = 2, each value sitting at i + 1.
            For i = 0 To nameValues.Length - 1 Step 2
                ' A Nothing value is swapped for DBNull.Value so the parameter reaches SQL Server
                ' as NULL, and an equality test against NULL matches no row.
                cmd.Parameters.AddWithValue(nameValues(i), If(nameValues(i + 1), DBNull.Value))
            Next
            Dim table As New DataTable()
            Using reader = cmd.ExecuteReader()
                ' Statements with no result set, such as INSERT or DELETE, report FieldCount 0, so
                ' Load is skipped and the table stays empty.
                If reader.FieldCount > 0 Then table.Load(reader)
                ' RecordsAffected is kept on the table for callers such as CheckIfOneTimeAccess;
                ' SqlDataReader reports -1 for a plain SELECT.
                table.ExtendedProperties("RecordsAffected") = reader.RecordsAffected
            End Using
            Return table
        End Using
    End Function

    Private ReadOnly Property Session As HttpSessionState
        Get
            ' Reads the session of the request being served, so every member that uses Session
            ' must run inside an HTTP request.
            Return HttpContext.Current.Session
        End Get
    End Property

    Public Sub QuerySystemSettings()
        Dim rows = Query("SELECT * FROM [SystemSettings]")
        ' Only the first row is used; with an empty table SystemSettings.Load is not called and
        ' its earlier values stay.
        If rows.Rows.Count > 0 Then SystemSettings.Load(rows.Rows(0))
    End Sub

    ''' <summary>
    ''' Server local time; AddAuditing stores it as yyyy-MM-dd HH:mm:ss text and the failed-login
    ''' mail prints it with the default format.
    ''' </summary>
    Public Function GetCurrentDateTime() As DateTime
        Return DateTime.Now
    End Function

    Public Function GetIPAddress() As String
        Dim request = HttpContext.Current.Request
        Dim forwarded As String = request.ServerVariables("HTTP_X_FORWARDED_FOR")
        ' When the forwarding header is present, its first comma-separated entry is taken as the
        ' client and trimmed; otherwise the address of the direct peer is used.
        If Not String.IsNullOrEmpty(forwarded) Then Return forwarded.Split(","c)(0).Trim()
        Return request.UserHostAddress
    End Function

    ''' <summary>A database value as text: NULL gives "", and NUL characters are dropped.</summary>
    Public Function CheckNullByte(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString().Replace(ChrW(0), "")
    End Function

    ''' <summary>A decrypted stored value is "salt¿value": the value is the part after the first ¿.</summary>
    Public Function ExtractPasswordValue(ByVal Table As String, ByVal ControlFieldName As String, ByVal ControlFieldValue As Object, ByVal PasswordFieldName As String, ByVal DecryptedValue As String) As String
        ' Only the first ¿ splits, so "s¿a¿b" gives "a¿b", and text with no ¿ is returned whole.
        Dim separator As Integer = DecryptedValue.IndexOf("¿"c)
        If separator < 0 Then Return DecryptedValue
        Return DecryptedValue.Substring(separator + 1)
    End Function

    ''' <summary>A generic field is stored encrypted when its column setting at index 7 is "True".</summary>
    Public Function ExtractGenericFieldValue(ByVal PasswordID As Object, ByVal FieldValue As String, ByVal FieldName As String, ByVal Encrypted As String) As String
        ' The flag must be exactly "True", case included, and an empty field is returned without
        ' calling AES_Decrypt.
        If Encrypted <> "True" OrElse FieldValue = "" Then Return FieldValue
        Return ExtractPasswordValue("Passwords", "PasswordID", PasswordID, FieldName, Passwordstate.Crypto.AES_Decrypt(FieldValue))
    End Function

    ''' <summary>True when permission A ranks above permission B: A (administrator) > M (modify) > V (view) > G (guest).</summary>
    Public Function AccessPermissionGreater(ByVal PermissionA As String, ByVal PermissionB As String) As Boolean
        Const Ranking As String = "GVMA"
        ' IndexOf gives G=0, V=1, M=2 and A=3, so ("A", "V") is 3 > 1, which is True. Equal
        ' letters give False, and a letter outside GVMA ranks -1, below G.
        Return Ranking.IndexOf(PermissionA) > Ranking.IndexOf(PermissionB)
    End Function

    ''' <summary>Whether the signed-in user has mobile access to the list, directly or through a security group.</summary>
    Public Function QueryIfUserHasPermissions(ByVal PasswordListID As Integer) As Boolean
        ' The LEFT OUTER JOIN keeps ACL rows granted straight to a user, whose SecurityGroupID
        ' matches no membership row, so the UserID test can match either column. Several matching
        ' rows still just mean True.
        Dim rows = Query("SELECT PasswordListsACL.PasswordListID FROM [PasswordListsACL] " &
                         "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " &
                         "WHERE (PasswordListsACL.PasswordListID = @PasswordListID) AND (PasswordListsACL.MobileAccess = 1) " &
                         "AND ((PasswordListsACL.UserID = @UserID) OR (SecurityGroupsMembership.UserID = @UserID))",
                         "@PasswordListID", PasswordListID, "@UserID", Session("UserID"))
        Return rows.Rows.Count > 0
    End Function

    ''' <summary>Whether the security group's entry on the list's ACL has mobile access.</summary>
    Public Function QuerySecurityGroupGuestMobileAccess(ByVal PasswordListID As Integer, ByVal SecurityGroupID As Integer) As Boolean
        ' Looks only at the group's own ACL row; membership of the signed-in user in that group is
        ' not consulted here.
        Dim rows = Query("SELECT PasswordListID FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (SecurityGroupID = @SecurityGroupID) AND (MobileAccess = 1)",
                         "@PasswordListID", PasswordListID, "@SecurityGroupID", SecurityGroupID)
        Return rows.Rows.Count > 0
    End Function

    Public Sub AddAuditing(ByVal Activity As String, ByVal Description As String, ByVal PasswordListID As Integer, ByVal PasswordID As Integer, ByVal Priority As Integer)
        ' UserID and the name come from the session, and a missing UserID is stored as NULL. Trim
        ' drops the space left when either name part is absent.
        Query("INSERT INTO [Auditing] (DateTime, UserID, Name, Activity, Description, PasswordListID, PasswordID, IPAddress, Priority) " &
              "VALUES (@DateTime, @UserID, @Name, @Activity, @Description, @PasswordListID, @PasswordID, @IPAddress, @Priority)",
              "@DateTime", GetCurrentDateTime().ToString("yyyy-MM-dd HH:mm:ss"), "@UserID", Session("UserID"), "@Name", Trim(Session("FirstName") & " " & Session("Surname")),
              "@Activity", Activity, "@Description", Description, "@PasswordListID", PasswordListID, "@PasswordID", PasswordID,
              "@IPAddress", GetIPAddress(), "@Priority", Priority)
    End Sub

    ''' <summary>Mails the failed sign-in alert to the addresses in FailedLoginAlertEmail (";"-separated), when a mail server is set.</summary>
    Public Sub SendFailedLoginAttemptAlert(ByVal UserID As String, ByVal Platform As String)
        ' Split can leave empty entries, for example from a trailing ";", and SendMail discards
        ' these before sending.
        SendMail(SystemSettings.FailedLoginAlertEmail.Split(";"c), "Failed Login Attempt - " & UserID,
                 "A failed login attempt was made for the UserID '" & UserID & "' through the " & Platform & " from the IP Address '" & GetIPAddress() & "' at " & GetCurrentDateTime().ToString() & ".")
    End Sub

    ''' <summary>Mails each subscriber of the list, or of this one password, what was done.</summary>
    Public Sub NotifySubscribers(ByVal Activity As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal PasswordID As Integer, ByVal PasswordTitle As String, ByVal Description As String)
        ' A subscriber row with PasswordID 0 covers the whole list, so list-level and
        ' password-level subscribers are both mailed.
        Dim rows = Query("SELECT EmailAddress FROM [Subscribers] WHERE (PasswordListID = @PasswordListID) AND ((PasswordID = 0) OR (PasswordID = @PasswordID))",
                         "@PasswordListID", PasswordListID, "@PasswordID", PasswordID)
        ' Every address found goes into one message; with no rows, SendMail returns without
        ' connecting.
        SendMail(rows.Rows.Cast(Of DataRow)().Select(Function(r) r("EmailAddress").ToString()), Activity & " - " & PasswordTitle & " (" & PasswordList & ")", Description)
    End Sub

    ''' <summary>Ends the user's one-time access to the password once it has been viewed.</summary>
    Public Sub CheckIfOneTimeAccess(ByVal PasswordID As Integer, ByVal PasswordTitle As String, ByVal PasswordListID As Integer, ByVal PasswordList As String)
        ' The delete doubles as the check: only a one-time grant held by this user is removed, so
        ' a second view finds nothing to delete.
        Dim removed = Query("DELETE FROM [PasswordsACL] WHERE (PasswordID = @PasswordID) AND (UserID = @UserID) AND (OneTimeAccess = 1)",
                            "@PasswordID", PasswordID, "@UserID", Session("UserID"))
        ' Auditing happens only when a row was actually deleted, so users with ordinary access
        ' leave no audit entry here.
        If CInt(removed.ExtendedProperties("RecordsAffected")) > 0 Then
            AddAuditing("One-Time Access Removed", "One-time access to the password '" & PasswordTitle & "' (" & PasswordList & ") was removed for " & Session("UserID") & " after it was viewed.", PasswordListID, PasswordID, ENM_AUDITPRIORITY.NORMAL)
        End If
    End Sub

    Private Sub SendMail(ByVal addresses As IEnumerable(Of String), ByVal subject As String, ByVal body As String)
        Dim recipients = addresses.Where(Function(a) a.Trim() <> "").ToList()
        ' Nothing is sent when no mail server is configured or every address was blank.
        If SystemSettings.MailServer = "" OrElse recipients.Count = 0 Then Exit Sub
        Using client As New SmtpClient(SystemSettings.MailServer, SystemSettings.MailServerPort)
            ' MailTLS switches on SmtpClient's SSL/TLS for the connection; the sender is the
            ' configured MB_SMTPAddress.
            client.EnableSsl = SystemSettings.MailTLS
            Using message As New MailMessage()
                message.From = New MailAddress(SystemSettings.MB_SMTPAddress)
                For Each address In recipients
                    ' All recipients share one message's To list, so each one can see the others'
                    ' addresses.
                    message.To.Add(address.Trim())
                Next
                message.Subject = subject
                message.Body = body
                client.Send(message)
            End Using
        End Using
    End Sub

End Module
