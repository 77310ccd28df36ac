' Stand-in for the outside address service (a page that tells the caller its own address) whose
' answer GistClient's GetMyIP writes to myip.ini. Usage: CheckIpService <url prefix, e.g. http://127.0.0.1:8090/>
' Each request is answered with a page whose body reads "Current IP Address: <the caller's address>";
' it runs until killed.
Imports System.Net
Imports System.Text

Module CheckIpService
    Sub Main(ByVal args As String())
        Dim t_listener As New HttpListener()
        t_listener.Prefixes.Add(args(0))
        t_listener.Start()
        Console.WriteLine("listening")
        Do
            Dim t_ctx As HttpListenerContext = t_listener.GetContext()
            Try
                Dim t_page As Byte() = Encoding.ASCII.GetBytes("<html><head><title>Current IP Check</title></head><body>Current IP Address: " &
                                                               t_ctx.Request.RemoteEndPoint.Address.ToString & "</body></html>")
                t_ctx.Response.ContentType = "text/html"
                t_ctx.Response.OutputStream.Write(t_page, 0, t_page.Length)
                t_ctx.Response.Close()
            Catch ex As Exception
                ' A request the listener has already refused (e.g. 411 for a body without length).
            End Try
        Loop
    End Sub
End Module
