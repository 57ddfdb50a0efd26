' Stand-in for the SafeNet authentication service: under /safenet (any path starting so, e.g. /safenet-failover),
' GET .../status answers 1 and POST .../authenticate (form: user, passcode, challenge, state) answers
' "code\nchallenge\nstate" from data/safenet.json. Each passcode is accepted once.
Imports System.Net
Imports System.Web

Public Module SafeNetService

    Private ReadOnly Used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly StateCodes As New Dictionary(Of String, Integer) From {{"NewPin", 3}, {"NewUserPin", 4}, {"NextPasscode", 5}, {"NewStaticPassword", 6}}

    Public Function Handle(ctx As HttpListenerContext) As Boolean
        Dim path = ctx.Request.Url.AbsolutePath.ToLower()
        If Not path.StartsWith("/safenet") Then Return False
        If path.EndsWith("/status") Then
            ServiceData.Reply(ctx, "1", "text/plain")
        ElseIf path.EndsWith("/authenticate") AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim form = HttpUtility.ParseQueryString(ServiceData.Body(ctx))
            Dim state = ""
            Dim code = Authenticate(form("user"), form("passcode"), form("state"), state)
            ServiceData.Reply(ctx, code & vbLf & vbLf & state, "text/plain")
        Else
            Return False
        End If
        Return True
    End Function

    Function Authenticate(user As String, passcode As String, stateIn As String, ByRef stateOut As String) As Integer
        For Each account As Dictionary(Of String, Object) In ServiceData.Load("safenet.json")("users")
            If Not String.Equals(account("UserName"), user, StringComparison.OrdinalIgnoreCase) OrElse Not account("Passcodes").Contains(passcode) Then Continue For
            SyncLock Used
                If Not Used.Add(user & "|" & passcode) Then Return 0
            End SyncLock
            Dim accountState As String = account("State")
            ' A next-passcode account passes once the state from its first answer comes back with the next passcode.
            If accountState = "" OrElse (accountState = "NextPasscode" AndAlso stateIn = "next:" & user) Then Return 1
            If accountState = "NextPasscode" Then stateOut = "next:" & user
            Return StateCodes(accountState)
        Next
        Return 0
    End Function

End Module
