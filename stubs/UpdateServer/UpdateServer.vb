' Stand-in for the update server, on http://127.0.0.1:8765/: GET serves the files under the folder
' given as argument (www/ by default), POST /index.php?package=update prints the received version= value.
Module UpdateServer

    Sub Main(args As String())
        Dim root = If(args.Length > 0, args(0), "www")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:8765/")
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim request = context.Request
            Dim file = Path.Combine(root, request.Url.AbsolutePath.TrimStart("/"c))
            If request.HttpMethod = "POST" AndAlso request.Url.PathAndQuery = "/index.php?package=update" Then
                Dim body = New StreamReader(request.InputStream).ReadToEnd()
                Console.WriteLine("notification: " & body.Substring(body.IndexOf("version=") + 8))
            ElseIf request.HttpMethod = "GET" AndAlso IO.File.Exists(file) Then
                Dim data = IO.File.ReadAllBytes(file)
                context.Response.OutputStream.Write(data, 0, data.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub

End Module
