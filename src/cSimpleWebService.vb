' Hosts one service instance as a web-style HTTP and/or HTTPS endpoint, handing GET and POST
' requests to a shared delegate and serving a favicon. The constructor writes the delegate and
' icon into shared fields, so they outlive the instance, and a later construction that passes
' Nothing keeps the earlier values. StartHost wraps this instance in the shared ServiceHost, adds
' one endpoint per positive port, optionally adds Basic authentication and a certificate, opens
' the host and logs its addresses. StopHost tears the host down, and PostOrGet matches the
' delegate signature and echoes each request back as HTML.
Imports System.IO
Imports System.Drawing
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel.Channels
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.FileManagement
Imports System.ServiceModel.Dispatcher

''' <summary>
''' Single is required because StartHost passes this object itself to ServiceHost, and Any lets
''' requests addressed to another host name than localhost still reach the endpoints.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, AddressFilterMode:=AddressFilterMode.Any)>
Public Class cSimpleWebService
    Implements ISimpleWebService

    ''' <summary>
    ''' Shared, so there is one host across all instances, and StartHost on any instance replaces
    ''' it.
    ''' </summary>
    Private Shared SimpleWebServiceHost As ServiceHost = Nothing
    Public Delegate Function PostOrGetDelegate(surl As String) As Stream
    Public Shared udfPostOrGet As PostOrGetDelegate = Nothing
    Public Shared icFavIcon As Icon = Nothing
    ''' <summary>
    ''' Per instance; the parameterless constructor leaves it Nothing, which makes WriteLog do
    ''' nothing.
    ''' </summary>
    Private m_Logger As Logging.WriteLogDelegate = Nothing
    Public Sub New()
    End Sub
    Public Sub New(PostOrGetFunction As PostOrGetDelegate, webFavIcon As Icon, logger As Logging.WriteLogDelegate)
        If PostOrGetFunction IsNot Nothing Then udfPostOrGet = PostOrGetFunction
        If webFavIcon IsNot Nothing Then icFavIcon = webFavIcon
        m_Logger = logger
    End Sub
    Protected Friend Sub WriteLog(sMsg As String, iType As Logging.LOG_TYPE)
        If m_Logger IsNot Nothing Then m_Logger(sMsg, iType, Logging.LOG_SOURCE.SOURCE_WEBSERVICE)
    End Sub

    Public Overridable Function StartHost(Of TInterface)(Optional sBaseURL As String = "", Optional iHTTPPort As Integer = 26000, Optional iSSLPort As Integer = -1, Optional basicAuthenticator As System.IdentityModel.Selectors.UserNamePasswordValidator = Nothing, Optional cert As X509Certificate2 = Nothing) As ServiceHost
        If Not String.IsNullOrEmpty(sBaseURL) AndAlso sBaseURL = "/" Then sBaseURL = ""
        ' An Opened host is closed before being replaced; a host in any other state, such as
        ' Faulted, is aborted so that its listeners are released.
        If SimpleWebServiceHost IsNot Nothing AndAlso SimpleWebServiceHost.State = CommunicationState.Opened Then SimpleWebServiceHost.Close()
        If SimpleWebServiceHost IsNot Nothing AndAlso SimpleWebServiceHost.State <> CommunicationState.Closed Then SimpleWebServiceHost.Abort()
        SimpleWebServiceHost = New ServiceHost(Me)
        If iHTTPPort > 0 Then
            Dim BS As New WebHttpBinding(WebHttpSecurityMode.None)
            ' Lifts the default size cap so large request bodies are accepted.
            BS.MaxReceivedMessageSize = Integer.MaxValue
            ' TransportCredentialOnly lets Basic credentials travel over plain HTTP without TLS.
            BS.Security.Mode = WebHttpSecurityMode.TransportCredentialOnly
            If basicAuthenticator IsNot Nothing Then
                BS.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
            Else
                BS.Security.Transport.ClientCredentialType = HttpClientCredentialType.None
            End If
            ' Mono's WebHttpBinding ignores ClientCredentialType; Basic is set on the transport itself.
            Dim CB As New CustomBinding(BS)
            If basicAuthenticator IsNot Nothing Then CB.Elements.Find(Of HttpTransportBindingElement)().AuthenticationScheme = System.Net.AuthenticationSchemes.Basic
            ' Leading slashes are trimmed so "api" and "/api" produce the same address.
            Dim p = SimpleWebServiceHost.AddServiceEndpoint(GetType(TInterface), CB, "http://localhost:" & iHTTPPort & "/" & sBaseURL.TrimStart("/"c))
            Dim WHB = New WebHttpBehavior
            ' Lets the response format follow the request's Accept header or format.
            WHB.AutomaticFormatSelectionEnabled = True
            p.Behaviors.Add(WHB)
        End If
        If iSSLPort > 0 Then
            ' Transport mode makes this endpoint require HTTPS; the certificate is set on the host
            ' further down.
            Dim BS As New WebHttpBinding(WebHttpSecurityMode.Transport)
            BS.MaxReceivedMessageSize = Integer.MaxValue
            BS.Security.Mode = WebHttpSecurityMode.Transport
            If basicAuthenticator IsNot Nothing Then
                BS.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
            Else
                BS.Security.Transport.ClientCredentialType = HttpClientCredentialType.None
            End If
            Dim CB As New CustomBinding(BS)
            If basicAuthenticator IsNot Nothing Then CB.Elements.Find(Of HttpTransportBindingElement)().AuthenticationScheme = System.Net.AuthenticationSchemes.Basic
            Dim p = SimpleWebServiceHost.AddServiceEndpoint(GetType(TInterface), CB, "https://localhost:" & iSSLPort & "/" & sBaseURL.TrimStart("/"c))
            Dim WHB = New WebHttpBehavior
            WHB.AutomaticFormatSelectionEnabled = True
            p.Behaviors.Add(WHB)
        End If
        ' Attached before Open so a fault during or after opening is reported.
        AddHandler SimpleWebServiceHost.Faulted, AddressOf WebServiceHost_Faulted

        ' The validator takes effect only together with the Basic scheme set on each binding above.
        If basicAuthenticator IsNot Nothing Then
            Dim CRED As New ServiceCredentials
            CRED.UserNameAuthentication.UserNamePasswordValidationMode = ServiceModel.Security.UserNamePasswordValidationMode.Custom
            CRED.UserNameAuthentication.CustomUserNamePasswordValidator = basicAuthenticator
            SimpleWebServiceHost.Description.Behaviors.Add(CRED)
        End If
        If cert IsNot Nothing Then
            SimpleWebServiceHost.Credentials.ServiceCertificate.Certificate = cert
        End If

        ' On failure the host is discarded and the caller receives Nothing instead of an
        ' exception.
        Try
            SimpleWebServiceHost.Open()
        Catch ex As Exception
            WriteLog("Error in SimpleWebServiceHost: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.TYPE_ERROR)
            If Environment.UserInteractive Then Console.WriteLine("Error in SimpleWebServiceHost : " & GetExceptionText(ex, 25))
            SimpleWebServiceHost = Nothing
        End Try
        If SimpleWebServiceHost IsNot Nothing Then
            Dim s As String = ""
            For Each endPoint As ServiceEndpoint In SimpleWebServiceHost.Description.Endpoints
                s &= String.Format("{0} ({1})", endPoint.Address.ToString(), endPoint.Binding.Name) & vbCrLf
            Next
            WriteLog("The Simple Web Service is running and is listening on:" & vbCrLf & s, Logging.LOG_TYPE.TYPE_INFO)
        End If
        Return SimpleWebServiceHost
    End Function

    Public Overridable Sub StopHost()
        If SimpleWebServiceHost IsNot Nothing Then
            ' Close on a faulted host throws, so a faulted host is aborted instead.
            If SimpleWebServiceHost.State = CommunicationState.Faulted Then SimpleWebServiceHost.Abort() Else SimpleWebServiceHost.Close()
            SimpleWebServiceHost = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Nothing is logged when the process runs without a user session, such as a service.
    ''' </summary>
    Public Overridable Sub WebServiceHost_Faulted(sender As Object, e As EventArgs)
        If Environment.UserInteractive Then
            WriteLog("FAULT in SimpleWebServiceHost ", Logging.LOG_TYPE.TYPE_ERROR)
            Console.WriteLine("Web Service Host Faulted")
        End If
    End Sub
    ''' <summary>
    ''' With no delegate set, each request gets an empty body.
    ''' </summary>
    Public Overridable Function GetSimpleData(url As String) As Stream Implements ISimpleWebService.GetSimpleData
        If udfPostOrGet IsNot Nothing Then
            Return udfPostOrGet(url)
        Else
            Return New MemoryStream()
        End If
    End Function
    ''' <summary>
    ''' POST requests take the same path as GET; the delegate receives only the URL, so it must use
    ''' the operation context to tell them apart.
    ''' </summary>
    Private Function PostSimpleData(url As String) As Stream Implements ISimpleWebService.PostSimpleData
        Return GetSimpleData(url)
    End Function
    Public Overridable Function FavIcon() As Stream Implements ISimpleWebService.FavIcon
        If icFavIcon IsNot Nothing Then
            WebOperationContext.Current.OutgoingResponse.ContentType = "image/x-icon"
            ' The icon is converted to bytes anew on every request.
            Return New MemoryStream(modByteFunctions.ConvertIconToByteArray(icFavIcon))
        Else
            Return New MemoryStream()
        End If
    End Function

    ''' <summary>
    ''' Reads the current operation context, so it only works while called on a request's thread,
    ''' such as through the delegate.
    ''' </summary>
    Shared Function PostOrGet(content As String) As Stream
        WebOperationContext.Current.OutgoingResponse.ContentType = "text/html"
        Dim qparams = WebOperationContext.Current.IncomingRequest.UriTemplateMatch.QueryParameters
        Dim Body As String = ""
        ' Under Mono a raw request body is read only through the request message's Stream property.
        If Not OperationContext.Current.RequestContext.RequestMessage.IsEmpty Then
            ' Late binding through CObj reaches the Stream property, which needs Option Strict
            ' Off; the body is read as UTF-8.
            Body = New StreamReader(CType(CObj(OperationContext.Current.RequestContext.RequestMessage).Stream, Stream), System.Text.Encoding.UTF8).ReadToEnd()
        End If
        If Not String.IsNullOrEmpty(Body) Then
            Body = "<br/>Body: " & vbCrLf & System.Net.WebUtility.HtmlEncode(Body)
        End If
        ' Route and parameters are HTML-encoded; for route "x" and query a=1&b=2 the result is
        ' "<html><br/>Route:x<br/>Parameters:a=1&amp;b=2</html>", with Body appended when present.
        Dim response As String = "<html><br/>Route:" & System.Net.WebUtility.HtmlEncode(content) & "<br/>Parameters:" & System.Net.WebUtility.HtmlEncode(String.Join("&", qparams.AllKeys.Select(Function(k) k & "=" & qparams(k)))) & Body & "</html>"
        If Environment.UserInteractive Then Console.WriteLine("Serving HTTP data:" & vbCrLf & response)
        ' Returned as a fresh stream so the framework can write it to the response and dispose it.
        Return New MemoryStream(System.Text.Encoding.UTF8.GetBytes(response))
    End Function
End Class
