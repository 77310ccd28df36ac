' Stand-in for the maker's collection server that receives the TMY files GiSocketHttp posts (the
' real server can't be had). Usage: TmyReceiver <url prefix, e.g. http://127.0.0.1:8089/tmy/> <folder>
' Each POST is stored as <folder>/<kind>/<name> from the query; it runs until killed.
Imports System.IO
Imports System.Net

Module TmyReceiver
    Sub Main(ByVal args As String())
        Dim t_listener As New HttpListener()
        t_listener.Prefixes.Add(args(0))
        t_listener.Start()
        Console.WriteLine("listening")
        Do
            Dim t_ctx As HttpListenerContext = t_listener.GetContext()
            If t_ctx.Request.HttpMethod <> "POST" Then
                t_ctx.Response.StatusCode = 405
                t_ctx.Response.Close()
                Continue Do
            End If
            Dim t_kind As String = Path.GetFileName(If(t_ctx.Request.QueryString("kind"), "none"))
            Dim t_name As String = Path.GetFileName(If(t_ctx.Request.QueryString("name"), "unnamed"))
            Dim t_dir As String = Path.Combine(args(1), t_kind)
            Directory.CreateDirectory(t_dir)
            Using t_out As FileStream = File.Create(Path.Combine(t_dir, t_name))
                t_ctx.Request.InputStream.CopyTo(t_out)
            End Using
            t_ctx.Response.StatusCode = 200
            t_ctx.Response.Close()
        Loop
    End Sub
End Module
