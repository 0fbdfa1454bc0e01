' One class, so xunit runs these one at a time on the Windows Forms message loop.
Public Class WebBrowserTests
    ''' <summary>
    ''' xunit builds a new class instance for each test, so every test starts with its own control
    ''' and wrapper, and state left by one test does not carry into the next.
    ''' </summary>
    Private ReadOnly Control As New System.Windows.Forms.WebBrowser
    Private ReadOnly Browser As New Security.WebBrowser(Control)

    Private Shared Function PageUrl(ByVal name As String) As String
        Return New Uri(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pages", name)).AbsoluteUri
    End Function

    ''' <summary>
    ''' Every page is opened with the same "user=u1" post data, and the returned string is the
    ''' loaded page's HTML, as the body test checks.
    ''' </summary>
    Private Function Open(ByVal name As String) As String
        Return Browser.WebBrowserPostData(PageUrl(name), "user=u1")
    End Function

    <Fact>
    Public Sub SleepWaitsTheSecondsGiven()
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Browser.Sleep(1)
        Assert.True(watch.ElapsedMilliseconds >= 1000)
    End Sub

    <Fact>
    Public Sub IsLoadcomSuccessIsFalseWhenNothingLoadsInTime()
        Dim watch = Diagnostics.Stopwatch.StartNew()
        ' Nothing has been navigated yet, so the call must wait out its full one-second limit and
        ' then report failure.
        Assert.False(Browser.IsLoadcomSuccess(1))
        Assert.True(watch.ElapsedMilliseconds >= 1000)
    End Sub

    <Fact>
    Public Sub GetVerificationImageLoadsAnImageAndKeepsTheOldOneOnFailure()
        ' Binding to port 0 lets the system choose a free port, which is read and released so
        ' HttpListener can take it.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim png As New MemoryStream
        Using image As New Bitmap(3, 2)
            image.Save(png, Imaging.ImageFormat.Png)
        End Using
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' Serves exactly two requests: the PNG for /code.png and a plain "no image" text body for
        ' any other path.
        Task.Run(Sub()
                     For i = 1 To 2
                         Dim context = listener.GetContext()
                         Dim data = If(context.Request.Url.AbsolutePath = "/code.png", png.ToArray(), System.Text.Encoding.ASCII.GetBytes("no image"))
                         context.Response.OutputStream.Write(data, 0, data.Length)
                         context.Response.Close()
                     Next
                 End Sub)
        Dim box As New PictureBox
        ' The address has no scheme, yet the load succeeds, and the 3x2 size shows the PNG bytes
        ' were decoded into the box.
        Assert.True(Browser.GetVerificationImage(box, "127.0.0.1:" & port & "/code.png"))
        Assert.Equal(New Size(3, 2), box.Image.Size)
        Dim before = box.Image
        ' A response that is not an image gives False and leaves the earlier picture in place,
        ' which Assert.Same checks by reference.
        Assert.False(Browser.GetVerificationImage(box, "http://127.0.0.1:" & port & "/page"))
        Assert.Same(before, box.Image)
        listener.Stop()
        Dim secure As New Sockets.TcpListener(IPAddress.Loopback, 0)
        secure.Start()
        ' A self-signed certificate for the secure address, made with Mono's own X509 builder.
        Dim key As New RSACryptoServiceProvider(2048)
        ' The certificate is self-signed and valid from a day before to a day after now, so it is
        ' current while the test runs.
        Dim builder As New Mono.Security.X509.X509CertificateBuilder(3) With {.SerialNumber = {1}, .IssuerName = "CN=127.0.0.1", .SubjectName = "CN=127.0.0.1", .NotBefore = Date.Now.AddDays(-1), .NotAfter = Date.Now.AddDays(1), .SubjectPublicKey = key, .Hash = "SHA256"}
        ' Packing the certificate and its private key together with the same password gives
        ' X509Certificate2 the private key that AuthenticateAsServer needs.
        Dim pfx As New Mono.Security.X509.PKCS12 With {.Password = "test"}
        pfx.AddCertificate(New Mono.Security.X509.X509Certificate(builder.Sign(key)))
        pfx.AddPkcs8ShroudedKeyBag(key)
        Dim certificate As New X509Certificate2(pfx.GetBytes(), "test")
        Task.Run(Sub()
                     Using client = secure.AcceptTcpClient(), tls As New SslStream(client.GetStream())
                         tls.AuthenticateAsServer(certificate)
                         Dim reader As New StreamReader(tls)
                         ' Reads request header lines until the blank line that ends them, then
                         ' sends a bare response whose Content-Length equals the PNG size.
                         Do While reader.ReadLine() <> ""
                         Loop
                         Dim head = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & png.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                         tls.Write(head, 0, head.Length)
                         tls.Write(png.ToArray(), 0, CInt(png.Length))
                     End Using
                 End Sub)
        ' The self-signed certificate would fail normal validation, so every certificate is
        ' accepted; the setting is process-wide, so Finally puts it back.
        ServicePointManager.ServerCertificateValidationCallback = Function(sender, cert, chain, errors) True
        Try
            Assert.True(Browser.GetVerificationImage(box, "https://127.0.0.1:" & CType(secure.LocalEndpoint, IPEndPoint).Port & "/code.png"))
        Finally
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            secure.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WebBrowserPostDataReturnsTheBodyOnceComplete()
        Assert.Contains("<span class=""Msg"">Hello</span>", Open("page1.html"))
        Assert.True(Browser.IsLoadcomSuccess(1))
    End Sub

    <Fact>
    Public Sub ClickEmenentFollowsTheLinkFoundByAttribute()
        Open("page1.html")
        Browser.ClickEmenent("a", "id=NEXT")
        Assert.EndsWith("/page2.html", Control.Url.AbsoluteUri)
    End Sub

    <Fact>
    Public Sub ClickEmenent2FollowsTheLinkFoundByText()
        Open("page1.html")
        ' The link's text is "Next page", so finding it by "NEXT PAGE" shows the text match
        ' ignores case.
        Browser.ClickEmenent2("a", "NEXT PAGE")
        Assert.EndsWith("/page2.html", Control.Url.AbsoluteUri)
    End Sub

    <Fact>
    Public Sub ClickEmenentSearchesTheDocumentItIsGiven()
        Dim other As New System.Windows.Forms.WebBrowser
        ' A second control loads page1 while Browser's own control moves to page2, so only the
        ' passed document holds a link to follow.
        Call New Security.WebBrowser(other).WebBrowserPostData(PageUrl("page1.html"), "")
        Open("page2.html")
        Browser.ClickEmenent("a", "id=next", other.Document)
        Assert.EndsWith("/page2.html", other.Url.AbsoluteUri)
    End Sub

    <Fact>
    Public Sub FindersByTextReturnTheMatchingElement()
        Open("page1.html")
        ' The span's text is "Hello" yet it is found by "msg", so these finders match more than
        ' the inner text.
        Assert.Equal("Hello", Browser.GetElement2("span", "msg").InnerText)
        Assert.Equal("Next page", Browser.GetElement2("a", "Next page").InnerText)
        Assert.Equal("page2.html", Browser.GetAttributesValue2("a", "NEXT PAGE", "href"))
        Assert.Equal("Hello", Browser.GetElementInnerText2("span", "Msg"))
    End Sub

    <Fact>
    Public Sub FindersByAttributeReturnTheMatchingElement()
        Open("page1.html")
        Assert.Equal("p1", Browser.GetElement("input", "name=PWD").GetAttribute("value"))
        Assert.Equal("p1", Browser.GetAttributesValue("input", "name=PWD", "value"))
        Assert.Equal("Hello", Browser.GetElementInnerText("span", "class=MSG"))
    End Sub

    <Fact>
    Public Sub FindersByAttributeGiveNothingWhenNoneMatches()
        Open("page1.html")
        ' When no input has that name, each finder returns Nothing rather than throwing.
        Assert.Null(Browser.GetElement("input", "name=none"))
        Assert.Null(Browser.GetAttributesValue("input", "name=none", "value"))
        Assert.Null(Browser.GetElementInnerText("input", "name=none"))
    End Sub
End Class
