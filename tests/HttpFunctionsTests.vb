Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Ralvaria.Networking
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The client functions against a loopback peer that each test starts.
''' </summary>
Public Class HttpFunctionsTests
    ''' <summary>
    ''' Serves one request on http://localhost:iPort/; fReply reads the request and writes the reply.
    ''' </summary>
    Friend Shared Function ServeOnce(iPort As Integer, fReply As Action(Of HttpListenerContext)) As HttpListener
        ' The listener comes back started with one pending accept, and the callback never calls
        ' BeginGetContext again, so only the first request is answered; disposing it in the
        ' caller's Using stops it.
        Dim hl As New HttpListener()
        hl.Prefixes.Add("http://localhost:" & iPort & "/")
        hl.Start()
        hl.BeginGetContext(Sub(ar)
                               Dim ctx = hl.EndGetContext(ar)
                               fReply(ctx)
                               ' Closing the response completes the reply; without it the client
                               ' would keep waiting until its timeout.
                               ctx.Response.Close()
                           End Sub, Nothing)
        Return hl
    End Function

    ''' <summary>
    ''' The content type is set first because the headers go out with the first write to the output
    ''' stream.
    ''' </summary>
    Private Shared Sub Reply(ctx As HttpListenerContext, sContentType As String, bBytes As Byte())
        ctx.Response.ContentType = sContentType
        ctx.Response.OutputStream.Write(bBytes, 0, bBytes.Length)
    End Sub

    Private Shared Function ReadBody(ctx As HttpListenerContext) As String
        Return New StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
    End Function

    <Fact>
    Public Sub HttpGet_SendsBasicAuthAndCookie_ReturnsReplyText()
        ' Both captures are written in the listener callback before it sends the reply, so they
        ' are set once HttpGet has returned and can be asserted after the Using block.
        Dim sAuth As String = "", sCookie As String = ""
        Using hl = ServeOnce(26201, Sub(ctx)
                                        sAuth = ctx.Request.Headers("Authorization")
                                        sCookie = ctx.Request.Headers("Cookie")
                                        Reply(ctx, "text/plain", Text.Encoding.ASCII.GetBytes("hello back"))
                                    End Sub)
            Assert.Equal("hello back", HttpGet("http://localhost:26201/x", 5000, "bob", "secret", "sid=42"))
        End Using
        ' Worked example: "bob:secret" in ASCII gives "Basic Ym9iOnNlY3JldA==".
        Assert.Equal("Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("bob:secret")), sAuth)
        Assert.Equal("sid=42", sCookie)
    End Sub

    <Fact>
    Public Sub HttpGet_ImageReply_ReturnsBase64OfBytes()
        ' Bytes such as 200 and 255 are not text, and the test expects an image reply back as
        ' base64; these six bytes give "AAECyP8K".
        Dim bImage As Byte() = {0, 1, 2, 200, 255, 10}
        Using hl = ServeOnce(26202, Sub(ctx) Reply(ctx, "image/png", bImage))
            Assert.Equal(Convert.ToBase64String(bImage), HttpGet("http://localhost:26202/i.png", 5000))
        End Using
    End Sub

    <Fact>
    Public Sub HttpPost_String_SentAsFormUrlEncodedBody()
        Dim sType As String = "", sBody As String = ""
        Using hl = ServeOnce(26203, Sub(ctx)
                                        sType = ctx.Request.ContentType
                                        sBody = ReadBody(ctx)
                                        Reply(ctx, "text/plain", Text.Encoding.ASCII.GetBytes("posted"))
                                    End Sub)
            ' The test expects the string to be sent unchanged as the body, with the
            ' form-urlencoded content type.
            Assert.Equal("posted", HttpPost("http://localhost:26203/p", "a=1&b=two", 5000))
        End Using
        Assert.Equal("application/x-www-form-urlencoded", sType)
        Assert.Equal("a=1&b=two", sBody)
    End Sub

    ''' <summary>
    ''' Each reply spans hundreds of READ_BUFFER_SIZE reads, so the two workers read at the same time.
    ''' </summary>
    <Fact>
    Public Sub HttpGet_TwoAtOnce_EachGetsItsOwnReply()
        ' Each reply is 2,000,000 characters of a distinct letter, so a swapped or interleaved
        ' reply fails the equality check.
        Dim sA As New String("a"c, 2000000), sB As New String("b"c, 2000000)
        Using hlA = ServeOnce(26206, Sub(ctx) Reply(ctx, "text/plain", Text.Encoding.ASCII.GetBytes(sA))),
              hlB = ServeOnce(26207, Sub(ctx) Reply(ctx, "text/plain", Text.Encoding.ASCII.GetBytes(sB)))
            ' Each worker calls its own peer on its own port, and both run at once on the thread
            ' pool.
            Dim tA = Task.Run(Function() HttpGet("http://localhost:26206/a", 10000))
            Dim tB = Task.Run(Function() HttpGet("http://localhost:26207/b", 10000))
            ' Result blocks until each task ends; both whole strings must match.
            Assert.True(tA.Result = sA AndAlso tB.Result = sB)
        End Using
    End Sub

    <Fact>
    Public Sub HttpFunction_UnknownMethod_ReturnsErrorText()
        ' Nothing listens on 26299, and the expected text keeps two spaces after the colon.
        Assert.Equal("Error:  Unknown HTTP Request ""PUT""", HttpFunction("http://localhost:26299/", 500, Nothing, "PUT"))
    End Sub

    ''' <summary>
    ''' The peer sends its headers and then stalls, so the request is still in flight when the
    ''' time runs out. (A peer that sends nothing at all trips WebRequest.Timeout, set to the same
    ''' iTimeout, a moment before the wait ends, and that gives "Error: Web Exception".)
    ''' </summary>
    <Fact>
    Public Sub HttpGet_PeerStalls_ReturnsEmptyAfterTimeout()
        Dim tl As New TcpListener(IPAddress.Loopback, 26204)
        tl.Start()
        ' Content-Length promises 100 bytes but only the 7 of "partial" follow, so the client
        ' keeps waiting for the other 93.
        Dim bHead = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: 100" & vbCrLf & vbCrLf & "partial")
        Dim tc As TcpClient = Nothing
        ' The accepted client is left open, so the connection stays silent after the head.
        tl.BeginAcceptTcpClient(Sub(ar)
                                    tc = tl.EndAcceptTcpClient(ar)
                                    tc.GetStream().Write(bHead, 0, bHead.Length)
                                End Sub, Nothing)
        Try
            Dim sw = Stopwatch.StartNew()
            Assert.Equal("", HttpGet("http://localhost:26204/slow", 1000))
            ' The bounds check that the call waited about the 1000 ms timeout and did not hang.
            Assert.InRange(sw.ElapsedMilliseconds, 900, 3000)
        Finally
            ' Stopping in Finally frees port 26204 even when an assert fails.
            tl.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub HttpPostFile_SendsFilePartAndFields()
        Dim sType As String = "", sBody As String = ""
        Using hl = ServeOnce(26205, Sub(ctx)
                                        sType = ctx.Request.ContentType
                                        sBody = ReadBody(ctx)
                                        Reply(ctx, "text/plain", Text.Encoding.ASCII.GetBytes("stored"))
                                    End Sub)
            Dim di As New Dictionary(Of String, String) From {{"user", "bob"}, {"tag", "x1"}}
            Using ms As New MemoryStream(Text.Encoding.UTF8.GetBytes("file bytes here"))
                ' The host with its port and the path are passed separately.
                Assert.Equal("stored", HttpPostFile("localhost:26205", "/upload", ms, "notes.txt", di))
            End Using
            ' The count is still 2, so the call neither adds nor removes fields in the caller's
            ' dictionary.
            Assert.Equal(2, di.Count)
        End Using
        Assert.StartsWith("multipart/form-data; boundary=", sType)
        ' Worked example: for "multipart/form-data; boundary=XYZ" the first "=" is the boundary's,
        ' giving the delimiter "--XYZ".
        Dim sBoundary = "--" & sType.Substring(sType.IndexOf("=") + 1)
        ' Each part is the delimiter, CRLF, its headers, a blank line, the content, then CRLF.
        Assert.Contains(sBoundary & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""notes.txt""" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "file bytes here" & vbCrLf, sBody)
        Assert.Contains(sBoundary & vbCrLf & "Content-Disposition: form-data; name=""user""" & vbCrLf & vbCrLf & "bob" & vbCrLf, sBody)
        Assert.Contains(sBoundary & vbCrLf & "Content-Disposition: form-data; name=""tag""" & vbCrLf & vbCrLf & "x1" & vbCrLf, sBody)
        ' The closing delimiter ends in "--" with nothing after it.
        Assert.EndsWith(sBoundary & "--", sBody)
    End Sub

    <Fact>
    Public Sub PostWithMultipartData_ClosedPort_ReturnsEmptyAndError()
        Dim sErr As String = ""
        Using ms As New MemoryStream(New Byte() {1, 2, 3})
            ' Nothing listens on 26298; the call returns an empty string and reports the failure
            ' through its last argument instead of throwing.
            Assert.Equal("", PostWithMultipartData("localhost:26298", "/upload", "text/plain", "file", ms, "a.bin", Nothing, "", "", sErr))
        End Using
        Assert.NotEqual("", sErr)
    End Sub
End Class
