' Password lists, a list's records, search within and across lists, and viewing a password.
Public Class PasswordTests

    ''' <summary>
    ''' Runs the INSERT, then reads back the highest PasswordListID on a separate connection. That
    ''' is the new list's ID only if no other insert lands between the two calls, which depends on
    ''' the assembly running tests one at a time.
    ''' </summary>
    Private Shared Function Id(ByVal sql As String, ParamArray args() As Object) As Integer
        Db.Exec(sql, args)
        Return CInt(Db.Scalar("SELECT MAX(PasswordListID) FROM PasswordLists"))
    End Function

    ''' <summary>
    ''' IDs of the four lists that SignIn creates. They are shared, so each SignIn call overwrites
    ''' them, and tests read them only after calling it.
    ''' </summary>
    Private Shared ListA, ListB, ListHidden, ListGuest As Integer

    ''' <summary>listuser: list A granted directly, B through a group, a list without mobile access, and a guest list with one record granted by its own ACL.</summary>
    Private Shared Function SignIn() As SiteClient
        ' Resetting the settings and emptying these seven tables gives every test the same rows,
        ' whatever earlier tests left behind.
        Db.ResetSettings()
        Db.Setting("FormsBasedAuthentication", 1)
        For Each table In {"PasswordLists", "PasswordListsACL", "Passwords", "PasswordsACL", "PasswordListColumnSettings", "SecurityGroupsMembership", "Subscribers"}
            Db.Exec("DELETE FROM " & table)
        Next
        Db.AddUser("listuser", pin:="1357")
        ' The de-DE culture is why ViewAPasswordIsAuditedAndNotified expects the stored date
        ' 2027-03-04 back as "04.03.2027", in day.month.year order.
        Db.Exec("UPDATE UserAccounts SET CultureInfo = 'de-DE' WHERE UserID = 'listuser'")
        ' Membership of group 7 is the only link between listuser and ListB, whose ACL row names
        ' the group rather than the user.
        Db.Exec("INSERT INTO SecurityGroupsMembership (SecurityGroupID, UserID) VALUES (7, 'listuser')")
        ' TreePath and list name combine into CombinedTreePath: '\' with 'Servers' gives
        ' "\Servers", and '\Infra' with 'Network' gives "\Infra\Network", as
        ' HomeShowsTheUsersMobileListsWithAFilter asserts.
        ListA = Id("INSERT INTO PasswordLists (PasswordList, Description, TreePath) VALUES ('Servers', 'Server accounts', '\')")
        ListB = Id("INSERT INTO PasswordLists (PasswordList, Description, TreePath) VALUES ('Network', 'Switches', '\Infra')")
        ListHidden = Id("INSERT INTO PasswordLists (PasswordList, TreePath) VALUES ('Desktop only', '\')")
        ListGuest = Id("INSERT INTO PasswordLists (PasswordList, TreePath) VALUES ('Guests', '\')")
        Db.Exec("INSERT INTO PasswordListsACL (PasswordListID, UserID, Permissions, MobileAccess) VALUES (@p0, 'listuser', 'V', 1)", ListA)
        Db.Exec("INSERT INTO PasswordListsACL (PasswordListID, SecurityGroupID, Permissions, MobileAccess) VALUES (@p0, 7, 'M', 1)", ListB)
        ' MobileAccess 0 is what keeps this list off the home page and makes its Index and
        ' ViewPassword pages refuse the user in NoAccessAndNotSignedIn.
        Db.Exec("INSERT INTO PasswordListsACL (PasswordListID, UserID, Permissions, MobileAccess) VALUES (@p0, 'listuser', 'A', 0)", ListHidden)
        Db.Exec("INSERT INTO PasswordListsACL (PasswordListID, UserID, Permissions, MobileAccess) VALUES (@p0, 'listuser', 'G', 1)", ListGuest)
        ' The password is stored encrypted in the same "salt¿value" form AddUser uses. The view
        ' returns only the part after the salt, "P@ss-web".
        Db.Exec("INSERT INTO Passwords (PasswordListID, Title, UserName, Description, Password, ExpiryDate, GenericField1, GenericField2) VALUES (@p0, 'Web Server', 'admin', 'web prod', @p1, '2027-03-04', 'SN-77', 'hidden value')",
                ListA, Secrets.Encrypt("salt¿P@ss-web"))
        Db.Exec("INSERT INTO Passwords (PasswordListID, Title, UserName, Description) VALUES (@p0, 'Mail Server', 'postmaster', 'mail prod')", ListA)
        Db.Exec("INSERT INTO Passwords (PasswordListID, Title, Description) VALUES (@p0, 'Core Switch', 'prod')", ListB)
        Db.Exec("INSERT INTO Passwords (PasswordListID, Title) VALUES (@p0, 'Guest Wifi')", ListGuest)
        Db.Exec("INSERT INTO Passwords (PasswordListID, Title) VALUES (@p0, 'Other Guest')", ListGuest)
        ' This must run after the Guest Wifi insert so that PasswordID finds it. With only this
        ' record ACL, Other Guest stays out of the results for the guest list.
        Db.Exec("INSERT INTO PasswordsACL (PasswordID, UserID, Permissions) VALUES (@p0, 'listuser', 'V')", PasswordID("Guest Wifi"))
        ' Each field setting is a ';'-separated value. Per the view test, a leading True or False
        ' gives visibility "block" or "none", and the third part ("Serial") becomes the label.
        ' Notes_Settings 'False' likewise gives Notes_Visible "none".
        Db.Exec("INSERT INTO PasswordListColumnSettings (PasswordListID, UserName_Settings, Notes_Settings, GenericField1_Settings, GenericField2_Settings) VALUES (@p0, 'True', 'False', 'True;;Serial;;;;;', 'False;;Secret;;;;;')", ListA)
        ' Opened loads the sign-in page, so the site reloads the settings changed above before the
        ' login post.
        Dim client = SiteClient.Opened()
        ' The sign-in must succeed, or every later request in the test would be redirected to the
        ' login page.
        Assert.True(client.PostJson("/Account/Login", "UserID", "listuser", "PinNumber", "1357")("Success"))
        Return client
    End Function

    Private Shared Function PasswordID(ByVal title As String) As Integer
        Return CInt(Db.Scalar("SELECT PasswordID FROM Passwords WHERE Title = @p0", title))
    End Function

    ''' <summary>
    ''' Sorts the chosen field before joining, so assertions do not depend on row order. For
    ''' example, Web Server then Mail Server gives "Mail Server,Web Server", and no rows give "".
    ''' </summary>
    Private Shared Function Titles(ByVal rows As ArrayList, Optional ByVal field As String = "Title") As String
        Return String.Join(",", rows.Cast(Of Dictionary(Of String, Object)).Select(Function(r) CStr(r(field))).OrderBy(Function(t) t))
    End Function

    <Fact>
    Public Sub HomeShowsTheUsersMobileListsWithAFilter()
        Dim client = SignIn()
        Assert.Contains("Password lists", client.Get("/Home/Index"))
        ' ListHidden is absent because its MobileAccess is 0. Network appears through the group
        ' grant.
        Assert.Equal("\Guests,\Infra\Network,\Servers", Titles(client.PostList("/Home/PasswordLists"), "CombinedTreePath"))
        ' The lowercase filter "infra" matches the "\Infra" tree path, so only Network is
        ' returned.
        Assert.Equal("\Infra\Network", Titles(client.PostList("/Home/PasswordLists", "infra"), "CombinedTreePath"))
        ' The user's MobileMaxRecords caps the lists, in tree path order.
        Db.Exec("UPDATE UserAccounts SET MobileMaxRecords = 2 WHERE UserID = 'listuser'")
        ' A fresh session signs in after the change instead of reusing client.
        Dim capped As New SiteClient()
        capped.PostJson("/Account/Login", "UserID", "listuser", "PinNumber", "1357")
        ' With a cap of 2, the first two paths in order are kept, and "\Servers" is dropped.
        Assert.Equal("\Guests,\Infra\Network", Titles(capped.PostList("/Home/PasswordLists"), "CombinedTreePath"))
    End Sub

    <Fact>
    Public Sub AListsRecordsAndSearch()
        Dim client = SignIn()
        ' Index selects the list for the session, and QueryPasswords then returns that list's
        ' records, so each Get must come before its query.
        client.Get("/Passwords/Index/" & ListA)
        Assert.Equal("Mail Server,Web Server", Titles(client.PostList("/Passwords/QueryPasswords")))
        ' Both words must match. Web Server's description "web prod" has both, while Mail Server's
        ' "mail prod" lacks "web".
        Assert.Equal("Web Server", Titles(client.PostList("/Passwords/QueryPasswords", "prod web")))
        Assert.Equal("Mail Server", Titles(client.PostList("/Passwords/QueryPasswords", """postmaster""")))
        ' A quoted term must match a whole value: "postmaster" finds Mail Server, but the partial
        ' "postmast" finds nothing.
        Assert.Equal("", Titles(client.PostList("/Passwords/QueryPasswords", """postmast""")))
        client.Get("/Passwords/Index/" & ListGuest)
        ' The guest list holds two records, but only Guest Wifi has a PasswordsACL row for the
        ' user.
        Assert.Equal("Guest Wifi", Titles(client.PostList("/Passwords/QueryPasswords")))
        client.Get("/Passwords/Index/" & ListB)
        Assert.Equal("Core Switch", Titles(client.PostList("/Passwords/QueryPasswords")))
    End Sub

    <Fact>
    Public Sub SearchAcrossLists()
        Dim client = SignIn()
        Assert.Contains("Search all passwords", client.Get("/Passwords/Search"))
        ' Core Switch also has "prod" in its description, but it is left out because the user's
        ' own lists already matched.
        Assert.Equal("Mail Server,Web Server", Titles(client.PostList("/Passwords/SearchPasswords", "prod")))
        ' Guest Wifi is found through its record ACL, while Other Guest, which has none, is not.
        Assert.Equal("Guest Wifi", Titles(client.PostList("/Passwords/SearchPasswords", "wifi")))
        ' Lists reached through a security group are searched when the user's own lists match nothing.
        Assert.Equal("\Infra\Network", Titles(client.PostList("/Passwords/SearchPasswords", "switch"), "CombinedTreePath"))
    End Sub

    <Fact>
    Public Sub ViewAPasswordIsAuditedAndNotified()
        Dim client = SignIn()
        ' The subscription names the list with PasswordID 0, yet viewing Web Server still sends it
        ' mail, as the last assertion checks.
        Db.Exec("INSERT INTO Subscribers (PasswordListID, PasswordID, EmailAddress) VALUES (@p0, 0, 'watcher@example.test')", ListA)
        ' The list ID goes in the path and the record in the query string. The QueryPassword call
        ' that follows returns this record.
        client.Get("/Passwords/ViewPassword/" & ListA & "?PasswordID=" & PasswordID("Web Server"))
        Assert.Equal(200, client.StatusCode)
        Dim record = DirectCast(client.PostList("/Passwords/QueryPassword")(0), Dictionary(Of String, Object))
        Assert.Equal("P@ss-web", record("Password"))
        ' The ISO date '2027-03-04' comes back in the user's de-DE format.
        Assert.Equal("04.03.2027", record("ExpiryDate"))
        Assert.Equal("Serial", record("GenericField1_Label"))
        Assert.Equal("SN-77", record("GenericField1"))
        Assert.Equal("block", record("GenericField1_Visible"))
        Assert.Equal("none", record("GenericField2_Visible"))
        Assert.Equal("none", record("Notes_Visible"))
        Assert.Contains("opened the View Password screen for password 'Web Server' (Servers)", Db.LastAudit())
        ' WaitFor polls for up to 20 seconds and returns "" if nothing arrives, which would fail
        ' this Contains check.
        Assert.Contains("Password Viewed - Web Server", Mail.WaitFor("watcher@example.test"))
    End Sub

    <Fact>
    Public Sub OneTimeAccessEndsAfterTheView()
        Dim client = SignIn()
        Dim guestWifi = PasswordID("Guest Wifi")
        ' Marks the user's record ACL row on Guest Wifi as one-time.
        Db.Exec("UPDATE PasswordsACL SET OneTimeAccess = 1 WHERE PasswordID = @p0", guestWifi)
        client.Get("/Passwords/ViewPassword/" & ListGuest & "?PasswordID=" & guestWifi)
        ' The single permitted view still returns the record.
        Assert.Equal("Guest Wifi", Titles(client.PostList("/Passwords/QueryPassword")))
        ' After that view the ACL row is gone, so the user no longer has any grant on Guest Wifi.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM PasswordsACL WHERE PasswordID = @p0", guestWifi)))
        Assert.Contains("One-time access", Db.LastAudit())
    End Sub

    <Fact>
    Public Sub NoAccessAndNotSignedIn()
        Dim client = SignIn()
        Assert.Contains("this password list", client.Get("/Passwords/Index/" & ListHidden))
        Assert.Contains("this password.", client.Get("/Passwords/ViewPassword/" & ListHidden & "?PasswordID=1"))
        ' After the refused view, QueryPassword returns no rows.
        Assert.Equal(0, client.PostList("/Passwords/QueryPassword").Count)
        ' A new client has no cookies and so no session. The 302 is visible because Send does not
        ' follow redirects.
        Dim stranger As New SiteClient()
        stranger.Get("/Passwords/Index/" & ListA)
        Assert.Equal(302, stranger.StatusCode)
        Assert.Contains("/Account/Login", stranger.Location)
    End Sub

End Class
