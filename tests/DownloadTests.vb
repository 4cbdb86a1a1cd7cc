''' <summary>
''' Drives the real window as a user would, against servers on 127.0.0.1 that each test starts.
''' </summary>
Public Class DownloadTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty, randomly named
    ''' folder under the temp path, which the file counts and Assert.Empty checks rely on.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, which is read and then released so the
        ' HttpListener can bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' Answers every request to a new listener on 127.0.0.1 and returns its address.
    Private Shared Function Serve(ByVal answer As Action(Of HttpListenerContext), Optional ByVal login As AuthenticationSchemes = AuthenticationSchemes.Anonymous) As String
        Dim address As String = "http://127.0.0.1:" & FreePort() & "/"
        Dim listener As New HttpListener With {.AuthenticationSchemes = login}
        listener.Prefixes.Add(address)
        listener.Start()
        ' The loop never ends: one pool thread answers requests one at a time, and Close sends
        ' whatever answer set, even just a status code.
        ThreadPool.QueueUserWorkItem(Sub(state)
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                answer(context)
                context.Response.Close()
            Loop
        End Sub)
        Return address
    End Function

    Private Shared Sub Send(ByVal context As HttpListenerContext, ByVal text As String)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
        ' Setting the length before writing sends a Content-Length header; it counts UTF-8 bytes,
        ' not characters.
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ' Types the address and this test's folder, lets fill type the rest, clicks Download and waits
    ' until Download is enabled again, answering the "File Exists" box with answer.
    Private Function Download(ByVal url As String, Optional ByVal fill As Action(Of frmFileDownload) = Nothing, Optional ByVal answer As DialogResult = DialogResult.None) As frmFileDownload
        Dim form As New frmFileDownload
        form.Show()
        form.txtURL.Text = url
        form.txtFolder.Text = folder
        If fill IsNot Nothing Then fill(form)
        form.btnDownload.PerformClick()
        Dim deadline As Date = Date.Now.AddSeconds(20)
        ' The test thread owns the window, so DoEvents must run the reports the download thread
        ' posts with BeginInvoke; without it Enabled never changes and the loop waits out its 20
        ' seconds.
        Do Until form.btnDownload.Enabled OrElse Date.Now > deadline
            Application.DoEvents()
            Thread.Sleep(10)
            ' OpenForms is copied because it changes as boxes open and close; setting DialogResult
            ' closes the box, and Invoke runs that on the box's own thread.
            For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If box.Text = "File Exists" AndAlso answer <> DialogResult.None Then box.Invoke(Sub() box.DialogResult = answer)
            Next
        Loop
        ' A later report of the same download, such as a second error, would arrive by now.
        Thread.Sleep(300)
        ' Runs any such late report before the caller reads the status.
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub DownloadSavesTheServedTextAndShowsCompletion()
        ' UTF-8 with a byte order mark: the file must get every byte as sent.
        Dim text As String = ChrW(&HFEFF) & "café" & New String("x"c, 3000)
        ' The served text is 3008 bytes: 3 for the mark, 5 for café and 3000 x's.
        Dim form As frmFileDownload = Download(Serve(Sub(c) Send(c, text)) & "files/a.txt")
        Assert.Equal(Encoding.UTF8.GetBytes(text), File.ReadAllBytes(Path.Combine(folder, "a.txt")))
        Assert.Equal("Download complete", form.lblStatus.Text)
        Assert.True(form.btnDownload.Enabled)
        ' A length over 2 GB is counted too; this server breaks off after the first bytes.
        Download(Serve(Sub(c)
            ' 3,000,000,000 is above Int32.MaxValue, 2,147,483,647.
            c.Response.ContentLength64 = 3000000000L
            c.Response.OutputStream.Write(Encoding.ASCII.GetBytes("start"), 0, 5)
            c.Response.Abort()
        End Sub) & "big.iso")
        ' The partial file keeps the 5 bytes received before the connection broke.
        Assert.Equal("start", File.ReadAllText(Path.Combine(folder, "big.iso")))
    End Sub

    <Fact>
    Public Sub FileIsNamedFromTheFinalAddressOrDefaultHtm()
        Dim url As String = Serve(Sub(c)
            If c.Request.Url.AbsolutePath = "/old.txt" Then
                ' The file must be named from the redirect target, new.txt, not from the typed
                ' old.txt.
                c.Response.Redirect(New Uri(c.Request.Url, "/files/new.txt").ToString())
            Else
                ' Each answer is its own path, so a file's content shows which request filled it.
                Send(c, c.Request.Url.AbsolutePath)
            End If
        End Sub)
        Download(url & "old.txt")
        ' An address ending in a slash has no file name, so the file is called default.htm.
        Download(url)
        Assert.Equal("/files/new.txt", File.ReadAllText(Path.Combine(folder, "new.txt")))
        Assert.Equal("/", File.ReadAllText(Path.Combine(folder, "default.htm")))
        ' Exactly two files means nothing was saved as old.txt.
        Assert.Equal(2, Directory.GetFiles(folder).Length)
    End Sub

    <Fact>
    Public Sub ErrorsShowOnTheStatusLineAndWriteNoFile()
        Dim url As String = Serve(Sub(c) If c.Request.Url.AbsolutePath = "/gone.txt" Then c.Response.StatusCode = 404 Else Send(c, "text"))
        ' Each failing case must end with the button enabled again and the reason on the status
        ' line.
        Dim form As frmFileDownload = Download("")
        Assert.Contains("URI", form.lblStatus.Text)
        Assert.True(form.btnDownload.Enabled)
        form = Download(url & "gone.txt")
        Assert.Contains("(404)", form.lblStatus.Text)
        Assert.True(form.btnDownload.Enabled)
        ' A folder that does not exist must fail rather than be created, as the check below
        ' confirms.
        form = Download(url & "a.txt", Sub(f) f.txtFolder.Text = Path.Combine(folder, "missing"))
        Assert.Contains("missing", form.lblStatus.Text)
        Assert.True(form.btnDownload.Enabled)
        Assert.Empty(Directory.GetFileSystemEntries(folder))
    End Sub

    <Fact>
    Public Sub ExistingFileIsReplacedOnOkAndKeptOnCancel()
        Dim url As String = Serve(Sub(c) Send(c, "new")) & "a.txt"
        Dim target As String = Path.Combine(folder, "a.txt")
        ' The file is there before any download, so each one raises the File Exists box.
        File.WriteAllText(target, "old")
        ' Each refused download must free its connection, or the third one to the host waits.
        Download(url, answer:=DialogResult.Cancel)
        Dim form As frmFileDownload = Download(url, answer:=DialogResult.Cancel)
        Assert.Equal("File exists change the file name before downloading", form.lblStatus.Text)
        Assert.Equal("old", File.ReadAllText(target))
        form = Download(url, answer:=DialogResult.OK)
        Assert.Equal("Download complete", form.lblStatus.Text)
        Assert.Equal("new", File.ReadAllText(target))
    End Sub

    <Fact>
    Public Sub LoginReachesTheServer()
        Dim url As String = Serve(Sub(c)
            ' With Basic set, HttpListener itself answers 401 to requests without credentials, so
            ' answer only sees requests carrying a user name and password.
            Dim login As HttpListenerBasicIdentity = CType(c.User.Identity, HttpListenerBasicIdentity)
            If login.Name = "ann" AndAlso login.Password = "secret" Then Send(c, "private") Else c.Response.StatusCode = 401
        End Sub, AuthenticationSchemes.Basic) & "p.txt"
        ' A user name with an empty password reaches the server and is refused.
        Dim form As frmFileDownload = Download(url, Sub(f) f.txtUserName.Text = "ann")
        Assert.Contains("(401)", form.lblStatus.Text)
        Assert.True(form.btnDownload.Enabled)
        Assert.Empty(Directory.GetFiles(folder))
        Download(url, Sub(f)
            f.txtUserName.Text = "ann"
            f.txtPassword.Text = "secret"
        End Sub)
        Assert.Equal("private", File.ReadAllText(Path.Combine(folder, "p.txt")))
    End Sub

    <Fact>
    Public Sub ProxyGetsTheAddressAndTheProxyLogin()
        ' A raw TCP listener plays the proxy, so the test sees the request head exactly as sent.
        Dim proxy As New TcpListener(IPAddress.Loopback, 0)
        proxy.Start()
        Dim requestLine As String = Nothing
        ThreadPool.QueueUserWorkItem(Sub(state)
            Do
                Using client As TcpClient = proxy.AcceptTcpClient()
                    Dim reader As New StreamReader(client.GetStream())
                    Dim line As String = reader.ReadLine()
                    If requestLine Is Nothing Then requestLine = line
                    ' Unless the right login arrives, the answer is 407 with a Basic challenge,
                    ' which asks the client to retry with the proxy login.
                    Dim answer As String = "407 Proxy Authentication Required" & vbCrLf & "Proxy-Authenticate: Basic realm=""proxy"""
                    ' Header lines are read up to the blank line that ends the request head.
                    Do While line <> ""
                        ' The expected header carries the Base64 of pat:pw.
                        If line = "Proxy-Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("pat:pw")) Then answer = "200 OK"
                        line = reader.ReadLine()
                    Loop
                    Dim bytes() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & answer & vbCrLf & "Connection: close" & vbCrLf & "Content-Length: 4" & vbCrLf & vbCrLf & "text")
                    client.GetStream().Write(bytes, 0, bytes.Length)
                End Using
            Loop
        End Sub)
        Dim fill As Action(Of frmFileDownload) = Sub(f)
            f.chkUseProxy.Checked = True
            f.txtProxyServer.Text = "127.0.0.1"
            f.numProxyPort.Value = CType(proxy.LocalEndpoint, IPEndPoint).Port
            f.txtProxyUserName.Text = "pat"
            f.txtProxyPassword.Text = "pw"
        End Sub
        ' A name without a dot is local and bypasses the proxy, so the proxy's first request is the next.
        Download("http://nodots/p.txt", fill)
        Download("http://files.example.test/p.txt", fill)
        ' Through a proxy the request line carries the absolute address, and the .test name need
        ' not resolve because the proxy answers it.
        Assert.Equal("GET http://files.example.test/p.txt HTTP/1.1", requestLine)
        Assert.Equal("text", File.ReadAllText(Path.Combine(folder, "p.txt")))
    End Sub
End Class
