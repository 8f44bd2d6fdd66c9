' Stand-in for the registration server, a licence server: it prints each request and always refuses (403).
' Usage: RegServer <port>; the program reaches it through http_proxy=http://127.0.0.1:<port>.
Imports System.Net

Module RegServer
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on port " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Console.WriteLine(context.Request.HttpMethod & " " & context.Request.Url.ToString())
            Using reader As New IO.StreamReader(context.Request.InputStream)
                For Each field As String In reader.ReadToEnd().Split("&"c)
                    Console.WriteLine("  " & Uri.UnescapeDataString(field))
                Next
            End Using
            context.Response.StatusCode = 403
            context.Response.Close()
        Loop
    End Sub
End Module
