' Wraps a request base class with logged GET, POST, PUT and DELETE calls to one AI server, in
' blocking and async forms. Each public call builds a log text, applies the TLS settings in
' IgnoreSSL, hands the transfer to a base-class request method, and appends the reply after
' passing it through BaseResponse. Most failures are logged, set the shared
' HasExceptionErrorRequest flag and return Nothing instead of throwing. GetInterfaceUrl composes
' endpoint URLs from the server settings and the version in m_version, which the constructor and
' UpdateAIServerVersion set.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports Newtonsoft.Json

Public MustInherit Class BaseClientApi
    Inherits HttpWebRequest
    ''' <summary>
    ''' Shared by every instance and thread; the catch blocks below set it to True, and nothing in
    ''' this class sets it back to False, so callers must reset it themselves if they test it per
    ''' request.
    ''' </summary>
    Public Shared HasExceptionErrorRequest As Boolean = False

    ''' <summary>
    ''' The port arrives as text and CInt converts it, so a non-numeric port makes construction
    ''' throw. The base request starts with the method "GET" and no extra argument.
    ''' </summary>
    Protected Sub New(schema As String, ipServer As String, port As String, path As String, user As String, pass As String, version As String)
        MyBase.New(schema, ipServer, CInt(port), path, user, pass, "GET", Nothing)

        m_version = version
    End Sub

    ''' <summary>
    ''' Changes the version segment that later GetInterfaceUrl calls use whenever they fall back to
    ''' m_version; URLs already built keep the old version.
    ''' </summary>
    Public Sub UpdateAIServerVersion(version As String)
        m_version = version
    End Sub

    ''' <summary>
    ''' Call method GET with setting query parameters
    ''' </summary>
    ''' <param name="strUri"></param>
    ''' <returns></returns>
    Public Function GetMethodWithQueryParameter(strUri As String) As String
        ' The logged URI has its query string masked by RemoveUriParam, so parameter values stay
        ' out of the info log.
        Dim strLogAPI As New StringBuilder()
        strLogAPI.Append("GET ").AppendLine(RemoveUriParam(strUri))
        strLogAPI.AppendLine("Request:")
        Try
            ' Called before every request because it sets process-wide ServicePointManager state
            ' rather than per-request options.
            IgnoreSSL()
            strLogAPI.Append("Response:").AppendLine()
            Dim strResponseStream = Me.GetRequestWithQueryParameter(strUri)
            ' The log shows the body as re-serialized through BaseResponse, not the raw text; an
            ' empty or unparsable body logs as a blank line.
            strLogAPI.Append(String.Format("{0}", GetResponseStatusBody(strResponseStream))).AppendLine()
            Logger.WriteInfo(strLogAPI.ToString())
            Return strResponseStream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Call method GET with setting query parameters and response StatusCode
    ''' </summary>
    ''' <param name="strUri"></param>
    ''' <param name="errorCode"></param>
    ''' <returns></returns>
    Public Function GetMethodWithQueryParameter2(strUri As String, ByRef errorCode As Integer) As String
        ' Same flow as the overload above; errorCode is passed by reference to
        ' GetRequestWithQueryParameter2, which fills it, so the caller reads the status code
        ' through it.
        Dim strLogAPI As New StringBuilder()
        strLogAPI.Append("GET ").AppendLine(RemoveUriParam(strUri))
        strLogAPI.AppendLine("Request:")
        Try
            IgnoreSSL()
            strLogAPI.Append("Response:").AppendLine()
            Dim strResponseStream = Me.GetRequestWithQueryParameter2(strUri, errorCode)
            strLogAPI.Append(String.Format("{0}", GetResponseStatusBody(strResponseStream))).AppendLine()
            Logger.WriteInfo(strLogAPI.ToString())
            Return strResponseStream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Call method GET with setting query parameters
    ''' </summary>
    ''' <param name="strUri"></param>
    ''' <param name="_logGetThumbnailForMultiThread"></param>
    ''' <returns></returns>
    Public Function GetMethodWithQueryParameter(strUri As String, ByRef _logGetThumbnailForMultiThread As ConcurrentDictionary(Of String, StringBuilder)) As String
        ' Unlike the other calls, this one does not write to Logger. It builds a timestamped
        ' block, separated by a rule line, into a shared dictionary so concurrent callers can emit
        ' their logs later in one piece.
        Dim strLogAPI As New StringBuilder()
        strLogAPI.AppendLine("====================================================================")
        strLogAPI.AppendLine($"{DateTime.Now}")
        strLogAPI.Append("GET ").AppendLine(RemoveUriParam(strUri))
        strLogAPI.AppendLine("Request:")
        Try
            IgnoreSSL()
            Dim strResponseStream = Me.GetRequestWithQueryParameter(strUri)
            strLogAPI.Append("Response:").AppendLine()
            strLogAPI.Append(String.Format("{0}", GetResponseStatusBody(strResponseStream))).AppendLine()
            ' Keyed by the full URI with its query. TryAdd leaves an existing entry untouched, so
            ' a repeated URI keeps only the first call's log.
            _logGetThumbnailForMultiThread.TryAdd(strUri, strLogAPI)

            Return strResponseStream
        Catch ex As Exception
            ' This overload does not set HasExceptionErrorRequest, and on failure nothing is added
            ' to the dictionary.
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Call method DELETE with setting query parameters
    ''' </summary>
    ''' <param name="strUri"></param>
    ''' <returns></returns>
    Public Function DeleteMethodWithQueryParameter(strUri As String) As String
        ' Mirrors the first GET overload, including query masking in the log and the shared error
        ' flag on failure.
        Dim strLogAPI As New StringBuilder()
        strLogAPI.Append("DELETE ").AppendLine(RemoveUriParam(strUri))
        strLogAPI.AppendLine("Request:")
        Try
            IgnoreSSL()
            strLogAPI.Append("Response:").AppendLine()
            Dim strResponseStream = Me.DeleteRequestWithQueryParameter(strUri)
            strLogAPI.Append(String.Format("{0}", GetResponseStatusBody(strResponseStream))).AppendLine()
            Logger.WriteInfo(strLogAPI.ToString())
            Return strResponseStream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Call method GET with setting JSON data
    ''' </summary>
    ''' <param name="strUri"></param>
    ''' <param name="strJsonData"></param>
    ''' <returns></returns>
    Public Function GetMethodWithBodyRequest(strUri As String, strJsonData As String, x_mddb_id As String) As String
        ' The log begins with the masked URI, followed by "GET Request:". The request body is not
        ' logged; only a fixed placeholder line is written.
        Dim strlogAPI As New StringBuilder()
        strlogAPI.AppendLine(RemoveUriParam(strUri))
        strlogAPI.Append("GET ").AppendLine("Request:")
        strlogAPI.AppendLine("{ get request}")
        Try
            IgnoreSSL()
            strlogAPI.AppendLine("Response:")
            Dim strResponseStream = Me.GetRequestWithBody(strUri, strJsonData)
            strlogAPI.AppendLine(String.Format("{0}", GetResponseStatusBody(strResponseStream)))
            Logger.WriteInfo(strlogAPI.ToString())
            Return strResponseStream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Call method POST with setting JSON data
    ''' </summary>
    ''' <param name="strUri"></param>
    ''' <param name="strJsonData"></param>
    ''' <returns></returns>
    Public Function PostMethodWithBodyRequest(strUri As String, strJsonData As String) As String
        ' POST and PUT log the full URI without masking, because RemoveUriParam is not applied
        ' here. The JSON body is replaced by a placeholder.
        Dim strlogAPI As New StringBuilder()
        strlogAPI.Append("POST ").AppendLine(strUri)
        strlogAPI.AppendLine("Request:")
        strlogAPI.AppendLine("{ post request }")
        Try
            IgnoreSSL()
            ' Sets the instance's method field to POST before the base call. Since one object
            ' serves all verbs, this value remains after the call returns.
            Me.m_method = "POST"
            strlogAPI.AppendLine("Response:")
            Dim strResponseStream = Me.PostRequestWithBody(strUri, strJsonData)
            strlogAPI.AppendLine(String.Format("{0}", GetResponseStatusBody(strResponseStream)))
            Logger.WriteInfo(strlogAPI.ToString())
            Return strResponseStream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
        End Try
        ' Reached only after the catch block, so a failed POST returns Nothing, just as GET and
        ' DELETE do.
        Return Nothing
    End Function

    ''' <summary>
    ''' Call method PUT with setting JSON data
    ''' </summary>
    ''' <param name="strUri"></param>
    ''' <param name="strJsonData"></param>
    ''' <returns></returns>
    Public Function PutMethodWithBodyRequest(strUri As String, strJsonData As String) As String
        Dim strLogAPI As New StringBuilder()
        strLogAPI.Append("PUT ").AppendLine(strUri)
        strLogAPI.AppendLine("Request:")
        strLogAPI.AppendLine("{ put request }")
        Try
            IgnoreSSL()
            ' Sets the method field to PUT for this request, following the POST pattern; the value
            ' stays on the instance afterwards.
            Me.m_method = "PUT"
            strLogAPI.AppendLine("Response:")
            Dim strResponseStream = Me.PutRequestWithBody(strUri, strJsonData)
            strLogAPI.AppendLine($"{GetResponseStatusBody(strResponseStream)}")
            Logger.WriteInfo(strLogAPI.ToString())
            Return strResponseStream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Set SSL protocol and standard certificate validation
    ''' </summary>
    Public Sub IgnoreSSL()
        ' Forces TLS 1.2 for all later connections in the process, overwriting any protocol set
        ' elsewhere.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' The callback accepts a server certificate only when SslPolicyErrors is None. This is the
        ' same decision as default validation, but it replaces any callback installed before it.
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) sslPolicyErrors = SslPolicyErrors.None)
    End Sub

    ''' <summary>
    ''' Build URL connect
    ''' </summary>
    ''' <param name="paramKey"></param>
    ''' <returns></returns>
    Public Function GetInterfaceUrl(paramKey As String, Optional isVersionRqst As Boolean = True, Optional specifyVersion As Boolean = False, Optional ver As String = "") As String
        Dim url As String = String.Empty
        ' Runs outside the Try block, so an exception from GetUrlHost reaches the caller instead
        ' of producing an empty URL.
        Dim host As String = Utilities.GetUrlHost(m_server)
        Try
            ' specifyVersion is checked first and wins over the other flags. If isVersionRqst is
            ' False, ver is ignored and m_version is used.
            If specifyVersion Then
                url = m_schema & "://" & host & ":" & m_port & "/" & m_path & "/" & paramKey
            ElseIf isVersionRqst AndAlso Not String.IsNullOrEmpty(ver) Then
                url = m_schema & "://" & host & ":" & m_port & "/" & m_path & "/" & ver & "/" & paramKey
            Else
                url = m_schema & "://" & host & ":" & m_port & "/" & m_path & "/" & m_version & "/" & paramKey
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
            ' Callers receive an empty string, not Nothing, when URL building fails.
            url = String.Empty
        End Try
        Return url
    End Function

    ''' <summary>
    ''' Get ResponseStatus with JSON data
    ''' </summary>
    ''' <param name="responseString"></param>
    ''' <returns></returns>
    Private Function GetResponseStatusBody(responseString As String) As String
        ' Returns Nothing for a null or empty body, for a body that deserializes to Nothing, and
        ' for a parse error. A parse error is only written to the error log and is never rethrown,
        ' so logging cannot break a request.
        Try
            If Not String.IsNullOrEmpty(responseString) Then
                Dim baseResponse As BaseResponse = JsonConvert.DeserializeObject(Of BaseResponse)(responseString)
                If baseResponse IsNot Nothing Then
                    Return baseResponse.ToJson()
                End If
            End If
        Catch ex As Exception
            WriteLogFile.LogError($"{ex.ToString}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Remove parameters in URI
    ''' </summary>
    ''' <param name="uri"></param>
    ''' <returns></returns>
    Private Function RemoveUriParam(uri As String) As String
        Try
            Return Regex.Replace(uri, "(\?.+)+", "{request_param}")
        Catch ex As Exception
            WriteLogFile.LogError($"{ex.ToString}")
        End Try
        ' Reached only if the regex call throws; the URI is then logged unmasked.
        Return uri
    End Function

    ''' <summary>
    ''' Async form of PostMethodWithBodyRequest. Exceptions from the awaited base call are caught
    ''' here, so the task completes with Nothing instead of faulting.
    ''' </summary>
    Public Async Function PostMethodWithBodyRequestAsync(strUri As String, strJsonData As String) As Task(Of String)
        Dim strlogAPI As New StringBuilder()
        strlogAPI.Append("POST ").AppendLine(strUri)
        strlogAPI.AppendLine("Request:")
        strlogAPI.AppendLine("{ post request }")
        Try
            IgnoreSSL()
            Me.m_method = "POST"
            strlogAPI.AppendLine("Response:")
            Dim stream = Await Me.PostRequestWithBodyAsync(strUri, strJsonData)
            strlogAPI.AppendLine($"{GetResponseStatusBody(stream)}")
            Logger.WriteInfo(strlogAPI.ToString())
            Return stream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as the async POST above, but delegates to PostRequestAsync rather than
    ''' PostRequestWithBodyAsync.
    ''' </summary>
    Public Async Function PostMethodRequestAsync(strUri As String, strJsonData As String) As Task(Of String)
        Dim strlogAPI As New StringBuilder()
        strlogAPI.Append("POST ").AppendLine(strUri)
        strlogAPI.AppendLine("Request:")
        strlogAPI.AppendLine("{ post request }")
        Try
            IgnoreSSL()
            Me.m_method = "POST"
            strlogAPI.AppendLine("Response:")
            Dim stream = Await Me.PostRequestAsync(strUri, strJsonData)
            strlogAPI.AppendLine($"{GetResponseStatusBody(stream)}")
            Logger.WriteInfo(strlogAPI.ToString())
            Return stream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Async PUT with the same logging and error handling as the blocking PUT; it sets the method
    ''' field to PUT before awaiting the base call.
    ''' </summary>
    Public Async Function PutMethodRequestAsync(strUri As String, strJsonData As String) As Task(Of String)
        Dim strLogAPI As New StringBuilder()
        strLogAPI.Append("PUT ").AppendLine(strUri)
        strLogAPI.AppendLine("Request:")
        strLogAPI.AppendLine("{ put request }")
        Try
            IgnoreSSL()
            Me.m_method = "PUT"
            strLogAPI.AppendLine("Response:")
            Dim stream = Await Me.PutRequestAsync(strUri, strJsonData)
            strLogAPI.AppendLine($"{GetResponseStatusBody(stream)}")
            Logger.WriteInfo(strLogAPI.ToString())
            Return stream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Async form of the first GET overload. It keeps query masking in the log and sets the shared
    ''' error flag on failure.
    ''' </summary>
    Public Async Function GetMethodWithQueryParameterAsync(strUri As String) As Task(Of String)
        Dim strLogAPI As New StringBuilder()
        strLogAPI.Append("GET ").AppendLine(RemoveUriParam(strUri))
        strLogAPI.AppendLine("Request:")
        Try
            IgnoreSSL()
            strLogAPI.Append("Response:").AppendLine()
            Dim stream = Await Me.GetRequestWithQueryParameterAsync(strUri)
            strLogAPI.Append($"{GetResponseStatusBody(stream)}").AppendLine()
            Logger.WriteInfo(strLogAPI.ToString())
            Return stream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Async DELETE. Like the blocking version, it masks the query string in the log and returns
    ''' Nothing on failure.
    ''' </summary>
    Public Async Function DeleteMethodAsync(strUri As String) As Task(Of String)
        Dim strLogAPI As New StringBuilder()
        strLogAPI.Append("DELETE ").AppendLine(RemoveUriParam(strUri))
        strLogAPI.AppendLine("Request:")
        Try
            IgnoreSSL()
            strLogAPI.Append("Response:").AppendLine()
            Dim stream = Await Me.DeleteRequestAsync(strUri)
            strLogAPI.Append($"{GetResponseStatusBody(stream)}").AppendLine()
            Logger.WriteInfo(strLogAPI.ToString())
            Return stream
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            HasExceptionErrorRequest = True
            Return Nothing
        End Try
    End Function

End Class
