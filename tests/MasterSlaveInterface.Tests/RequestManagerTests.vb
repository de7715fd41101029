' Tests RequestManager's JSON, XML and form calls against an in-process HttpListener bound to a
' free loopback port. Each test fills Routes with path-to-status-and-body entries, calls the
' manager with a new HttpClient, then checks the parsed result and what the server recorded of the
' request. Serve writes LastBody, LastContentType and LastAuthorization before closing each
' response, so once an awaited call returns, those fields describe that call. Dispose stops the
' listener, which ends the loop.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports MasterSlaveInterface
Imports Xunit

''' <summary>
''' RequestManager against a local HTTP listener on 127.0.0.1: each request is answered with
''' the status and body of the route it asks for, and the last request body is kept.
''' </summary>
Public Class RequestManagerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own listener, port and
    ''' routes.
    ''' </summary>
    Private ReadOnly Listener As New HttpListener()
    Private ReadOnly BaseUrl As String
    Private ReadOnly Routes As New Dictionary(Of String, Tuple(Of Integer, String))
    Private LastBody As String
    Private LastContentType As String
    Private LastAuthorization As String

    Public Sub New()
        Logger.SetLogger()
        ' Binding to port 0 lets the system pick a free port, which is read and released so the
        ' HttpListener can claim it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        BaseUrl = $"http://127.0.0.1:{port}/"
        Listener.Prefixes.Add(BaseUrl)
        Listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    ''' <summary>
    ''' Runs until GetContextAsync throws, which happens once Dispose stops the listener.
    ''' </summary>
    Private Async Sub Serve()
        While Listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = Await Listener.GetContextAsync()
            Catch
                Return
            End Try
            ' The body is read before the reply is written, so the test can inspect it after its
            ' call completes.
            Using r As New IO.StreamReader(ctx.Request.InputStream)
                LastBody = r.ReadToEnd()
            End Using
            LastContentType = ctx.Request.ContentType
            LastAuthorization = ctx.Request.Headers("Authorization")
            Dim route As Tuple(Of Integer, String) = Nothing
            ' Keys are absolute paths with a leading slash; any path without a route gets 404 and
            ' an empty body.
            If Not Routes.TryGetValue(ctx.Request.Url.AbsolutePath, route) Then route = Tuple.Create(404, "")
            ctx.Response.StatusCode = route.Item1
            Dim bytes = Encoding.UTF8.GetBytes(route.Item2)
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub

    <Fact>
    Public Async Function PostJsonAsync_ParsesReplyIntoClassAndTakesStringAndBooleanRaw() As Task
        Routes("/api/galrorostatus") = Tuple.Create(200, "{""Success"":true,""Message"":""ok""}")
        Routes("/text") = Tuple.Create(200, """quoted""")
        Routes("/flag") = Tuple.Create(200, "true")
        Dim rm As New RequestManager()
        Dim status As New GalroroStatus With {.Ip = "127.0.0.2", .Status = GalroroStatus.SLAVE_STATUS.RUNNING}

        ' BaseUrl ends with a slash, so relative paths are appended without one.
        Dim reply = Await rm.PostJsonAsync(Of NPResponse)(New HttpClient(), BaseUrl & "api/galrorostatus", status)
        Assert.True(reply.Success)
        Assert.Equal("ok", reply.Message)
        ' The enum goes out as its name, not its number.
        Assert.Contains("""Status"":""RUNNING""", LastBody)
        Assert.StartsWith("application/json", LastContentType)

        ' A String result is the reply body as is, quotes included, not a decoded JSON string.
        Assert.Equal("""quoted""", Await rm.PostJsonAsync(Of String)(New HttpClient(), BaseUrl & "text", status))
        Assert.True(Await rm.PostJsonAsync(Of Boolean)(New HttpClient(), BaseUrl & "flag", status))

        ' An authorized post carries the manager's token, as an authorized put does.
        Await rm.PostJsonAsync(Of NPResponse)(New HttpClient(), BaseUrl & "api/galrorostatus", status, True)
        ' The header is taken from the last request, the authorized post just made.
        Assert.Equal("Bearer YOUR_AUTH_TOKEN", LastAuthorization)
    End Function

    <Fact>
    Public Async Function GetJsonAsync_ReadsOkReplyAndRecordsOtherStatus() As Task
        ' UnusedPower is sent but only Ip and NominalPower are checked.
        Routes("/params") = Tuple.Create(200, "{""Ip"":""127.0.0.3"",""NominalPower"":12.5,""UnusedPower"":2}")
        Routes("/none") = Tuple.Create(204, "")
        Dim rm As New RequestManager()

        Dim p = Await rm.GetJsonAsync(Of GalroroParameters)(New HttpClient(), BaseUrl & "params")
        Assert.Equal("127.0.0.3", p.Ip)
        Assert.Equal(12.5F, p.NominalPower)

        ' A 204 reply gives Nothing and leaves the code in HttpResponseStatusError.
        Assert.Null(Await rm.GetJsonAsync(Of GalroroParameters)(New HttpClient(), BaseUrl & "none"))
        Assert.Equal(HttpStatusCode.NoContent, rm.HttpResponseStatusError)
    End Function

    <Fact>
    Public Async Function XmlAndForm_ReadJsonInsideXmlRoot() As Task
        ' The JSON sits as text inside an XML root element; all three calls below read the same
        ' reply.
        Routes("/xml") = Tuple.Create(200, "<?xml version=""1.0""?><string>{""Success"":true,""Message"":""xml""}</string>")
        Dim rm As New RequestManager()

        Dim posted = Await rm.PostXmlAsync(Of NPResponse)(New HttpClient(), BaseUrl & "xml", New GalroroParameters With {.Ip = "127.0.0.4"})
        Assert.Equal("xml", posted.Message)
        ' The request body is the object serialized as XML, one element per property.
        Assert.Contains("<Ip>127.0.0.4</Ip>", LastBody)

        Dim got = Await rm.GetXmlAsync(Of NPResponse)(New HttpClient(), BaseUrl & "xml")
        Assert.True(got.Success)

        Dim form = Await rm.PostFormAsync(Of NPResponse)(New HttpClient(), BaseUrl & "xml", {New KeyValuePair(Of String, String)("a", "1 2")})
        Assert.Equal("xml", form.Message)
        ' Form encoding turns the space into a plus sign.
        Assert.Equal("a=1+2", LastBody)
        Assert.Equal("application/x-www-form-urlencoded", LastContentType)
    End Function

    <Fact>
    Public Async Function ErrorReplies_AreLoggedAndGiveNothing() As Task
        Routes("/fail") = Tuple.Create(500, "")
        Dim rm As New RequestManager()
        ' On a 500 the three post variants return Nothing, while GetXmlAsync below throws
        ' HttpRequestException instead.
        Assert.Null(Await rm.PostJsonAsync(Of NPResponse)(New HttpClient(), BaseUrl & "fail", New GalroroStatus()))
        Assert.Null(Await rm.PostXmlAsync(Of NPResponse)(New HttpClient(), BaseUrl & "fail", New GalroroStatus()))
        Assert.Null(Await rm.PostFormAsync(Of NPResponse)(New HttpClient(), BaseUrl & "fail", {}))
        Await Assert.ThrowsAsync(Of HttpRequestException)(Function() rm.GetXmlAsync(Of NPResponse)(New HttpClient(), BaseUrl & "fail"))
    End Function
End Class
