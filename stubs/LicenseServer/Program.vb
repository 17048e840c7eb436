' Stand-in for the licence server that LicenseApiClient (003_MELRONO) talks to. The real server
' cannot be had, so this one refuses every request: any method on any route gets
' 403 Forbidden with a JSON body naming the refused route. It listens on 127.0.0.1 at the port
' given on its command line (the client's base URL points there) until it is stopped.
'   mono LicenseServer.exe 5080
Imports System.Net
Imports System.Text

Module Program

    Sub Main(args As String())
        Dim port As Integer = Integer.Parse(args(0))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"License server stand-in refusing every request on http://127.0.0.1:{port}/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As Byte() = Encoding.UTF8.GetBytes($"{{""error"":""License request refused"",""path"":""{context.Request.Url.AbsolutePath}""}}")
            context.Response.StatusCode = 403
            context.Response.ContentType = "application/json"
            context.Response.ContentLength64 = body.Length
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

End Module
