' Provides blocking HTTP GET and POST helpers and a hand-built multipart form upload. HttpGet,
' HttpPost and HttpFunction pack their arguments into an oHTTPArgs, and the RunHttpRequest
' constructor starts a background worker thread on it. The constructor then polls every 50 ms
' until the worker flags success or the timeout passes, and returns whatever text the worker left
' in sRet. The worker reads the reply through GetHttpRspAsString, which fills a MemoryStream in
' fixed-size chunks and turns it into Base64 for images or ASCII text otherwise.
' PostWithMultipartData writes its own multipart body from a file stream part, dictionary fields
' and a closing boundary.
Imports System.IO
Imports System.Drawing
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Timers
Imports System.Threading

Public Module modHTTPFunctions
#Region "Constants"
    ''' <summary>
    ''' Milliseconds; replaces any negative timeout, and the worker also hands it to
    ''' WebRequest.Timeout.
    ''' </summary>
    Public Const HTTP_DEFAULT_TIMEOUT As Integer = 15000
    ''' <summary>
    ''' Largest number of bytes requested from the response stream in one Read call.
    ''' </summary>
    Public Const READ_BUFFER_SIZE As Integer = 4096
#End Region
#Region "Public Functions"

    ''' <summary>
    ''' Thin GET wrapper; the empty username default means no Authorization header is added, and -1
    ''' selects HTTP_DEFAULT_TIMEOUT.
    ''' </summary>
    Public Function HttpGet(ByVal sUrl As String, Optional ByVal iTimeout As Integer = -1, Optional ByVal sUsername As String = "", Optional ByVal sPassword As String = "", Optional ByVal sCookie As String = "") As String
        Return HttpFunction(sUrl, iTimeout, Nothing, "GET", sUsername, sPassword, sCookie)
    End Function
    ''' <summary>
    ''' Byte overload of POST; the bytes are sent with no credentials or cookie.
    ''' </summary>
    Public Function HttpPost(ByVal sURL As String, ByRef bBytes As Byte(), Optional ByVal iTimeout As Integer = -1) As String
        Return HttpFunction(sURL, iTimeout, bBytes, "POST")
    End Function
    ''' <summary>
    ''' Blocks the caller until the request finishes or times out, because all the work happens
    ''' inside the RunHttpRequest constructor; the returned text is either the response body or an
    ''' error string beginning with "Error" or "Http Error".
    ''' </summary>
    Public Function HttpFunction(ByVal sURL As String, Optional ByVal iTimeout As Integer = -1, Optional ByVal bBytes As Byte() = Nothing, Optional ByVal sReqType As String = "GET", Optional ByVal sUsername As String = "", Optional ByVal sPassword As String = "", Optional ByVal sCookie As String = "") As String
        Dim oarg As New oHTTPArgs()
        oarg.sUsername = sUsername
        oarg.sPassword = sPassword
        oarg.sURL = sURL
        oarg.iTimeout = iTimeout
        oarg.sReqType = sReqType
        oarg.bBytes = bBytes
        oarg.sCookie = sCookie
        ' sRet and bRet start cleared so the polling loop sees no success until the worker sets
        ' one.
        oarg.sRet = ""
        oarg.bRet = False
        Dim oRequest As New RunHttpRequest(oarg)
        Return oRequest.sRet
    End Function

    Public Sub DebugPrint(ByVal sInfo As String, Optional ByVal bClear As Boolean = False)
    End Sub
#End Region
#Region "Public Classes"

    ''' <summary>
    ''' Shared between the calling thread and the worker: the worker reads the request fields and
    ''' writes sRet and bRet, which the constructor polls.
    ''' </summary>
    Public Class oHTTPArgs
        Public sURL As String
        Public sUsername As String
        Public sPassword As String
        Public iTimeout As Integer
        Public bBytes As Byte()
        Public sReqType As String
        Public sRet As String
        Public bRet As Boolean
        Public sCookie As String
        Public sContentType As String = ""
    End Class

    Public Class RunHttpRequest
        Private m_oHTTP As oHTTPArgs
        Private m_tWebRequest As System.Threading.Thread = Nothing
        Public ReadOnly Property sRet As String
            Get
                Return m_oHTTP.sRet
            End Get
        End Property
        ''' <summary>
        ''' Example: an iTimeout of -1 becomes 15000, so the loop below sleeps 50 ms per pass for up
        ''' to about 300 passes.
        ''' </summary>
        Public Sub New(ByVal o_arg As oHTTPArgs)
            Dim dtStart As DateTime
            Dim dtNow As DateTime

            dtStart = Now
            dtNow = Now

            If o_arg.iTimeout < 0 Then
                o_arg.iTimeout = HTTP_DEFAULT_TIMEOUT
            End If

            m_oHTTP = o_arg


            ' IsBackground lets the process exit even while this worker is still blocked on the
            ' network.
            m_tWebRequest = New System.Threading.Thread(AddressOf HttpSyncFunctionRun)
            m_tWebRequest.IsBackground = True
            m_tWebRequest.Start()

            ' The loop ends early only when the worker sets bRet True, which happens only for a
            ' successful, non-empty response; every other outcome leaves bRet False, so the loop
            ' runs on until the timeout has elapsed.
            Do
                System.Threading.Thread.Sleep(50)
                dtNow = Now
            Loop While dtNow < dtStart.AddMilliseconds(o_arg.iTimeout) And Not m_oHTTP.bRet

            ' Abort raises ThreadAbortException inside the worker, which its own handler catches.
            If Not o_arg.bRet Then
                m_tWebRequest.Abort()
            End If
        End Sub

        ''' <summary>
        ''' Runs on the worker thread; copies the request fields from the shared arguments, sends
        ''' the request, and stores the outcome back into sRet and bRet.
        ''' </summary>
        Sub HttpSyncFunctionRun()
            Dim sURL As String = m_oHTTP.sURL
            Dim iTimeout As Integer = m_oHTTP.iTimeout
            Dim bBytes As Byte() = m_oHTTP.bBytes
            Dim sReqType As String = m_oHTTP.sReqType
            Dim sCookie As String = m_oHTTP.sCookie
            Dim wrHTTP As WebRequest = Nothing
            Dim wrRsp As WebResponse = Nothing

            Dim sRet As String = ""
            Dim sError As String = ""

            ' Only GET and POST are accepted; any other verb yields an error text without touching
            ' the network.
            If Not (sReqType = "GET" Or sReqType = "POST") Then
                sError = "Error:  Unknown HTTP Request """ & sReqType & """"

                m_oHTTP.sRet = sError
                Exit Sub
            End If

            Try
                ''Send the POST data
                wrHTTP = WebRequest.Create(sURL)

                wrHTTP.Timeout = iTimeout
                wrHTTP.Method = sReqType
                If Not String.IsNullOrEmpty(sCookie) Then
                    wrHTTP.Headers.Add("Cookie", sCookie)
                End If

                ' Credentials are both registered in a cache and written as a Basic Authorization
                ' header, so the first request already carries them; username and password are
                ' joined with a colon and Base64-encoded using the platform's default text
                ' encoding.
                If String.IsNullOrEmpty(m_oHTTP.sUsername) = False Then
                    Dim ncCache As New CredentialCache()
                    ncCache.Add(New Uri(m_oHTTP.sURL), "Basic", New NetworkCredential(m_oHTTP.sUsername, m_oHTTP.sPassword))
                    Dim auth As String = m_oHTTP.sUsername & ":" & m_oHTTP.sPassword
                    auth = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(auth))
                    wrHTTP.Headers("Authorization") = "Basic " & auth

                    wrHTTP.Credentials = ncCache
                End If

                ' Every POST body is labelled form-urlencoded, whatever the bytes contain.
                If wrHTTP.Method = "POST" Then
                    wrHTTP.ContentType = "application/x-www-form-urlencoded"
                    If Not (bBytes Is Nothing) Then
                        wrHTTP.ContentLength = bBytes.Length
                    End If
                    Dim stm As Stream = wrHTTP.GetRequestStream()
                    stm.Write(bBytes, 0, bBytes.Length)
                    stm.Close()
                End If

                ' GetResponse throws WebException for HTTP error statuses, which lands in the
                ' WebException handler with a fixed message.
                wrRsp = wrHTTP.GetResponse()


                Dim bSuccess As Boolean = GetHttpRspAsString(wrRsp, sRet, sError)

                If Not bSuccess Then
                    sRet = "Http Error: " & sError
                    bSuccess = False
                End If
                ' An empty body counts as failure even when the read succeeded, which keeps the
                ' constructor's loop waiting.
                If sRet = "" Then bSuccess = False
                m_oHTTP.sRet = sRet
                m_oHTTP.bRet = bSuccess

                Exit Sub

            Catch exTimeOut As TimeoutException
                ' Timeout and web failures are reduced to fixed texts; the underlying exception
                ' message is dropped.
                m_oHTTP.sRet = "Error: " & "Timeout"
                m_oHTTP.bRet = False
                Exit Sub

            Catch exAbort As ThreadAbortException
                ' Timed out in flight: sRet stays as the worker last set it.
                Exit Sub

            Catch WebEx As WebException

                m_oHTTP.sRet = "Error: " & "Web Exception"
                m_oHTTP.bRet = False
                Exit Sub

            Catch ex As Exception
                ' Other failures report the URL and the exception message on separate lines.
                sRet = "Http Error" & vbCrLf & sURL & vbCrLf & ex.Message

                m_oHTTP.sRet = sRet
                m_oHTTP.bRet = False
                Exit Sub

            Finally ''Clean up
                ' Runs on every exit path, including the Exit Sub statements inside Try, so the
                ' request is aborted and the response closed each time.
                If wrHTTP IsNot Nothing Then wrHTTP.Abort()
                wrHTTP = Nothing

                If wrRsp IsNot Nothing Then wrRsp.Close()
                wrRsp = Nothing
            End Try

        End Sub
    End Class
#End Region
#Region "Get HTTP Request Functions"

    ''' <summary>
    ''' Copies the response body into the caller's MemoryStream in chunks of at most
    ''' READ_BUFFER_SIZE bytes and returns True unless an exception occurs, in which case sErr is
    ''' prefixed with this function's name.
    ''' </summary>
    Public Function GetHttpRspAsMemoryStream(Rsp As WebResponse, ByRef MemStream As MemoryStream, ByRef sErr As String) As Boolean
        ' A buffer for each call, so requests on other threads do not overwrite it.
        Dim myWriteBuffer() As Byte = New Byte((READ_BUFFER_SIZE) - 1) {}
        Dim bSuccess As Boolean = False
        Dim iReadLen As Integer
        Dim iReadCount As Integer
        Dim iReadBytes As Integer
        Dim rspStream As Stream = Nothing
        Dim mbUnknown As Boolean = False

        Try
            ' With a known length of 10000, reads ask for 4096, 4096, then 1808 bytes and stop
            ' when the count reaches zero; with no length (0 or -1), iReadLen is pinned at 1 so
            ' only a zero-byte Read ends the loop.
            If Rsp.ContentLength > 0 Then
                iReadLen = CInt(Rsp.ContentLength)
            Else
                iReadLen = 1
                mbUnknown = True
            End If

            rspStream = Rsp.GetResponseStream()

            Do
                If mbUnknown Then
                    iReadCount = READ_BUFFER_SIZE
                Else
                    iReadCount = Math.Min(READ_BUFFER_SIZE, iReadLen)
                End If
                iReadBytes = rspStream.Read(myWriteBuffer, 0, iReadCount)

                If Not mbUnknown Then
                    ' iReadLen counts down only when the length is known.
                    iReadLen -= iReadBytes
                End If

                If iReadBytes <= 0 Then
                    Exit Do
                End If
                MemStream.Write(myWriteBuffer, 0, iReadBytes)
            Loop While (iReadLen > 0 And iReadBytes > 0)

            bSuccess = True
        Catch ex As Exception
            sErr = "GetHttpRspAsMemoryStream:" & ex.Message
            bSuccess = False
        Finally ''Clean up
            ' The response stream is closed here, so callers cannot read the response body again
            ' afterwards.
            If rspStream IsNot Nothing Then
                rspStream.Close()
            End If
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Any content type containing "image" yields Base64 text; everything else is decoded as ASCII,
    ''' so bytes above 127 become '?'.
    ''' </summary>
    Public Function GetHttpRspAsString(ByVal Rsp As WebResponse, ByRef RspString As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim gatheredBytes As New MemoryStream()

        bSuccess = GetHttpRspAsMemoryStream(Rsp, gatheredBytes, sErr)
        Try ''Get the strings from the responses...
            If bSuccess Then
                If Rsp.ContentType.Contains("image") Then
                    RspString = Convert.ToBase64String(gatheredBytes.ToArray())
                Else
                    RspString = System.Text.Encoding.ASCII.GetString(gatheredBytes.ToArray(), 0, CInt(gatheredBytes.Length))
                End If
            Else
                ' A failed read returns an empty string, with the error left in sErr.
                RspString = ""
            End If
        Catch ex As Exception
            sErr = ex.Message
            bSuccess = False
        End Try

        Return bSuccess
    End Function

#End Region
#Region "Send Data Via HTTP Misc Function"


    ''' <summary>
    ''' String overload of POST: encodes the data as ASCII and forwards it to the byte overload, so
    ''' non-ASCII characters turn into '?'.
    ''' </summary>
    Public Function HttpPost(ByVal sURL As String, ByRef strPostData As String, Optional ByVal iTimeout As Integer = -1) As String

        Return HttpPost(sURL, (New ASCIIEncoding()).GetBytes(strPostData), iTimeout)
    End Function

#End Region
#Region "Complex HTTP Functions Used for Posting Files Via Multi-Part Forms"
    ''' <summary>
    ''' Uploads a stream as a text/plain file part under the form key "file", plus any extra fields
    ''' in di.
    ''' </summary>
    Public Function HttpPostFile(ByVal sHostAddress As String, ByVal sPath As String, ByVal stFileData As Stream, ByVal strFileName As String, Optional ByVal di As Dictionary(Of String, String) = Nothing) As String
        Return PostWithMultipartData(sHostAddress, sPath, "text/plain", "file", stFileData, strFileName, di)

    End Function
    ''' <summary>
    ''' Returns the response body, or an empty string with sErr set if anything throws; the body is
    ''' written as header text, file part, dictionary fields, then the closing boundary, in that
    ''' order.
    ''' </summary>
    Public Function PostWithMultipartData(ByVal sHostAddress As String, ByVal sPath As String, fileMimeType As String, fileFormKey As String, stStreamData As Stream, formFileName As String, Optional di As Dictionary(Of String, String) = Nothing, Optional sBasicAuthUserName As String = "", Optional sBasicAuthPassword As String = "", Optional ByRef sErr As String = "") As String
        Dim sReturn As String = ""
        Dim requestStream As Stream = Nothing
        Try
            Dim httpPostAddress = New Uri("http://" & sHostAddress & sPath)

            Dim request As WebRequest
            Dim requestArgs(11) As String ''Used in writing our headers.
            Dim o_HttpHeaders As String

            request = WebRequest.Create(httpPostAddress.AbsoluteUri)
            request.Method = "POST"


            ' Only Credentials are set here, with no preset Authorization header, unlike the
            ' worker thread's request.
            If Not String.IsNullOrEmpty(sBasicAuthUserName) Then
                Dim netCred = New NetworkCredential(sBasicAuthUserName, sBasicAuthPassword)
                request.Credentials = netCred
            End If


            ' The same boundary must appear in the Content-Type header, before each part, and in
            ' the footer.
            Dim formDataBoundary As String = CreateFormDataBoundary()
            request.ContentType = "multipart/form-data; boundary=" & formDataBoundary
            requestStream = request.GetRequestStream()

            Dim requestLength As Integer = 0

            ''Build a dictionary of "header name" => "header value" instances
            ''This will be passed in through the di parameter of this function

            ''Next, we determine and write those requests headers into the request stream...
            o_HttpHeaders = "{0} {1}" & vbCrLf & "Host: {2}" & vbCrLf & "Accept: {3}" & vbCrLf & "Accept-Language: {4}" & vbCrLf & "Accept-Encoding: {5}" & vbCrLf & "Connection: {6}" & vbCrLf & "Content-Type: {7}" & vbCrLf & vbCrLf
            ' Fills placeholders {0} to {7} of the template above; slots 8 to 11 of the array stay
            ' unused.
            requestArgs(0) = request.Method ''method (GET,HEAD,POST,et.c)
            requestArgs(1) = sPath ''path to the resource being requested
            requestArgs(2) = sHostAddress ''Host
            requestArgs(3) = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8" ''Mime Types
            requestArgs(4) = "en-US, en;q=0.5" ''language
            requestArgs(5) = "gzip, deflate" ''encoding
            requestArgs(6) = "keep-alive" ''connection
            requestArgs(7) = request.ContentType ''content-type

            ' Adds an empty key to a copy of the caller's dictionary, which becomes an unnamed form
            ' field; the caller's own dictionary stays as it was.
            If di IsNot Nothing Then di = New Dictionary(Of String, String)(di) : di.Add("", "")


            '''Write our request headers into the stream
            '''Instance the string formatting, copying in the values...
            o_HttpHeaders = String.Format(o_HttpHeaders, requestArgs)

            '''Convert the string we just created to bytes so we can write it to the stream...
            Dim httpHeaderBytes As Byte() = Encoding.UTF8.GetBytes(o_HttpHeaders)
            ' This header-style text goes into the request body, ahead of the first multipart
            ' boundary.
            requestStream.Write(httpHeaderBytes, 0, httpHeaderBytes.Length)

            '''Write our form data to the stream...
            If Not stStreamData Is Nothing Then
                ' The file part is written only when a stream is given.
                WriteMultiPartFormData(stStreamData, requestStream, formDataBoundary, fileMimeType, fileFormKey, formFileName, requestLength)
            End If

            '''Once to set the content length
            If Not di Is Nothing Then
                WriteMultiPartFormData(di, requestStream, formDataBoundary, requestLength)
            End If
            ''Write out our post footer
            ''Get the bytes
            Dim PostFooterBytes As Byte() = Encoding.UTF8.GetBytes("--" & formDataBoundary & "--")
            ' The footer is the boundary with a trailing "--", marking the end of the multipart
            ' body.
            requestStream.Write(PostFooterBytes, 0, PostFooterBytes.Length)

            ' GetResponse sends the written body and waits for the reply.
            Dim wrsp As WebResponse = request.GetResponse()


            Dim sr As New StreamReader(wrsp.GetResponseStream())
            requestStream.Close()

            sReturn = sr.ReadToEnd
            wrsp.Close()

        Catch ex As Exception
            requestStream = Nothing
            sErr = ex.Message
        End Try
        Return sReturn

    End Function

    ''' <summary>
    ''' Writes one form-data part per dictionary entry and returns Nothing for a null or empty
    ''' dictionary, the stream otherwise. Example: boundary B with key "a" and value "1" writes
    ''' "--B", the Content-Disposition line naming a, an empty line and "1", each ended by CRLF.
    ''' </summary>
    Public Function WriteMultiPartFormData(ByRef di As Dictionary(Of String, String), stream As Stream, mimeBoundary As String, Optional ByRef iByteSize As Integer = -1)

        Dim formDataTemplate As String = "--{0}" & vbCrLf & _
                                        "Content-Disposition: form-data; name=""{1}""" & vbCrLf & vbCrLf & _
                                        "{2}" & vbCrLf

        Dim formItem As String

        If (di Is Nothing) OrElse (di.Count = 0) Then
            Return Nothing
        End If
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If
        If (mimeBoundary.Length = 0) Then
            Throw New ArgumentException("Mime boundary may not be empty.", "mimeBoundary")
        End If
        For Each key As String In di.Keys
            formItem = String.Format(formDataTemplate, mimeBoundary, key, di.Item(key))
            Dim formItemBytes As Byte() = Encoding.UTF8.GetBytes(formItem)
            ' iByteSize accumulates the UTF-8 byte count of every part written, on top of its
            ' incoming value.
            iByteSize += formItemBytes.Length
            stream.Write(formItemBytes, 0, formItemBytes.Length)

        Next
        Return stream
    End Function


    ''' <summary>
    ''' Writes one file part: the boundary and header lines, then every byte from the stream's
    ''' current Position to its end, then CRLF; formFileName is not validated, and a Nothing name
    ''' formats as an empty filename.
    ''' </summary>
    Public Sub WriteMultiPartFormData(stData As Stream, ByRef memStream As Stream, mimeBoundary As String, mimeType As String, formKey As String, formFileName As String, Optional ByRef iByteSize As Integer = -1)
        ''This string holds our post data format.
        Dim formDataTemplate As String = "--{0}" & vbCrLf & _
                                       "Content-Disposition: form-data; name=""{1}""; filename=""{2}""" & vbCrLf & _
                                       "Content-Type: {3}" & vbCrLf & vbCrLf

        Dim formData As String
        ''We assume once we write this to the stream we've sent a complete form fragment,
        ''So we'll build the fields and descriptions here.  Then write it out.

        ' Validate args.
        If (mimeBoundary Is Nothing) Then
            Throw New ArgumentNullException("mimeBoundary")
        End If
        If (memStream Is Nothing) Then
            Throw New ArgumentNullException("Stream")
        End If
        If (mimeBoundary.Length = 0) Then
            Throw New ArgumentException("MIME boundary may not be empty.", "mimeBoundary")
        End If
        If (mimeType Is Nothing) Then
            Throw New ArgumentNullException("mimeType")
        End If
        If (mimeType.Length = 0) Then
            Throw New ArgumentException("MIME type may not be empty.", "mimeType")
        End If
        If (formKey Is Nothing) Then
            Throw New ArgumentNullException("formKey")
        End If
        If (formKey.Length = 0) Then
            Throw New ArgumentException("Form key may not be empty.", "formKey")
        End If


        formData = String.Format(formDataTemplate, mimeBoundary, formKey, formFileName, mimeType)

        Dim formDataBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(formData)
        memStream.Write(formDataBytes, 0, formDataBytes.Length)

        Dim fileBytes() As Byte
        ' Reading starts at the current Position, so a stream already read to its end uploads an
        ' empty file.
        fileBytes = New BinaryReader(stData).ReadBytes(CInt(stData.Length - stData.Position))


        memStream.Write(fileBytes, 0, fileBytes.Length)
        Dim o_crlf As Byte() = Encoding.UTF8.GetBytes(vbCrLf)
        memStream.Write(o_crlf, 0, o_crlf.Length)

    End Sub
    ''' <summary>
    ''' The boundary is 27 dashes followed by the current tick count in lowercase hex, so two calls
    ''' within the same tick produce the same boundary.
    ''' </summary>
    Private Function CreateFormDataBoundary()
        Dim formDataBoundary As String = "---------------------------" ''(Length-1)
        formDataBoundary += Date.Now.Ticks.ToString("x")
        Return formDataBoundary
    End Function

#End Region

End Module
