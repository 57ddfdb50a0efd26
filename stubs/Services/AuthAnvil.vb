' Stand-in for the AuthAnvil token validator web service (SOAP 1.1, TokenValidator.asmx), reached through nginx's TLS
' at https://127.0.0.1:8443/authanvil/TokenValidator.asmx. GET answers 200 (the service page); POST takes the
' Authenticate call. Users, token types, site id and passcodes come from data/authanvil.json; a passcode is
' accepted once. GET /authanvil-standin/token?user= plays the user's token: it shows a new passcode.
Imports System.Net
Imports System.Xml

Public Module AuthAnvilService
    Private Const Ns As String = "http://tempuri.org/"
    Private Data As Dictionary(Of String, Object)
    Private ReadOnly Issued As New List(Of String)
    Private ReadOnly Used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Rng As New Random()

    Public Function Handle(ctx As HttpListenerContext) As Boolean
        Dim path As String = ctx.Request.Url.AbsolutePath
        If path.Equals("/authanvil-standin/token", StringComparison.OrdinalIgnoreCase) Then
            SyncLock Used
                Dim code As String
                Do
                    code = Rng.Next(0, 1000000).ToString("D6")
                Loop While Used.Contains(ctx.Request.QueryString("user") & ":" & code)
                Issued.Add(ctx.Request.QueryString("user") & ":" & code)
                ServiceData.Reply(ctx, code, "text/plain")
            End SyncLock
            Return True
        End If
        If Not path.Equals("/authanvil/TokenValidator.asmx", StringComparison.OrdinalIgnoreCase) Then Return False
        If ctx.Request.HttpMethod <> "POST" Then
            ServiceData.Reply(ctx, "<html><body><h1>TokenValidator</h1><p>Operation: Authenticate</p></body></html>", "text/html")
            Return True
        End If

        Dim doc As New XmlDocument()
        doc.Load(ctx.Request.InputStream)
        Dim call1 As XmlElement = CType(doc.GetElementsByTagName("Authenticate", Ns)(0), XmlElement)
        If call1 Is Nothing OrElse ctx.Request.Headers("SOAPAction") <> """" & Ns & "Authenticate""" Then
            ServiceData.Reply(ctx, Envelope("<s:Fault><faultcode>s:Client</faultcode><faultstring>Unknown operation</faultstring></s:Fault>"), "text/xml; charset=utf-8", 500)
            Return True
        End If
        Dim arg = Function(name As String) If(call1.Item(name, Ns) Is Nothing, "", call1.Item(name, Ns).InnerText)
        Dim ok As Boolean
        SyncLock Used
            If Data Is Nothing Then Data = ServiceData.Load("authanvil.json")
            ok = Check(arg("username"), arg("passcode"), arg("tokenType"), arg("siteId"))
        End SyncLock
        ServiceData.Log("authanvil: Authenticate " & arg("username") & " -> " & ok)
        ServiceData.Reply(ctx, Envelope("<AuthenticateResponse xmlns=""" & Ns & """><AuthenticateResult>" & ok.ToString().ToLowerInvariant() & "</AuthenticateResult></AuthenticateResponse>"), "text/xml; charset=utf-8")
        Return True
    End Function

    Private Function Check(username As String, passcode As String, tokenType As String, siteId As String) As Boolean
        If siteId <> Data("siteId").ToString() OrElse passcode = "" Then Return False
        For Each user As Dictionary(Of String, Object) In CType(Data("users"), ArrayList)
            Dim name As String = CStr(user("username"))
            If Not name.Equals(username, StringComparison.OrdinalIgnoreCase) OrElse tokenType <> user("tokenType").ToString() Then Continue For
            Dim known As Boolean = CType(user("passcodes"), ArrayList).Contains(passcode) OrElse Issued.Contains(username & ":" & passcode, StringComparer.OrdinalIgnoreCase)
            Return known AndAlso Used.Add(name & ":" & passcode)
        Next
        Return False
    End Function

    Private Function Envelope(body As String) As String
        Return "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" & body & "</s:Body></s:Envelope>"
    End Function

End Module
