' Stand-in for the outside HTTP services the mobile site calls (the main web site's API, SafeNet, Duo, AuthAnvil).
' Usage: mono Services.exe <port> <data-folder>
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Web.Script.Serialization

Public Module Program

    Sub Main(args As String())
        ServiceData.Folder = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        ServiceData.Log("listening on port " & args(0))
        Do
            Dim ctx = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Dispatch(ctx))
        Loop
    End Sub

    Sub Dispatch(ctx As HttpListenerContext)
        Try
            ServiceData.Log(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery)
            If Not (MainSiteApi.Handle(ctx) OrElse SafeNetService.Handle(ctx) OrElse DuoService.Handle(ctx) OrElse AuthAnvilService.Handle(ctx)) Then
                ServiceData.Reply(ctx, "not found", "text/plain", 404)
            End If
        Catch ex As Exception
            ServiceData.Log(ex.ToString())
            Try
                ServiceData.Reply(ctx, ex.Message, "text/plain", 500)
            Catch
            End Try
        End Try
    End Sub

End Module

Public Module ServiceData

    Public Folder As String

    ' Reads data-folder/fileName as JSON (objects as Dictionary(Of String, Object), arrays as ArrayList).
    Function Load(fileName As String) As Dictionary(Of String, Object)
        Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(Path.Combine(Folder, fileName)))
    End Function

    Sub Log(line As String)
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss ") & line)
    End Sub

    Function Body(ctx As HttpListenerContext) As String
        Using reader As New StreamReader(ctx.Request.InputStream)
            Return reader.ReadToEnd()
        End Using
    End Function

    Sub Reply(ctx As HttpListenerContext, content As String, contentType As String, Optional status As Integer = 200)
        Dim bytes = Text.Encoding.UTF8.GetBytes(content)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

End Module
