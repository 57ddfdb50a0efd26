' Stand-in for the Duo Security Auth API v2 (/auth/v2/preauth, auth, auth_status), reached through nginx's TLS.
' Users (status auth, deny or enroll), devices and passcodes come from data/duo.json. /duo-standin/* plays the
' user's phone: GET pending?user= (the txid waiting for an answer), POST answer (txid, answer=allow|deny),
' GET sms?user= (the last texted passcode), GET token?user= (a new Duo Mobile passcode, as the app shows it).
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

Public Module DuoService
    Private Class Tx
        Public User, Result, Status, Message As String
    End Class

    Private Data As Dictionary(Of String, Object)
    Private ReadOnly Txs As New Dictionary(Of String, Tx)
    Private ReadOnly Issued As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly LastSms As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly UsedCodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Rng As New Random()

    Public Function Handle(ctx As HttpListenerContext) As Boolean
        Dim path As String = ctx.Request.Url.AbsolutePath
        If Not path.StartsWith("/auth/v2/") AndAlso Not path.StartsWith("/duo-standin/") Then Return False
        Dim p As Dictionary(Of String, String) = ReadParams(ctx)
        SyncLock Txs
            If Data Is Nothing Then Data = ServiceData.Load("duo.json")
            If path.StartsWith("/duo-standin/") Then
                ServiceData.Reply(ctx, Phone(path, p), "text/plain")
            ElseIf Not Signed(ctx.Request, path, p) Then
                Fail(ctx, 401, 40103, "Invalid signature in request credentials")
            Else
                Dim user As Dictionary(Of String, Object) = FindUser(Arg(p, "username"))
                Select Case path
                    Case "/auth/v2/preauth"
                        If Arg(p, "username") = "" Then Fail(ctx, 400, 40002, "Invalid request parameters") Else Ok(ctx, Preauth(user))
                    Case "/auth/v2/auth"
                        Dim tx As Tx = Auth(user, p)
                        If tx Is Nothing Then
                            Fail(ctx, 400, 40002, "Invalid request parameters")
                        ElseIf Arg(p, "async") = "1" Then
                            Dim txid As String = Guid.NewGuid().ToString()
                            Txs(txid) = tx
                            Ok(ctx, New Dictionary(Of String, Object) From {{"txid", txid}})
                        Else
                            ' For push and phone this answers at once with result "waiting", and
                            ' the transaction is not kept, so the phone side can never answer it.
                            ' The Duo Auth API holds a call without async open until the user
                            ' responds.
                            Ok(ctx, Status(tx))
                        End If
                    Case "/auth/v2/auth_status"
                        ' Answers at once with the transaction's current state. Duo's auth_status
                        ' instead long-polls: when no status update is ready, it waits for one
                        ' before it answers.
                        If Txs.ContainsKey(Arg(p, "txid")) Then Ok(ctx, Status(Txs(Arg(p, "txid")))) Else Fail(ctx, 400, 40002, "Invalid request parameters")
                    Case Else
                        Fail(ctx, 404, 40401, "Resource not found")
                End Select
            End If
        End SyncLock
        Return True
    End Function

    Private Function Preauth(user As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        If user Is Nothing Then Return New Dictionary(Of String, Object) From {{"result", "enroll"}, {"status_msg", "Enroll an authentication device to proceed"}}
        Dim result As String = CStr(user("status"))
        Dim answer As New Dictionary(Of String, Object) From {{"result", result}}
        ' Duo's preauth can also give "allow", for users who may skip the second factor. Here that
        ' status, like any value other than auth or deny, gets the enroll message and no devices.
        Select Case result
            Case "auth" : answer("status_msg") = "Account is active" : answer("devices") = user("devices")
            Case "deny" : answer("status_msg") = "Login denied"
            Case Else : answer("status_msg") = "Enroll an authentication device to proceed"
        End Select
        Return answer
    End Function

    ' Starts an authentication; Nothing when the factor or device is not valid for the user.
    Private Function Auth(user As Dictionary(Of String, Object), p As Dictionary(Of String, String)) As Tx
        Dim factor As String = Arg(p, "factor")
        If user Is Nothing OrElse CStr(user("status")) <> "auth" Then
            Return New Tx With {.Result = "deny", .Status = "deny", .Message = "Login denied"}
        End If
        Dim name As String = CStr(user("username"))
        If factor = "passcode" Then
            Dim code As String = Arg(p, "passcode")
            Dim known As New List(Of Object)(CType(user("passcodes"), ArrayList).ToArray())
            If Issued.ContainsKey(name) Then known.AddRange(Issued(name))
            If code <> "" AndAlso known.Contains(code) AndAlso UsedCodes.Add(name & ":" & code) Then
                ServiceData.Log("duo: passcode accepted for " & name)
                Return New Tx With {.User = name, .Result = "allow", .Status = "allow", .Message = "Success. Logging you in..."}
            End If
            ServiceData.Log("duo: passcode refused for " & name)
            Return New Tx With {.User = name, .Result = "deny", .Status = "deny", .Message = "Incorrect passcode. Please try again."}
        End If
        If factor <> "push" AndAlso factor <> "phone" AndAlso factor <> "sms" Then Return Nothing
        Dim device As Dictionary(Of String, Object) = FindDevice(user, Arg(p, "device"), factor)
        If device Is Nothing Then Return Nothing
        Select Case factor
            Case "push"
                ServiceData.Log("duo: push to " & CStr(device("device")) & " for " & name)
                Return New Tx With {.User = name, .Result = "waiting", .Status = "pushed", .Message = "Pushed a login request to your device..."}
            Case "phone"
                ServiceData.Log("duo: calling " & CStr(device("number")) & " for " & name)
                Return New Tx With {.User = name, .Result = "waiting", .Status = "calling", .Message = "Calling your phone..."}
            Case Else
                Dim code As String = Issue(name)
                LastSms(name) = code
                ServiceData.Log("duo: SMS to " & CStr(device("number")) & " for " & name & ": passcode " & code)
                Return New Tx With {.User = name, .Result = "deny", .Status = "sms_sent", .Message = "New SMS passcodes sent"}
        End Select
    End Function

    ' "auto" picks the user's first device with the factor's capability; an id must name one of the user's devices.
    Private Function FindDevice(user As Dictionary(Of String, Object), id As String, factor As String) As Dictionary(Of String, Object)
        For Each device As Dictionary(Of String, Object) In CType(user("devices"), ArrayList)
            If (id = "auto" OrElse id = CStr(device("device"))) AndAlso CType(device("capabilities"), ArrayList).Contains(factor) Then Return device
        Next
        Return Nothing
    End Function

    ' The phone's side of the stand-in.
    Private Function Phone(path As String, p As Dictionary(Of String, String)) As String
        Select Case path
            Case "/duo-standin/pending"
                Dim found As String = ""
                For Each pair As KeyValuePair(Of String, Tx) In Txs
                    If pair.Value.Result = "waiting" AndAlso String.Equals(pair.Value.User, Arg(p, "user"), StringComparison.OrdinalIgnoreCase) Then found = pair.Key
                Next
                Return found
            Case "/duo-standin/answer"
                Dim tx As Tx = Nothing
                If Not Txs.TryGetValue(Arg(p, "txid"), tx) OrElse tx.Result <> "waiting" Then Return "no such transaction waiting"
                Dim allow As Boolean = Arg(p, "answer") = "allow"
                tx.Result = If(allow, "allow", "deny")
                tx.Status = tx.Result
                tx.Message = If(allow, "Success. Logging you in...", "Login request denied.")
                ServiceData.Log("duo: " & tx.User & " answered " & tx.Result)
                Return tx.Result
            Case "/duo-standin/sms"
                Return If(LastSms.ContainsKey(Arg(p, "user")), LastSms(Arg(p, "user")), "")
            Case "/duo-standin/token"
                If FindUser(Arg(p, "user")) IsNot Nothing Then Return Issue(CStr(FindUser(Arg(p, "user"))("username")))
        End Select
        Return ""
    End Function

    ' A new six-digit passcode the user's device holds; accepted once.
    Private Function Issue(name As String) As String
        Dim code As String
        Do
            code = Rng.Next(0, 1000000).ToString("D6")
        Loop While UsedCodes.Contains(name & ":" & code)
        If Not Issued.ContainsKey(name) Then Issued(name) = New List(Of String)
        Issued(name).Add(code)
        Return code
    End Function

    Private Function Status(tx As Tx) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"result", tx.Result}, {"status", tx.Status}, {"status_msg", tx.Message}}
    End Function

    Private Function FindUser(name As String) As Dictionary(Of String, Object)
        For Each user As Dictionary(Of String, Object) In CType(Data("users"), ArrayList)
            If String.Equals(CStr(user("username")), name, StringComparison.OrdinalIgnoreCase) Then Return user
        Next
        Return Nothing
    End Function

    ' Checks HTTP Basic ikey:HMAC-SHA1(skey, date \n method \n host \n path \n sorted encoded params), hex.
    Private Function Signed(request As HttpListenerRequest, path As String, p As Dictionary(Of String, String)) As Boolean
        Dim header As String = If(request.Headers("Authorization"), "")
        If Not header.StartsWith("Basic ") Then Return False
        Dim credentials As String = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6)))
        Dim names As New List(Of String)(p.Keys)
        names.Sort(StringComparer.Ordinal)
        Dim canon As String = String.Join(vbLf, request.Headers("Date"), request.HttpMethod.ToUpperInvariant(), CStr(Data("host")).ToLowerInvariant(), path,
                                          String.Join("&", names.Select(Function(n) Encode(n) & "=" & Encode(p(n)))))
        Using hmac As New HMACSHA1(Encoding.UTF8.GetBytes(CStr(Data("skey"))))
            Dim expected As String = BitConverter.ToString(hmac.ComputeHash(Encoding.UTF8.GetBytes(canon))).Replace("-", "").ToLowerInvariant()
            Return credentials = CStr(Data("ikey")) & ":" & expected
        End Using
    End Function

    Private Function Encode(value As String) As String
        Dim sb As New StringBuilder()
        For Each b As Byte In Encoding.UTF8.GetBytes(value)
            Dim c As Char = ChrW(b)
            If Char.IsLetterOrDigit(c) AndAlso b < 128 OrElse "-_.~".IndexOf(c) >= 0 Then sb.Append(c) Else sb.Append("%" & b.ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    ' Parameters from the query string (GET) or the form body (POST).
    Private Function ReadParams(ctx As HttpListenerContext) As Dictionary(Of String, String)
        Dim request As HttpListenerRequest = ctx.Request
        Dim text As String = ""
        If request.HttpMethod = "POST" Then
            text = ServiceData.Body(ctx)
        ElseIf request.RawUrl.Contains("?") Then
            text = request.RawUrl.Substring(request.RawUrl.IndexOf("?"c) + 1)
        End If
        Dim p As New Dictionary(Of String, String)
        For Each pair As String In text.Split("&"c)
            If pair = "" Then Continue For
            Dim parts As String() = (pair & "=").Split("="c)
            p(Uri.UnescapeDataString(parts(0).Replace("+", " "))) = Uri.UnescapeDataString(parts(1).Replace("+", " "))
        Next
        Return p
    End Function

    Private Function Arg(p As Dictionary(Of String, String), name As String) As String
        Return If(p.ContainsKey(name), p(name), "")
    End Function

    Private Sub Ok(ctx As HttpListenerContext, response As Object)
        ServiceData.Reply(ctx, New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"stat", "OK"}, {"response", response}}), "application/json")
    End Sub

    Private Sub Fail(ctx As HttpListenerContext, httpStatus As Integer, code As Integer, message As String)
        ServiceData.Log("duo: FAIL " & code & " " & message & " (" & ctx.Request.Url.AbsolutePath & ")")
        ServiceData.Reply(ctx, New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"stat", "FAIL"}, {"code", code}, {"message", message}}), "application/json", httpStatus)
    End Sub

End Module
