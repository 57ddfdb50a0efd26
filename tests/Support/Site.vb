Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A browser-like client of the running site: keeps cookies, posts forms as the views do.</summary>
Public Class SiteClient
    Public Const BaseUrl As String = "http://127.0.0.1:8080"
    Private ReadOnly Cookies As New CookieContainer()
    Public Property StatusCode As Integer
    Public Property Location As String

    ''' <summary>A new visitor that has opened the sign-in page, so the site has reloaded the settings.</summary>
    Public Shared Function Opened() As SiteClient
        Dim client As New SiteClient()
        client.Get("/Account/Login")
        Return client
    End Function

    Public Function [Get](ByVal path As String) As String
        Return Send(path, Nothing)
    End Function

    Public Function Post(ByVal path As String, ParamArray nameValues() As String) As String
        Dim fields As New List(Of String)
        For i = 0 To nameValues.Length - 1 Step 2
            fields.Add(Uri.EscapeDataString(nameValues(i)) & "=" & Uri.EscapeDataString(If(nameValues(i + 1), "")))
        Next
        Return Send(path, String.Join("&", fields))
    End Function

    Public Function PostJson(ByVal path As String, ParamArray nameValues() As String) As Dictionary(Of String, Object)
        Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Post(path, nameValues))
    End Function

    ''' <summary>Posts a search the way the list pages do (the filter's logic and first value); the JSON rows.</summary>
    Public Function PostList(ByVal path As String, Optional ByVal search As String = Nothing) As ArrayList
        Dim text = If(search Is Nothing, Post(path), Post(path, "logic", "and", "filters[0].value", search))
        Return New JavaScriptSerializer().Deserialize(Of ArrayList)(text)
    End Function

    ''' <summary>With MobileBrutForceAttempts at 2: two wrong answers to the sign-in action lock this session out,
    ''' and the right answer is then refused too, signing nobody in.</summary>
    Public Sub AssertWrongAnswersLockOut(ByVal action As String, ByVal userField As String, ByVal user As String, ByVal secretField As String, ByVal right As String)
        PostJson("/Account/" & action, userField, user, secretField, "wrong1")
        Assert.Equal("Brute Force Lockout.", PostJson("/Account/" & action, userField, user, secretField, "wrong2")("Message"))
        Assert.Equal("Brute Force Lockout.", PostJson("/Account/" & action, userField, user, secretField, right)("Message"))
        [Get]("/Home/Index")
        Assert.Equal(302, StatusCode)
    End Sub

    Private Function Send(ByVal path As String, ByVal body As String) As String
        Dim request = DirectCast(WebRequest.Create(BaseUrl & path), HttpWebRequest)
        request.CookieContainer = Cookies
        request.AllowAutoRedirect = False
        request.Timeout = 120000
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.Headers("X-Requested-With") = "XMLHttpRequest"
            Dim bytes = Encoding.UTF8.GetBytes(body)
            Using stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = DirectCast(ex.Response, HttpWebResponse)
        End Try
        Using response
            StatusCode = CInt(response.StatusCode)
            Location = response.Headers("Location")
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class

''' <summary>The stand-in database, reached as the site reaches it.</summary>
Public Module Db
    Public Const ConnectionString As String = "Data Source=127.0.0.1,14330;Initial Catalog=Vault;User ID=sa;Password=standin;"

    Public Function Exec(ByVal sql As String, ParamArray args() As Object) As Integer
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Return Command(sql, conn, args).ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(ByVal sql As String, ParamArray args() As Object) As Object
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Return Command(sql, conn, args).ExecuteScalar()
        End Using
    End Function

    ''' <summary>Puts the settings row back to the schema's defaults, and has the site reload them.</summary>
    Public Sub ResetSettings()
        Exec("DELETE FROM SystemSettings")
        Exec("INSERT INTO SystemSettings DEFAULT VALUES")
        SiteClient.Opened()
    End Sub

    ''' <summary>Sets one SystemSettings column; the site reloads the settings on GET /Account/Login.</summary>
    Public Sub Setting(ByVal column As String, ByVal value As Object)
        Exec("UPDATE SystemSettings SET " & column & " = @p0", value)
    End Sub

    ''' <summary>A user with the given forms password and mobile PIN (both stored encrypted as "salt¿value").</summary>
    Public Sub AddUser(ByVal userID As String, Optional ByVal password As String = "", Optional ByVal pin As String = "")
        Exec("DELETE FROM UserAccounts WHERE UserID = @p0", userID)
        Exec("INSERT INTO UserAccounts (UserID, FirstName, Surname, Password, MobileAccessPin, MobileHomePage, MobileMaxRecords, CultureInfo) VALUES (@p0, 'Test', 'User', @p1, @p2, '/Home/Index', 50, '')",
             userID, Secrets.Encrypt("salt¿" & password), Secrets.Encrypt("salt¿" & pin))
    End Sub

    ''' <summary>The newest audit rows' descriptions, newest first.</summary>
    Public Function LastAudit() As String
        Return CStr(Scalar("SELECT TOP 1 Description FROM Auditing ORDER BY AuditingID DESC"))
    End Function

    Private Function Command(ByVal sql As String, ByVal conn As SqlConnection, ByVal args() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, conn)
        For i = 0 To args.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
        Next
        Return cmd
    End Function
End Module

''' <summary>Encrypts a secret as the site stores it: base64 of IV + AES-256-CBC, key from src/Web.config.</summary>
Public Module Secrets
    Public Function Encrypt(ByVal plain As String) As String
        Dim config = XDocument.Load(Path.Combine(RepoRoot(), "src", "Web.config"))
        Dim hex = config.Descendants("add").First(Function(e) CStr(e.Attribute("key")) = "AESKey").Attribute("value").Value
        Using aes As Aes = Aes.Create()
            aes.Key = Enumerable.Range(0, 32).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
            aes.GenerateIV()
            Dim data = Encoding.UTF8.GetBytes(plain)
            Dim cipher = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
        End Using
    End Function

    Public Function RepoRoot() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "start.sh"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function
End Module
