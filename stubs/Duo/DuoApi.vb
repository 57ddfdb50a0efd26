' Stand-in for the Duo Security .NET client (DuoApi): signs Duo Auth API v2 requests (HMAC-SHA1, HTTP Basic)
' and sends them over HTTPS; the answer's "response" comes back deserialised with JavaScriptSerializer.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

Namespace Duo
    Public Class DuoApi
        Private ReadOnly ikey As String, skey As String, host As String

        Public Sub New(ikey As String, skey As String, host As String)
            Me.ikey = ikey : Me.skey = skey : Me.host = host
        End Sub

        ' Calls the API and returns the envelope's "response" (objects as Dictionary(Of String, Object), arrays as
        ' ArrayList); a "FAIL" answer throws.
        Public Function JSONApiCall(Of T)(method As String, path As String, parameters As Dictionary(Of String, String)) As T
            method = method.ToUpperInvariant()
            Dim query As String = CanonParams(parameters)
            Dim now As DateTime = DateTime.UtcNow
            Dim canon As String = String.Join(vbLf, now.ToString("r", CultureInfo.InvariantCulture), method, host.ToLowerInvariant(), path, query)
            Dim signature As String
            Using hmac As New HMACSHA1(Encoding.UTF8.GetBytes(skey))
                signature = BitConverter.ToString(hmac.ComputeHash(Encoding.UTF8.GetBytes(canon))).Replace("-", "").ToLowerInvariant()
            End Using

            Dim url As String = "https://" & host & path
            If method <> "POST" AndAlso query <> "" Then url &= "?" & query
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method
            request.Date = now
            request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(ikey & ":" & signature))
            If method = "POST" Then
                Dim body As Byte() = Encoding.ASCII.GetBytes(query)
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = body.Length
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(body, 0, body.Length)
                End Using
            End If

            Dim text As String
            Try
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    text = reader.ReadToEnd()
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Using response As WebResponse = ex.Response, reader As New StreamReader(response.GetResponseStream())
                    text = reader.ReadToEnd()
                End Using
            End Try

            Dim serializer As New JavaScriptSerializer()
            Dim envelope As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(text)
            ' A FAIL envelope throws a WebException that holds the raw answer text, unlike Duo's
            ' own client, which throws its ApiException carrying the error code and message.
            If envelope Is Nothing OrElse Convert.ToString(envelope("stat")) <> "OK" Then
                Throw New WebException("Duo API call " & path & " failed: " & text)
            End If
            Return serializer.ConvertToType(Of T)(envelope("response"))
        End Function

        ' Parameters sorted by name, names and values percent-encoded (RFC 3986 unreserved characters kept), joined by "&".
        Private Shared Function CanonParams(parameters As Dictionary(Of String, String)) As String
            Dim names As New List(Of String)(parameters.Keys)
            names.Sort(StringComparer.Ordinal)
            Return String.Join("&", names.Select(Function(n) Encode(n) & "=" & Encode(parameters(n))))
        End Function

        Private Shared Function Encode(value As String) As String
            Dim sb As New StringBuilder()
            For Each b As Byte In Encoding.UTF8.GetBytes(If(value, ""))
                Dim c As Char = ChrW(b)
                If Char.IsLetterOrDigit(c) AndAlso b < 128 OrElse "-_.~".IndexOf(c) >= 0 Then sb.Append(c) Else sb.Append("%" & b.ToString("X2"))
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
