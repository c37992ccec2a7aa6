' Stand-in for the vendor's download server, which can't be reached here.
'   VendorServer <folder> <port>
' answers a request for /some/path with <folder>/some/path (404 when it is missing) and prints
' each request. The program's URLs name the vendor's host, so it is reached as their proxy:
' http_proxy=http://127.0.0.1:<port>.
Imports System.Net

Module VendorServer

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & args(1) & "/")
        listener.Start()
        Console.WriteLine("Serving " & args(0) & " on port " & args(1))
        Do
            Dim context = listener.GetContext()
            Dim file = IO.Path.Combine(args(0), Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c))
            If IO.File.Exists(file) Then
                Dim content = IO.File.ReadAllBytes(file)
                context.Response.ContentLength64 = content.Length
                context.Response.OutputStream.Write(content, 0, content.Length)
            Else
                context.Response.StatusCode = 404
            End If
            Console.WriteLine("{0} {1} {2}", context.Request.HttpMethod, context.Request.Url, context.Response.StatusCode)
            context.Response.Close()
        Loop
    End Sub

End Module
