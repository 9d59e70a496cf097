Imports System.Drawing
Imports System.IdentityModel.Selectors
Imports System.IdentityModel.Tokens
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Ralvaria.Networking
Imports Ralvaria.Utilities
Imports Xunit

''' <summary>
''' The host on fixed loopback ports; its host, handler and icon are Shared, so each test sets the
''' ones it needs and stops its host.
''' </summary>
Public Class SimpleWebServiceTests
    ''' <summary>
    ''' Each entry is the log type's name, a space, then the message; WriteLog locks the list so
    ''' that calls from different threads do not interleave their adds.
    ''' </summary>
    Private ReadOnly m_Log As New List(Of String)

    Private Sub WriteLog(sMsg As String, iType As Logging.LOG_TYPE, iSource As Logging.LOG_SOURCE)
        SyncLock m_Log
            m_Log.Add(iType.ToString() & " " & sMsg)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The handler receives the route without its leading slash, as "handled:some/path" shows.
    ''' </summary>
    Private Shared Function Echo(sUrl As String) As Stream
        Return New MemoryStream(System.Text.Encoding.UTF8.GetBytes("handled:" & sUrl))
    End Function

    ''' <summary>
    ''' Throwing SecurityTokenException is how the validator refuses a login; every pair other than
    ''' bob and secret is refused.
    ''' </summary>
    Private Class BobValidator
        Inherits UserNamePasswordValidator
        Public Overrides Sub Validate(userName As String, password As String)
            If Not (userName = "bob" AndAlso password = "secret") Then Throw New SecurityTokenException("refused")
        End Sub
    End Class

    <Fact>
    Public Sub StartHost_RoutesGetAndPostToHandler_PortInUseFails_RestartServes()
        Dim ws As New cSimpleWebService(AddressOf Echo, Nothing, AddressOf WriteLog)
        Assert.NotNull(ws.StartHost(Of ISimpleWebService)("", 26101))
        Try
            Assert.Equal("handled:some/path", HttpGet("http://localhost:26101/some/path", 5000))
            Assert.Equal("handled:posted/here", HttpPost("http://localhost:26101/posted/here", "x=1", 5000))
        Finally
            ws.StopHost()
        End Try

        ' Holding 26101 with a raw TCP listener makes the next StartHost fail; the test expects
        ' Nothing back and an error line in the log.
        Dim tl As New TcpListener(IPAddress.Loopback, 26101)
        tl.Start()
        Try
            Assert.Null(ws.StartHost(Of ISimpleWebService)("", 26101))
        Finally
            tl.Stop()
        End Try
        Assert.Contains(m_Log, Function(s) s.StartsWith("TYPE_ERROR Error in SimpleWebServiceHost: "))

        ' After the listener is stopped, the same instance starts again on the same port and
        ' serves.
        Assert.NotNull(ws.StartHost(Of ISimpleWebService)("", 26101))
        Try
            Assert.Equal("handled:again", HttpGet("http://localhost:26101/again", 5000))
        Finally
            ws.StopHost()
        End Try
    End Sub

    <Fact>
    Public Sub PostOrGet_EchoesRouteParametersAndBody()
        Dim ws As New cSimpleWebService(AddressOf cSimpleWebService.PostOrGet, Nothing, AddressOf WriteLog)
        ws.StartHost(Of ISimpleWebService)("", 26102)
        Try
            Dim sGet = HttpGet("http://localhost:26102/abc/def?x=1&y=2", 5000)
            ' The route leaves out the query string, the regex needs x=1 to come before y=2, and a
            ' GET has no Body section.
            Assert.Matches("^<html><br/>Route:abc/def<br/>Parameters:.*x=1.*y=2.*</html>$", sGet)
            Assert.DoesNotContain("Body:", sGet)
            Dim sPost = HttpPost("http://localhost:26102/post/here?q=7", "a=1&b=<hello>", 5000)
            Assert.StartsWith("<html><br/>Route:post/here<br/>Parameters:", sPost)
            Assert.Contains("q=7", sPost)
            ' The POST body is HTML-encoded: "a=1&b=<hello>" becomes "a=1&amp;b=&lt;hello&gt;".
            Assert.EndsWith("<br/>Body: " & vbCrLf & "a=1&amp;b=&lt;hello&gt;</html>", sPost)
        Finally
            ws.StopHost()
        End Try
    End Sub

    <Fact>
    Public Sub FavIcon_ServesIconBytes_OrNoBodyWithoutIcon()
        Dim ws As New cSimpleWebService(AddressOf Echo, SystemIcons.Application, AddressOf WriteLog)
        ws.StartHost(Of ISimpleWebService)("", 26103)
        Try
            Assert.Equal(Convert.ToBase64String(ConvertIconToByteArray(SystemIcons.Application)), HttpGet("http://localhost:26103/favicon.ico", 5000))
            ' Only the exact favicon.ico path is served from the icon; any other .ico path goes to
            ' the handler.
            Assert.Equal("handled:other.ico", HttpGet("http://localhost:26103/other.ico", 5000))
            ' icFavIcon is Shared, so clearing it changes what the running host serves.
            cSimpleWebService.icFavIcon = Nothing
            ' WebClient returns the raw bytes, so an empty body shows up as length 0.
            Using wc As New WebClient()
                Assert.Equal(0, wc.DownloadData("http://localhost:26103/favicon.ico").Length)
            End Using
        Finally
            ws.StopHost()
        End Try
    End Sub

    <Fact>
    Public Sub BasicAuth_RefusesMissingAndWrongCredentials_ServesRightOnes()
        Dim ws As New cSimpleWebService(AddressOf Echo, Nothing, AddressOf WriteLog)
        ' Passing the validator makes the host require Basic credentials on every request.
        ws.StartHost(Of ISimpleWebService)("", 26104, -1, New BobValidator())
        Try
            ' Missing and wrong credentials both give the same "Error: Web Exception" text.
            Assert.Equal("Error: Web Exception", HttpGet("http://localhost:26104/private", 2000))
            Assert.Equal("Error: Web Exception", HttpGet("http://localhost:26104/private", 2000, "bob", "wrong"))
            Assert.Equal("handled:private", HttpGet("http://localhost:26104/private", 5000, "bob", "secret"))
        Finally
            ws.StopHost()
        End Try
    End Sub

    ''' <summary>
    ''' Registers the test's self-signed localhost pair for the port as httpcfg does, then accepts
    ''' that certificate as a caller would.
    ''' </summary>
    <Fact>
    Public Sub Https_ServesHandlerReply()
        ' Mono's HttpListener loads the certificate and key for an HTTPS port from this folder,
        ' named after the port.
        Dim sDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener")
        Dim sData = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        Directory.CreateDirectory(sDir)
        File.Copy(Path.Combine(sData, "localhost.cer"), Path.Combine(sDir, "26105.cer"), True)
        File.Copy(Path.Combine(sData, "localhost.pvk"), Path.Combine(sDir, "26105.pvk"), True)
        ' The certificate is self-signed, so every server certificate is accepted; the callback is
        ' process-wide, so it is reset in Finally.
        ServicePointManager.ServerCertificateValidationCallback = Function(sender, cert, chain, errors) True
        Dim ws As New cSimpleWebService(AddressOf Echo, Nothing, AddressOf WriteLog)
        ' The HTTP port is 0 and the HTTPS port is 26105.
        Assert.NotNull(ws.StartHost(Of ISimpleWebService)("", 0, 26105))
        Try
            Assert.Equal("handled:secure/path", HttpGet("https://localhost:26105/secure/path", 5000))
        Finally
            ws.StopHost()
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            ' Deleting the pair leaves no certificate registered for 26105 after the test.
            File.Delete(Path.Combine(sDir, "26105.cer"))
            File.Delete(Path.Combine(sDir, "26105.pvk"))
        End Try
    End Sub
End Class
