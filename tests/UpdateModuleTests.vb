''' <summary>Update_Module against an HttpListener on 127.0.0.1 that records each request.</summary>
Public Class UpdateModuleTests

    ''' <summary>
    ''' Shared by the listener task in Serve, which enqueues, and the test thread, which counts and
    ''' dequeues, so it must be a concurrent collection.
    ''' </summary>
    Private ReadOnly requests As New Concurrent.ConcurrentQueue(Of String)

    ' Serves xml for every GET and records "METHOD path?query body"; points Update_URL at itself.
    Private Function Serve(xml As String) As HttpListener
        ' Binding to port 0 makes the system pick a free port, which is read back and released so
        ' HttpListener can register that same port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Update_URL = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener
        ' Update_URL has no trailing slash, and HttpListener prefixes must end with "/", so the
        ' slash is added only here.
        listener.Prefixes.Add(Update_URL & "/")
        listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                ' Disposing the listener at the end of each test's Using block makes the pending
                ' GetContext throw, which ends this task.
                Do While listener.IsListening
                    Dim context = listener.GetContext()
                    Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
                    ' The body is read before the entry is recorded, so a POST's form data appears
                    ' after its path.
                    requests.Enqueue(context.Request.HttpMethod & " " & context.Request.Url.PathAndQuery & " " & body)
                    Dim data = Text.Encoding.UTF8.GetBytes(xml)
                    context.Response.OutputStream.Write(data, 0, data.Length)
                    context.Response.Close()
                Loop
            End Sub)
        Return listener
    End Function

    Private Sub WaitFor(count As Integer)
        ' On timeout it just returns, and the assertions that follow report the missing requests.
        Dim deadline = Date.Now.AddSeconds(15)
        Do While requests.Count < count AndAlso Date.Now < deadline
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Shared Function EmptyFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        ' The tests pair this with Check_Update: with an empty folder no request is made, and with
        ' one holding Update_Filename two are made.
        Return folder
    End Function

    <Fact>
    Public Sub CheckWithoutToolAsksNothing()
        Using Serve("<item/>")
            EmptyFolder()
            Check_Update()
            ' The absence of requests cannot be waited for, so a fixed pause stands in.
            Threading.Thread.Sleep(500)
            Assert.Empty(requests)
        End Using
    End Sub

    <Fact>
    Public Sub CheckWithToolFetchesUpdateXmlAndNotifies()
        Using Serve("<item><version>1.0.0.0</version><url>http://127.0.0.1/none.exe</url></item>")
            ' The test assembly is copied in only so that a file named Update_Filename exists.
            File.Copy(GetType(Form1).Assembly.Location, Path.Combine(EmptyFolder(), Update_Filename))
            Check_Update()
            WaitFor(2)
            Assert.Contains(requests, Function(r) r.StartsWith("GET /software_updates/lautfm_anzeige/update.xml "))
            Assert.Contains(requests, Function(r) r.StartsWith("POST /index.php?package=update version="))
        End Using
    End Sub

    <Fact>
    Public Sub NotificationPostsBase64OfBase64()
        Using Serve("")
            Send_Update_Notification(New Version(1, 2, 0, 3))
            WaitFor(1)
            Dim request As String = Nothing
            Assert.True(requests.TryDequeue(request))
            Assert.StartsWith("POST /index.php?package=update version=", request)
            ' This skips the 8 characters of "version=" and then decodes twice, because FromBase64
            ' returns text that is itself Base64.
            Dim payload = Convert.FromBase64String(FromBase64(request.Substring(request.IndexOf("version=") + 8)))
            Assert.True(payload.Length >= "lautfm_anzeige##1.2.0.3##".Length)
        End Using
    End Sub

    <Fact>
    Public Sub EncodingHelpersReverseEachOther()
        Dim plain = "lautfm_anzeige##1.0.0.5##0011AABBCCDD"
        Dim encrypted = Encrypt(plain, "test-key")
        ' Encrypt must not reduce to plain Base64 and must round-trip with the same key.
        Assert.NotEqual(ToBase64(plain), encrypted)
        Assert.Equal(plain, Decrypt(encrypted, "test-key"))
        Assert.Equal("YWJj", ToBase64("abc"))
        Assert.Equal("abc", FromBase64("YWJj"))
        Assert.Equal("Hi!", AscToString(72, 105, 33))
    End Sub

End Class
