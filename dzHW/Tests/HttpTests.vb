Imports System.Net
Imports System.Threading

Public Class HttpTests
    ''' <summary>Answers one request with its method, body and a header, then stops.</summary>
    Private Shared Function Serve(ByRef url As String, ByRef listener As HttpListener) As Thread
        ' Binding to port 0 makes the system pick a free port, which is read, released, and then
        ' given to HttpListener.
        Dim port As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start() : port = CType(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
        url = "http://127.0.0.1:" & port & "/echo"
        listener = New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' The ByRef parameter is copied to a local because a lambda cannot capture a ByRef
        ' parameter.
        Dim l As HttpListener = listener
        Dim t As New Thread(Sub()
                                Dim ctx As HttpListenerContext = l.GetContext()
                                Dim body As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                ' The reply echoes the method, content type, X-Test header and
                                ' body separated by |, then adds ü to check UTF-8 decoding on the
                                ' client.
                                Dim reply As Byte() = Encoding.UTF8.GetBytes(ctx.Request.HttpMethod & "|" & ctx.Request.ContentType & "|" & ctx.Request.Headers("X-Test") & "|" & body & "|ü")
                                ' Turning off keep-alive and setting an exact ContentLength64 let
                                ' the client see where the body ends.
                                ctx.Response.KeepAlive = False
                                ctx.Response.ContentType = "text/plain; charset=utf-8"
                                ctx.Response.AddHeader("X-Reply", "yes")
                                ctx.Response.ContentLength64 = reply.Length
                                ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                                ' After this one response the thread ends, which the tests confirm
                                ' with Join.
                                ctx.Response.Close()
                            End Sub)
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub GetReturnsBodyHeadersAndContentType()
        Dim url As String = Nothing
        Dim listener As HttpListener = Nothing
        Dim t As Thread = Serve(url, listener)
        Dim req As New HTTP.WebRequest(url)
        ' The 5-second timeout stops a failed exchange from hanging the test.
        req.TimeOut = 5000
        req.AddHeader("X-Test", "one")
        ' Headers returns the header text, so an added header shows up as "Name: value".
        Assert.Contains("X-Test: one", req.Headers)
        Dim res As New HTTP.WebResponse()
        ' GetResponse sends the request, and the result goes into the WebResponse wrapper through
        ' Value.
        res.Value = req.GetResponse()
        Assert.Equal("text/plain; charset=utf-8", res.ContentType)
        Assert.Contains("X-Reply: yes", res.Headers)
        ' A GET carries no content type or body, so those slots are empty; ü takes two bytes, so
        ' ContentLength counts bytes, not characters.
        Assert.Equal(res.ContentLength, CLng(Encoding.UTF8.GetByteCount("GET||one||ü")))
        Assert.Equal("GET||one||ü", res.GetString())
        res.Close()
        req.Dispose()
        ' Join confirms the server thread has finished its single request.
        Assert.True(t.Join(5000))
        listener.Stop()
    End Sub

    <Fact>
    Public Sub PostSendsBodyThroughGetStream()
        Dim url As String = Nothing
        Dim listener As HttpListener = Nothing
        Dim t As Thread = Serve(url, listener)
        Dim req As New HTTP.WebRequest(url, 65001)
        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        Dim data As Byte() = Encoding.UTF8.GetBytes("a=1&b=2")
        ' ContentLength is set before the body is written to the request stream.
        req.ContentLength = data.Length
        ' The body goes into GetStream before GetResponse sends the request.
        req.GetStream().Write(data, 0, data.Length)
        Dim res As New HTTP.WebResponse(65001)
        res.Value = req.GetResponse()
        ' The raw stream is read directly; X-Test was never added, so its slot is empty.
        Assert.Equal("POST|application/x-www-form-urlencoded||a=1&b=2|ü", New StreamReader(res.GetStream()).ReadToEnd())
        res.Dispose()
        req.Dispose()
        Assert.True(t.Join(5000))
        listener.Stop()
    End Sub

    <Fact>
    Public Sub CredentialsProxyAndErrors()
        ' The test expects nothing to listen on loopback port 1, so connecting fails and
        ' GetResponse throws WebException.
        Dim req As New HTTP.WebRequest("http://127.0.0.1:1/", "user", "secret")
        req.TimeOut = 3000
        Assert.Throws(Of WebException)(Function() req.GetResponse())
        ' Close and Dispose do nothing before a response is assigned; other members throw.
        Dim res As New HTTP.WebResponse()
        res.Close()
        res.Dispose()
        Assert.Throws(Of NullReferenceException)(Function() res.GetString())
        ' SetProxy changes the process-wide default proxy, so the old one is saved here and
        ' restored in Finally.
        Dim before As IWebProxy = WebRequest.DefaultWebProxy
        Try
            req.SetProxy("127.0.0.1", 3128, True)
            Dim p As WebProxy = CType(WebRequest.DefaultWebProxy, WebProxy)
            ' Host and port become an http URI, and the True argument turns on BypassProxyOnLocal.
            Assert.Equal(New Uri("http://127.0.0.1:3128/"), p.Address)
            Assert.True(p.BypassProxyOnLocal)
        Finally
            WebRequest.DefaultWebProxy = before
        End Try
    End Sub
End Class
