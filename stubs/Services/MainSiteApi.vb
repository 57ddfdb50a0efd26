' Stand-in for the main web site's authentication API: POST /api/authenticate/ActiveDirectory (accounts from
' data/directory.json) and POST /api/authenticate/SecurID (tokens from data/securid.json).
Imports System.Net
Imports System.Web.Script.Serialization

Public Module MainSiteApi

    ' Passcodes already accepted ("user|tokencode") and next-code tokens that have had their first code.
    Private ReadOnly Used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Function Handle(ctx As HttpListenerContext) As Boolean
        Dim path = ctx.Request.Url.AbsolutePath.ToLower()
        If ctx.Request.HttpMethod <> "POST" OrElse Not path.StartsWith("/api/authenticate/") Then Return False
        Dim args = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(ServiceData.Body(ctx))
        Select Case path
            Case "/api/authenticate/activedirectory"
                Dim ok = False
                For Each account As Dictionary(Of String, Object) In ServiceData.Load("directory.json")("accounts")
                    If String.Equals(account("UserID"), args("UserID"), StringComparison.OrdinalIgnoreCase) AndAlso account("Password") = args("Password") Then ok = True
                Next
                ServiceData.Reply(ctx, "{""success"": " & ok.ToString().ToLower() & "}", "application/json")
            Case "/api/authenticate/securid"
                ServiceData.Reply(ctx, """" & SecurID(args("UserName"), args("Passcode")) & """", "application/json")
            Case Else
                Return False
        End Select
        Return True
    End Function

    ' Result codes: 0 OK, 1 access denied, 2 next code required, 5 new PIN required.
    Function SecurID(userName As String, passcode As String) As String
        For Each token As Dictionary(Of String, Object) In ServiceData.Load("securid.json")("tokens")
            If Not String.Equals(token("UserName"), userName, StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each code As String In token("Tokencodes")
                If passcode <> token("PIN") & code Then Continue For
                SyncLock Used
                    If Not Used.Add(userName & "|" & code) Then Return "1"
                    If token("Mode") = "NewPin" Then Return "5"
                    If token("Mode") = "NextCode" AndAlso Used.Add(userName & "|next") Then Return "2"
                End SyncLock
                Return "0"
            Next
        Next
        Return "1"
    End Function

End Module
