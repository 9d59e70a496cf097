Namespace Global.Ralvaria.Utilities
    ''' <summary>
    ''' The log types, sources and delegate through which the library hands its messages to the
    ''' caller's logger.
    ''' </summary>
    Public Module Logging
        Public Enum LOG_TYPE
            TYPE_INFO
            TYPE_ERROR
        End Enum
        Public Enum LOG_SOURCE
            SOURCE_WEBSERVICE
        End Enum
        Public Delegate Sub WriteLogDelegate(sMsg As String, iType As LOG_TYPE, iSource As LOG_SOURCE)

        ''' <summary>
        ''' The exception's type and message, then those of its inner exceptions, iMaxDepth levels at
        ''' the most, then the outer exception's stack trace.
        ''' </summary>
        Public Function GetExceptionText(ex As Exception, iMaxDepth As Integer) As String
            Dim sRet As String = ""
            Dim exCur As Exception = ex
            Dim iDepth As Integer = 0
            While exCur IsNot Nothing AndAlso iDepth < iMaxDepth
                If iDepth > 0 Then sRet &= " ---> "
                sRet &= exCur.GetType().FullName & ": " & exCur.Message
                exCur = exCur.InnerException
                iDepth += 1
            End While
            If ex IsNot Nothing AndAlso ex.StackTrace IsNot Nothing Then sRet &= vbCrLf & ex.StackTrace
            Return sRet
        End Function
    End Module
End Namespace
