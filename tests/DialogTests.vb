Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

''' <summary>SuperMessages, AboutBox, InitializationBox, LibVersion, ConvertDialog and
''' UpdateChecker, each answered by the test as a user would.</summary>
Public Class DialogTests

    ''' <summary>Clicks the button named Press on the first open form that has one, after typing
    ''' Typed into its first text box when given.</summary>
    Private Shared Function Answer(ByVal Press As String, Optional ByVal Typed As String = Nothing, Optional ByVal Seen As Action(Of Form) = Nothing) As System.Windows.Forms.Timer
        ' Ticks every 100 ms on this thread's message loop, so it also runs inside the loop of a
        ' modal dialog. The call that shows the dialog does not return until a button is clicked,
        ' so the answer has to come from inside that loop.
        Dim T As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler T.Tick, Sub()
                               ' OpenForms is copied to a list first because clicking a button can
                               ' close a form and change the collection while it is being walked.
                               For Each F As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   Dim All = Every(F)
                                   Dim B = All.OfType(Of Button)().FirstOrDefault(Function(X) X.Text = Press)
                                   If B Is Nothing Then Continue For
                                   ' Stopping before the click makes each timer answer exactly one
                                   ' dialog, so a later tick cannot press a button on the next
                                   ' form that opens.
                                   T.Stop()
                                   If Typed IsNot Nothing Then All.OfType(Of TextBox)().First().Text = Typed
                                   ' Seen runs before the click, while the form is still open, so
                                   ' the callback can both read what was shown and change the
                                   ' choices the click will confirm.
                                   If Seen IsNot Nothing Then Seen(F)
                                   B.PerformClick()
                                   Return
                               Next
                           End Sub
        T.Start()
        ' The caller wraps the timer in Using, so disposing it stops the polling even if no
        ' matching button ever appeared.
        Return T
    End Function

    <Fact>
    Sub MessagesTakeTheUsersAnswer()
        ' The poller is started before the blocking call, so it is already running when the dialog
        ' appears and answers it.
        Using Answer("Yes")
            Assert.True(SuperMessages.AskBox("Go on?", "Ask"))
        End Using
        Using Answer("No")
            Assert.False(SuperMessages.AskBox("Go on?", "Ask"))
        End Using
        Dim Said As String = ""
        ' The callback joins every control's text with "|" and appends the form's title, so the
        ' check below finds "Note" whether it appears as the caption or in the body.
        Using Answer("OK", Seen:=Sub(F) Said = String.Join("|", Every(F).Select(Function(C) C.Text)) & F.Text)
            SuperMessages.MsgBox("All done", "Note")
        End Using
        Assert.Contains("Note", Said)
        Using Answer("OK", "Ada")
            Assert.Equal("Ada", SuperMessages.InputBox("Your name?", "Name", DefaultResponse:="Bob"))
        End Using
        Using Answer("Cancel")
            ' Cancel must give an empty string, not the DefaultResponse "Bob".
            Assert.Equal("", SuperMessages.InputBox("Your name?", "Name", DefaultResponse:="Bob"))
        End Using
    End Sub

    <Fact>
    Sub AboutBoxShowsTheAppAndCloses()
        Dim Texts As New List(Of String)
        Using Owner As New Form With {.Text = "Owner"}
            ' The owner is shown first, so the about box is opened over a live window.
            Owner.Show()
            Using Answer("OK", Seen:=Sub(F) Texts.AddRange(Every(F).Select(Function(C) C.Text).Concat({F.Text})))
                Assert.Equal(DialogResult.OK, SuperMessages.AboutBox(Owner, "Pixie", "1.2.3", PoweredBy:="Magic"))
            End Using
        End Using
        ' Texts holds each control's text plus the window title, so "About Pixie" may be matched
        ' by either.
        Assert.Contains("About Pixie", Texts)
        Assert.Contains("Magic", Texts)
        Assert.Contains("A FenreVel-using application", Texts)
        ' The version and the running file's date, under Mono the mono executable's.
        Assert.Contains(Texts, Function(T) T.StartsWith("Version 1.2.3" & vbCrLf & "built "))
    End Sub

    <Fact>
    Sub SplashShowsStatusAndProgressThenGoes()
        Dim Began = DateTime.Now
        ' With MinimumSeconds 1, Done has to hold the box until a second has passed since Begin.
        ' The test itself sleeps only 300 ms, so the elapsed check after Done shows that the wait
        ' came from Done.
        Dim Splash = InitializationBox.Begin("Pixie", "Starting", MinimumSeconds:=1)
        Assert.True(Splash.Visible)
        Assert.Equal("Pixie", Splash.AppName)
        Splash.Status = "Loading fonts"
        Splash.Progress = 60
        Thread.Sleep(300)
        Assert.Equal("Loading fonts", Splash.Status)
        ' The range lets the bar creep forward on its own after being set to 60, but not reach 100
        ' before Done.
        Assert.InRange(Splash.Progress, 60, 95)
        Splash.Done()
        Assert.True((DateTime.Now - Began).TotalSeconds >= 1)
        Assert.Equal(100, Splash.Progress)
        Assert.True(Splash.IsDisposed)
    End Sub

    <Fact>
    Sub SplashBuiltTooLateIsNotLeftOnScreen()
        ' A logo that arrives slowly, as from a far share, holds the box's thread past Begin's wait.
        Dim Logo = Path.Combine(Scratch(), "logo.png")
        ' A named pipe blocks any reader until a writer opens it, so loading the logo stalls until
        ' the task below writes the PNG about six seconds later.
        Process.Start("mkfifo", Logo).WaitForExit()
        Dim Slow = Task.Run(Sub()
                                Thread.Sleep(6000)
                                Using Png As New MemoryStream(), Pic As New Bitmap(8, 8)
                                    Pic.Save(Png, Imaging.ImageFormat.Png)
                                    File.WriteAllBytes(Logo, Png.ToArray())
                                End Using
                            End Sub)
        ' MinimumSeconds 0 keeps Done from adding a wait of its own. Slow.Wait then lets the pipe
        ' deliver the picture before Done is called.
        Dim Splash = InitializationBox.Begin("Late", Logo:=Logo, MinimumSeconds:=0)
        Slow.Wait()
        Splash.Done()
        ' The test expects that no InitializationBox remains open during the two seconds after
        ' Done, even though the box finished building late.
        Assert.False(Until(Function() Application.OpenForms.OfType(Of InitializationBox)().Any(), 2000))
    End Sub

    <Fact>
    Sub LibraryVersionIsTheAssemblysDate()
        ' The expected text is the assembly file's last write time, written as four-digit year,
        ' month and day, each separated by a dot.
        Assert.Equal(File.GetLastWriteTime(GetType(LibVersion).Assembly.Location).ToString("yyyy.MM.dd"), LibVersion.GetLibraryVersion())
    End Sub

    <Fact>
    Sub ConvertDialogGivesTheChosenKindQualityAndStrip()
        Dim Source = Path.Combine(Scratch(), "shot.png")
        Dim Shown As New List(Of String)
        Using Answer("Convert", Seen:=Sub(F)
                                          ' The first ComboBox's items are recorded by their
                                          ' displayed text. Then WebP, quality 70 and stripping
                                          ' are chosen before Convert is pressed.
                                          Dim Kinds = Every(F).OfType(Of ComboBox)().First()
                                          Shown.AddRange(Kinds.Items.Cast(Of Object)().Select(Function(K) Kinds.GetItemText(K)))
                                          Kinds.SelectedItem = PictureConvert.ByExtension(".webp")
                                          Every(F).OfType(Of NumericUpDown)().First().Value = 70
                                          Every(F).OfType(Of CheckBox)().First().Checked = True
                                      End Sub)
            Dim Choice = ConvertDialog.Ask(Nothing, Source)
            ' The target is the source path with its extension swapped, so shot.png becomes
            ' shot.webp in the same folder.
            Assert.Equal(Path.ChangeExtension(Source, ".webp"), Choice.Target)
            Assert.Equal(70, Choice.Quality)
            Assert.True(Choice.Strip)
        End Using
        ' Shown must equal every kind's caption in the same order, so the combo lists all kinds
        ' and nothing else.
        Assert.Equal(PictureConvert.Kinds.Select(Function(K) K.Caption), Shown)
        Using Answer("Cancel")
            ' Cancelling gives Nothing rather than a choice.
            Assert.Null(ConvertDialog.Ask(Nothing, Source))
        End Using
    End Sub

    ''' <summary>The update check asks https://updates.example/...; the proxy setting https_proxy
    ''' (read by Mono's HttpClient) sends it here: a CONNECT tunnel on 127.0.0.1 ends TLS with a
    ''' throwaway certificate trusted for the test, and hands the request to an HttpListener that
    ''' serves the JSON.</summary>
    <Fact>
    Async Function UpdateCheckComparesTheServedVersion() As Task
        Dim Dir = Scratch(), Pfx = Path.Combine(Dir, "c.pfx")
        ' openssl writes a self-signed certificate and key for the update host, a PKCS#12 copy
        ' with password x, and the certificate's subject hash in h.txt. That hash names the
        ' trust-store file further down.
        Using P = Process.Start(New ProcessStartInfo("bash", $"-c ""openssl req -x509 -newkey rsa:2048 -nodes -subj /CN=updates.example -addext subjectAltName=DNS:updates.example -days 2 -keyout k.pem -out c.pem 2>/dev/null && openssl pkcs12 -export -legacy -in c.pem -inkey k.pem -passout pass:x -out c.pfx && openssl x509 -in c.pem -noout -subject_hash > h.txt""") With {.WorkingDirectory = Dir, .UseShellExecute = False})
            P.WaitForExit()
        End Using
        Dim Cert As New X509Certificate2(Pfx, "x")
        Dim Served As String = "", Asked As New List(Of String)
        Dim Site As New HttpListener, Port = FreePort()
        Site.Prefixes.Add($"http://127.0.0.1:{Port}/") : Site.Start()
        ' Each request is answered with whatever Served holds when it arrives, so the test changes
        ' replies by reassigning it; each requested path is logged in Asked. After Site.Stop,
        ' GetContext throws, the Catch swallows it, and IsListening ends the loop.
        Task.Run(Sub()
            Do While Site.IsListening
                Try
                    Dim C = Site.GetContext()
                    Asked.Add(C.Request.Url.AbsolutePath)
                    Dim Bytes = Text.Encoding.UTF8.GetBytes(Served)
                    ' With keep-alive off, the listener closes each connection after its reply,
                    ' which is what ends the relay's CopyTo.
                    C.Response.ContentType = "application/json" : C.Response.KeepAlive = False
                    C.Response.OutputStream.Write(Bytes, 0, Bytes.Length) : C.Response.Close()
                Catch
                End Try
            Loop
        End Sub)
        ' Port 0 lets the system pick a port, which is read back from LocalEndpoint to build the
        ' proxy address.
        Dim Tunnel As New TcpListener(IPAddress.Loopback, 0) : Tunnel.Start()
        Task.Run(Sub()
            Do
                Dim Client As TcpClient
                ' AcceptTcpClient throws once Tunnel.Stop runs in the Finally, and that ends the
                ' accept loop.
                Try : Client = Tunnel.AcceptTcpClient() : Catch : Exit Do : End Try
                Task.Run(Sub() Relay(Client, Cert, Port))
            Loop
        End Sub)
        Dim Before = Environment.GetEnvironmentVariable("https_proxy")
        Environment.SetEnvironmentVariable("https_proxy", $"http://127.0.0.1:{CType(Tunnel.LocalEndpoint, IPEndPoint).Port}")
        ' Trusted by this user for the test's length only, in Mono's TLS (btls) store of roots.
        Dim Roots = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust")
        ' Files in the trust folder are named by the certificate's subject hash with a .0 suffix,
        ' the lookup scheme of OpenSSL-style hashed directories.
        Dim Trusted = Path.Combine(Roots, File.ReadAllText(Path.Combine(Dir, "h.txt")).Trim() & ".0")
        Directory.CreateDirectory(Roots) : File.Copy(Path.Combine(Dir, "c.pem"), Trusted, True)
        Try
            Served = "{""Version"": ""2.1.0"", ""SetupUrl"": ""https://updates.example/Pixie.exe"", ""ReleaseNotes"": ""Faster""}"
            ' 2.1.0 is above 2.0.9, so this check gives True. The next two give False, one for
            ' equal versions and one for an installed 3.0 that is higher.
            Assert.True(Await UpdateChecker.CheckSilently("Pixie", "2.0.9"))
            Assert.Equal("2.1.0", UpdateChecker.LatestVersion) : Assert.Equal("Faster", UpdateChecker.LatestReleaseNotes)
            Assert.False(Await UpdateChecker.CheckSilently("Pixie", "2.1.0"))
            Assert.False(Await UpdateChecker.CheckSilently("Pixie", "3.0"))
            Served = "{""Version"": ""9.0"", ""SetupUrl"": ""https://updates.example/Pixie.exe""}"
            ' A reply without ReleaseNotes gives False here even though 9.0 is above 1.0.
            Assert.False(Await UpdateChecker.CheckSilently("Pixie", "1.0"))
            ' Four checks mean four requests, each for the same path built from the app name.
            Assert.Equal(4, Asked.Count)
            Assert.All(Asked, Sub(A) Assert.Equal("/Updates/Pixie.json", A))
            ' The prompt to install sits over the form handed in; No leaves things be.
            Served = "{""Version"": ""2.1.0"", ""SetupUrl"": ""https://updates.example/Pixie.exe"", ""ReleaseNotes"": ""Faster""}"
            Dim Was = Threading.SynchronizationContext.Current, Prompt As Form = Nothing
            Using Owner = Shown(New Label), Asking = Answer("No", Seen:=Sub(F) Prompt = F)
                ' With this context, CheckAndInstall's continuations and the prompt they show come
                ' back on this thread, where the Answer timer can find the prompt and press No.
                Threading.SynchronizationContext.SetSynchronizationContext(New OnThisThread())
                ' The call is not awaited, and the prompt is waited for up to 20 seconds below.
                UpdateChecker.CheckAndInstall("Pixie", "2.0.9", Owner)
                Assert.True(Until(Function() Prompt IsNot Nothing, 20000))
                Threading.SynchronizationContext.SetSynchronizationContext(Was)
                Assert.Same(Owner, Prompt.Owner)
            End Using
        Finally
            ' The proxy setting and the trusted root are undone even when an assertion fails, and
            ' stopping both listeners ends their background loops.
            Environment.SetEnvironmentVariable("https_proxy", Before)
            File.Delete(Trusted)
            Site.Stop() : Tunnel.Stop()
        End Try
    End Function

    ''' <summary>A request's head, read up to its blank line.</summary>
    Private Shared Function Head(ByVal From As IO.Stream) As String
        ' The head is read a byte at a time so nothing past the blank line is consumed; a buffered
        ' read could swallow the start of the TLS handshake that follows CONNECT. Each byte
        ' becomes one character, and the end of the stream ends the read early.
        Dim Read As New Text.StringBuilder
        Do Until Read.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim B = From.ReadByte() : If B < 0 Then Exit Do
            Read.Append(ChrW(B))
        Loop
        Return Read.ToString()
    End Function

    Private Shared Function FreePort() As Integer
        Dim L As New TcpListener(IPAddress.Loopback, 0) : L.Start()
        ' Binding port 0 and reading the assigned number back gives a port the system had free at
        ' that moment.
        FreePort = CType(L.LocalEndpoint, IPEndPoint).Port : L.Stop()
    End Function

    ''' <summary>One proxy connection: answers CONNECT, ends TLS, and hands the plain request to
    ''' the listener on Port and its reply back.</summary>
    Private Shared Sub Relay(ByVal Client As TcpClient, ByVal Cert As X509Certificate2, ByVal Port As Integer)
        Try
            Using Client
                Dim Raw = Client.GetStream()
                ' The CONNECT head is read only to get past it; its target is ignored because
                ' every tunnel leads to the local listener.
                Head(Raw)
                Dim Yes = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Raw.Write(Yes, 0, Yes.Length)
                Using Tls As New SslStream(Raw), Back As New TcpClient("127.0.0.1", Port)
                    Tls.AuthenticateAsServer(Cert)
                    ' The listener answers only requests for its own host: the Host line is changed.
                    Dim Asked = Text.RegularExpressions.Regex.Replace(Head(Tls), "(?im)^Host:.*$", $"Host: 127.0.0.1:{Port}" & vbCr)
                    Dim Bytes = Text.Encoding.ASCII.GetBytes(Asked)
                    Back.GetStream().Write(Bytes, 0, Bytes.Length)
                    ' The listener's reply is copied into the TLS stream until the listener closes
                    ' its side.
                    Back.GetStream().CopyTo(Tls)
                End Using
            End Using
        Catch
        End Try
    End Sub

End Class
