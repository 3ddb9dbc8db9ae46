' Sends JSON requests over HTTP with System.Net.HttpWebRequest (GET, GET carrying a body, POST,
' PUT and DELETE, in blocking and Task-based forms) and returns the response body as a string.
' Apart from ReadForMobile, each request method builds a fresh request, applies the same proxy,
' connection and cache settings, several of which are process-wide statics, and chooses
' credentials from m_userName and m_password. Most methods log failures through Logger and return
' String.Empty or Nothing instead of throwing. Four of them retry timeouts and share the _Retry
' counter. ReadForMobile instead works through the m_IPCRequest, m_IPCResponse and m_ReceiveStream
' fields, which Close releases; ReadForMobile calls Close itself after reading the body.
#Region "      Imports      "
Imports System.IO
Imports System.Net
Imports System.Text
#End Region

''' <summary>
''' Builds on BaseHttpRequest and reads its m_userName, m_password, m_timeOut and m_method. The
''' constructor passes schema, server, port and path up to the base, but each request method here
''' takes its full target URI as an argument.
''' </summary>
Public Class HttpWebRequest
    Inherits BaseHttpRequest
    ''' <summary>
    ''' Passes the connection details and method to the base constructor and keeps only the body
    ''' bytes here; the array reference is stored as given, without a copy or a null check.
    ''' </summary>
    Public Sub New(ByVal schema As String, ByVal server As String, ByVal port As Integer, ByVal path As String, _
                   ByVal userName As String, ByVal password As String, ByVal method As String, ByVal bodyBuffer As Byte())
        MyBase.New(schema, server, port, path, userName, password, method)

        m_bodyBuffer = bodyBuffer
    End Sub
    ''' <summary>
    ''' Timeout retry counter. It belongs to the instance and is shared by
    ''' GetRequestWithQueryParameter, GetRequestWithBody and both POST methods, so retries taken
    ''' by one method count against the others. Each of them resets it on success or when it gives up.
    ''' </summary>
    Dim _Retry As Integer = 0

    ''' <summary>
    ''' Sends a GET to uri and returns the decoded body, or String.Empty when the request fails. On
    ''' a timeout it calls itself again while _Retry is at most 3. Starting from 0, the counter goes
    ''' to 1, 2, 3 and 4 over four retries; a fifth timeout sees 4, resets it and gives up. One call
    ''' therefore makes at most five attempts, about 150 s at the 30 s timeout. Exceptions other
    ''' than WebException, such as UriFormatException for a malformed uri, are not caught.
    ''' </summary>
    Public Function GetRequestWithQueryParameter(ByVal uri As String) As String
        Try
            ' WebRequest.Create returns the base WebRequest. The implicit narrowing to
            ' HttpWebRequest works only for http or https URIs and otherwise throws
            ' InvalidCastException, which the WebException handler below does not catch.
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(uri)
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            ' With keep-alive off, the server is asked to close the connection after this
            ' response, so each call opens its own connection instead of reusing a pooled one.
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            ' The line above clears the process-wide default proxy, so this request, and every
            ' later request in the process that relies on the default, connects directly to the
            ' server.
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ' These ServicePointManager settings are static and apply to service points created
            ' afterwards anywhere in the process. The request.ServicePoint lines that follow
            ' repeat them for this host's service point, which may already exist from an earlier
            ' request and would otherwise keep its old values.
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            ' Timeout is in milliseconds and bounds the GetResponse call. Running out raises a
            ' WebException with status Timeout, the only case the handler retries.
            request.Timeout = 30000

            request.Method = "GET"
            request.ContentType = "application/json;charset=UTF-8"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                ' Unless both a user name and a password are non-empty, the credentials of the
                ' current security context are used; a user name with an empty password also lands
                ' here.
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            ' GetResponse throws WebException for any non-success HTTP status as well as for
            ' network faults, so error responses end up in the handler rather than being returned.
            Dim response As WebResponse = request.GetResponse()
            Dim rStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(rStream)
            Dim strCode As String = sr.ReadToEnd()
            ' The reader is not in a Using block, so these explicit Close calls release the stream
            ' and the response.
            sr.Close()
            response.Close()
            ' Abort runs after the response is closed and its body has already been copied into
            ' strCode, so it only ends any work still attached to the request.
            request.Abort()
            _Retry = 0
            Return strCode
        Catch ex As WebException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' An error status still carries a response; closing it releases the connection before
            ' the retry or the return.
            If ex.Response IsNot Nothing Then ex.Response.Close()
            If ex.Status.Equals(WebExceptionStatus.Timeout) AndAlso _Retry <= 3 Then
                _Retry += 1
                Return GetRequestWithQueryParameter(uri)
            End If
            _Retry = 0
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Single-attempt GET with the same settings as GetRequestWithQueryParameter; it reports the
    ''' outcome through errorCode instead of retrying and neither reads nor changes _Retry. On
    ''' success errorCode is 0 and the body is returned. On any WebException errorCode receives the
    ''' value of WebExceptionStatus.ConnectFailure, whatever the real status was, and String.Empty
    ''' is returned.
    ''' </summary>
    Public Function GetRequestWithQueryParameter2(ByVal uri As String, ByRef errorCode As Integer) As String
        Try
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(uri)
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "GET"
            request.ContentType = "application/json;charset=UTF-8"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            Dim response As WebResponse = request.GetResponse()
            Dim rStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(rStream)
            Dim strCode As String = sr.ReadToEnd()
            sr.Close()
            response.Close()
            request.Abort()
            errorCode = 0
            Return strCode
        Catch ex As WebException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            If ex.Response IsNot Nothing Then ex.Response.Close()
            ' GetHashCode on an Int32-based enum value yields that value itself, so errorCode gets
            ' the enum member's number, not a hash.
            errorCode = WebExceptionStatus.ConnectFailure.GetHashCode
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Sends a DELETE to the given URI and returns the response body, or String.Empty on any
    ''' exception. It makes one attempt only and neither reads nor resets _Retry.
    ''' </summary>
    Public Function DeleteRequestWithQueryParameter(ByVal str As String) As String
        Try
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(str)
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "DELETE"
            request.ContentType = "application/json;charset=UTF-8"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            Dim response As WebResponse = request.GetResponse()
            Dim rStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(rStream)
            Dim strCode As String = sr.ReadToEnd()
            sr.Close()
            response.Close()
            request.Abort()
            Return strCode
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The handler catches every exception type, so the cast picks out web errors. The
            ' null-conditional calls close an error response when one exists and do nothing for
            ' other exceptions or for a WebException without a response.
            TryCast(ex, WebException)?.Response?.Close()
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Sends a GET that carries strJsonData as its request body and returns the response text, or
    ''' String.Empty on failure. It uses the same timeout retry as GetRequestWithQueryParameter, but
    ''' at a 15 s timeout, so a run of timeouts costs about 75 s over five attempts.
    ''' </summary>
    Public Function GetRequestWithBody(ByVal str As String, ByVal strJsonData As String) As String
        Try
            Dim responseStr As String = String.Empty
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(str)
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 15000

            request.Method = "GET"
            request.ContentType = "application/json;charset=UTF-8"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            ' HttpWebRequest refuses to open a request stream for GET, throwing
            ' ProtocolViolationException. These lines fetch the request's non-public CurrentMethod
            ' object through reflection and set its private ContentBodyNotAllowed field to False,
            ' so that GetRequestStream below succeeds. If either member is not found, GetProperty
            ' or GetField returns Nothing, and the next call throws NullReferenceException, which
            ' escapes the WebException handler.
            Dim objCurrentMethod = request.[GetType]().GetProperty("CurrentMethod", (Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)).GetValue(request)
            Dim flag = objCurrentMethod.[GetType]().GetField("ContentBodyNotAllowed", (Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance))
            flag.SetValue(objCurrentMethod, False)

            ' StreamWriter encodes the text as UTF-8 without a byte order mark, and ContentLength
            ' is never set for this request. Disposing the writer closes the request stream, which
            ' has to happen before GetResponse.
            Using sw = New StreamWriter(request.GetRequestStream)
                sw.Write(strJsonData)
            End Using

            Dim response As WebResponse = request.GetResponse()
            Using rs = response.GetResponseStream
                Using fs As StreamReader = New StreamReader(rs)
                    responseStr = fs.ReadToEnd()
                End Using
            End Using
            response.Close()
            request.Abort()

            _Retry = 0
            Return responseStr
        Catch ex As WebException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            If ex.Response IsNot Nothing Then ex.Response.Close()
            ' Same retry rule as GetRequestWithQueryParameter; each retry rebuilds the request and
            ' resends the whole strJsonData body.
            If ex.Status.Equals(WebExceptionStatus.Timeout) AndAlso _Retry <= 3 Then
                _Retry += 1
                Return GetRequestWithBody(str, strJsonData)
            End If
            _Retry = 0
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Sends strJsonData as a UTF-8 JSON POST body and returns the response text. Timeouts are
    ''' retried through _Retry at 15 s each, and any other web failure returns Nothing rather than
    ''' String.Empty, so callers of the various methods have to test for both.
    ''' </summary>
    Public Function PostRequestWithBody(ByVal str As String, ByVal strJsonData As String) As String
        Try
            Dim responseStr As String = String.Empty
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(str)
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 15000

            request.Method = "POST"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            ' ContentLength must be the byte count, not the character count: the body {"a":"é"} is
            ' 9 characters but 10 UTF-8 bytes. A Nothing strJsonData makes GetBytes throw
            ' ArgumentNullException, which the WebException handler does not catch.
            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(strJsonData)

            request.ContentType = "application/json;charset=UTF-8"
            request.ContentLength = postBytes.Length

            Dim dataStreamTemp As Stream = request.GetRequestStream()
            dataStreamTemp.Write(postBytes, 0, postBytes.Length)
            ' Closing the request stream completes the announced body; only then can GetResponse
            ' send the request and wait for the reply.
            dataStreamTemp.Close()

            Dim responseTemp As WebResponse = request.GetResponse
            ' 获取回应的字符串
            Using respStream = responseTemp.GetResponseStream
                Using readStream As StreamReader = New StreamReader(respStream)
                    responseStr = readStream.ReadToEnd()
                End Using
            End Using
            responseTemp.Close()
            ' 关闭流，释放资源
            request.Abort()

            _Retry = 0
            Return responseStr
        Catch ex As WebException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            If ex.Response IsNot Nothing Then ex.Response.Close()
            If ex.Status.Equals(WebExceptionStatus.Timeout) AndAlso _Retry <= 3 Then
                _Retry += 1
                Return PostRequestWithBody(str, strJsonData)
            End If
            _Retry = 0
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends strJsonData as a UTF-8 JSON PUT body with a 30 s timeout and returns the response
    ''' text. It makes a single attempt, leaves _Retry untouched, catches every exception type and
    ''' returns Nothing on failure.
    ''' </summary>
    Public Function PutRequestWithBody(ByVal str As String, ByVal strJsonData As String) As String
        Try
            Dim responseStr As String = String.Empty
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(str)
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "PUT"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(strJsonData)

            request.ContentType = "application/json;charset=UTF-8"
            request.ContentLength = postBytes.Length

            Dim dataStreamTemp As Stream = request.GetRequestStream()
            dataStreamTemp.Write(postBytes, 0, postBytes.Length)
            dataStreamTemp.Close()

            Dim responseTemp As WebResponse = request.GetResponse
            ' 获取回应的字符串
            Using respStream = responseTemp.GetResponseStream
                Using readStream As StreamReader = New StreamReader(respStream)
                    responseStr = readStream.ReadToEnd()
                End Using
            End Using
            responseTemp.Close()
            ' 关闭流，释放资源
            request.Abort()

            Return responseStr
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            TryCast(ex, WebException)?.Response?.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one request to strUri using the base class's m_method and m_timeOut, posts strJsonData
    ''' only when m_method is "POST", and returns the body as text. It catches nothing, so any
    ''' failure reaches the caller, and it applies none of the proxy, keep-alive or cache settings
    ''' the other methods use. strJsonData is passed ByRef but only read.
    ''' </summary>
    Public Overrides Function ReadForMobile(ByVal strUri As String, ByRef strJsonData As String) As String
        Dim strResponse As String = String.Empty
        ' Clearing the field first means the following If always runs, so a new request object is
        ' built on every call.
        m_IPCRequest = Nothing
        '创建HttpWebRequest对象。

        If m_IPCRequest Is Nothing Then
            m_IPCRequest = WebRequest.Create((strUri))

            ' Here a user name or a password alone is enough to send explicit credentials, whereas
            ' the other methods require both; Len returns 0 for Nothing as well as for an empty
            ' string.
            If Len(m_userName) > 0 Or Len(m_password) > 0 Then
                m_IPCRequest.Credentials = New NetworkCredential(m_userName, m_password)
                '身份认证
            Else
                m_IPCRequest.Credentials = CredentialCache.DefaultCredentials
            End If

            ' m_timeOut is taken from the base class and replaces the fixed millisecond values
            ' used by the other methods.
            m_IPCRequest.Timeout = m_timeOut
        End If

        '3、设置请求方式，如果为Post，转换字符格式UTF8，设置ContentType和ContentLength。
        If m_method = "POST" Then '判断一下请求方式是POST，还是GET
            Dim arrByte As Byte() = Encoding.UTF8.GetBytes(strJsonData)
            m_IPCRequest.Method = "POST"
            m_IPCRequest.ContentType = "application/json; charset=UTF-8"
            m_IPCRequest.ContentLength = arrByte.Length

            '4、发送个请求。
            Dim newStream As Stream = m_IPCRequest.GetRequestStream()
            newStream.Write(arrByte, 0, arrByte.Length)
            newStream.Close()
        End If

        ' The response and its stream are kept in fields so that Close can release them. If
        ' GetResponse or the read throws, Close is not reached here and the fields keep whatever
        ' was assigned.
        m_IPCResponse = m_IPCRequest.GetResponse()
        m_ReceiveStream = m_IPCResponse.GetResponseStream()
        If m_ReceiveStream IsNot Nothing Then
            Using strmReader As System.IO.StreamReader = New System.IO.StreamReader(m_ReceiveStream)
                strResponse = strmReader.ReadToEnd
            End Using
        End If
        ' Releases the stream and the response, drops the request reference, then runs the base
        ' class's Close.
        Close()
        Return strResponse
    End Function

    ''' <summary>
    ''' Each field is checked for Nothing before use, so calling Close twice, or before any request,
    ''' does nothing here beyond the base Close.
    ''' </summary>
    Public Overrides Sub Close()
        If m_ReceiveStream IsNot Nothing Then
            m_ReceiveStream.Close()
            m_ReceiveStream = Nothing
        End If
        If m_IPCResponse IsNot Nothing Then
            m_IPCResponse.Close()
            m_IPCResponse = Nothing
            ' The request reference is dropped only when a response existed; otherwise it stays
            ' set until the next ReadForMobile clears it.
            m_IPCRequest = Nothing
        End If
        MyBase.Close()
    End Sub

#Region "      Private variables      "
    ''' <summary>
    ''' Response body stream of the last ReadForMobile call, held open until Close.
    ''' </summary>
    Private m_ReceiveStream As System.IO.Stream
    ''' <summary>
    ''' Request object built by ReadForMobile and rebuilt on each call.
    ''' </summary>
    Private m_IPCRequest As System.Net.WebRequest
    Private m_IPCResponse As System.Net.WebResponse
    ''' <summary>
    ''' Body bytes given to the constructor; being Protected, they are reachable from derived
    ''' classes, while the request methods of this class send their strJsonData argument instead.
    ''' </summary>
    Protected m_bodyBuffer As Byte()
#End Region


#Region "      Asynchoronous methods      "

    ''' <summary>
    ''' Asynchronous form of PostRequestWithBody with a 30 s timeout. It awaits the response and the
    ''' body read, but GetRequestStream and the body write are synchronous and block the calling
    ''' thread. Success returns the text, and a WebException other than a retried timeout returns
    ''' Nothing.
    ''' </summary>
    Public Async Function PostRequestWithBodyAsync(ByVal str As String, ByVal strJsonData As String) As Task(Of String)
        Try
            Dim responseStr As String = String.Empty
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(str)
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "POST"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(strJsonData)

            request.ContentType = "application/json;charset=UTF-8"
            request.ContentLength = postBytes.Length

            Dim dataStreamTemp As Stream = request.GetRequestStream()
            dataStreamTemp.Write(postBytes, 0, postBytes.Length)
            dataStreamTemp.Close()

            Dim responseTemp As WebResponse = Await request.GetResponseAsync
            ' 获取回应的字符串
            Using respStream = responseTemp.GetResponseStream
                Using readStream As StreamReader = New StreamReader(respStream)
                    responseStr = Await readStream.ReadToEndAsync()
                End Using
            End Using
            responseTemp.Close()
            ' 关闭流，释放资源
            request.Abort()

            _Retry = 0
            Return responseStr
        Catch ex As WebException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            If ex.Response IsNot Nothing Then ex.Response.Close()
            ' Same counter trace as the synchronous methods: at most five attempts before the
            ' counter is reset and Nothing is returned.
            If ex.Status.Equals(WebExceptionStatus.Timeout) AndAlso _Retry <= 3 Then
                _Retry += 1
            Else
                _Retry = 0
                Return Nothing
            End If
        End Try
        ' Visual Basic does not allow Await inside a Catch block, so a timeout only raises the
        ' counter there and the retry is awaited here; a successful Return leaves the method
        ' earlier and never reaches this line.
        Return Await PostRequestWithBodyAsync(str, strJsonData)
    End Function


    ''' <summary>
    ''' Asynchronous DELETE with no retry that returns the response text, or Nothing after logging
    ''' any exception. The request is aborted in Finally on every path, including after a successful
    ''' return.
    ''' </summary>
    Public Async Function DeleteRequestAsync(ByVal urlRequest As String) As Task(Of String)
        ' The request is created before Try so that Finally can reach it, which means a malformed
        ' or non-HTTP URI throws from here straight to the caller without being logged.
        Dim request As System.Net.HttpWebRequest = WebRequest.Create(urlRequest)
        Try
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "DELETE"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            request.ContentType = "application/json;charset=UTF-8"

            Using response As WebResponse = Await request.GetResponseAsync()
                Using rStream As Stream = response.GetResponseStream()
                    Using sr As New StreamReader(rStream)
                        Try
                            ' If reading the body fails, the error is logged here, and control
                            ' leaves the Using blocks, disposing the reader, stream and response,
                            ' and goes on to Return Nothing.
                            Return Await sr.ReadToEndAsync
                        Catch ex As Exception
                            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        End Try
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            request.Abort()
        End Try
        ' Reached only after a logged exception, because a successful read returns from inside the
        ' Using blocks.
        Return Nothing
    End Function

    ''' <summary>
    ''' Asynchronous POST with no retry that writes the UTF-8 body with WriteAsync and reads the
    ''' reply. Like DeleteRequestAsync, it returns Nothing after logging any exception and aborts
    ''' the request in Finally, and a bad URI throws to the caller because the request is created
    ''' before Try.
    ''' </summary>
    Public Async Function PostRequestAsync(ByVal urlRequest As String, ByVal strJsonData As String) As Task(Of String)
        Dim request As System.Net.HttpWebRequest = WebRequest.Create(urlRequest)
        Try
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "POST"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(strJsonData)

            request.ContentType = "application/json;charset=UTF-8"
            request.ContentLength = postBytes.Length

            ' GetRequestStream itself is synchronous; the Using block closes the stream once the
            ' write has completed, which finishes the body before GetResponseAsync is awaited.
            Using newStream As Stream = request.GetRequestStream()
                Await newStream.WriteAsync(postBytes, 0, postBytes.Length)
            End Using

            Using response As WebResponse = Await request.GetResponseAsync()
                Using rStream As Stream = response.GetResponseStream()
                    Using sr As New StreamReader(rStream)
                        Try
                            Return Await sr.ReadToEndAsync
                        Catch ex As Exception
                            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        End Try
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            request.Abort()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Asynchronous PUT that follows the same steps and failure handling as PostRequestAsync: a
    ''' UTF-8 body with ContentLength taken from the byte count, a single attempt, Nothing after any
    ''' logged exception, and an abort in Finally.
    ''' </summary>
    Public Async Function PutRequestAsync(ByVal urlRequest As String, ByVal strJsonData As String) As Task(Of String)
        Dim request As System.Net.HttpWebRequest = WebRequest.Create(urlRequest)
        Try
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "PUT"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            Dim putBytes As Byte() = Encoding.UTF8.GetBytes(strJsonData)

            request.ContentType = "application/json;charset=UTF-8"
            request.ContentLength = putBytes.Length

            Using newStream As Stream = request.GetRequestStream()
                Await newStream.WriteAsync(putBytes, 0, putBytes.Length)
            End Using

            Using response As WebResponse = Await request.GetResponseAsync()
                Using rStream As Stream = response.GetResponseStream()
                    Using sr As New StreamReader(rStream)
                        Try
                            Return Await sr.ReadToEndAsync
                        Catch ex As Exception
                            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        End Try
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            request.Abort()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Asynchronous GET with no retry that leaves _Retry untouched. Unlike the other async methods,
    ''' it returns String.Empty rather than Nothing on failure, and it catches only WebException, so
    ''' other exceptions pass to the caller after Finally has aborted the request.
    ''' </summary>
    Public Async Function GetRequestWithQueryParameterAsync(ByVal uri As String) As Task(Of String)
        Dim request As System.Net.HttpWebRequest = WebRequest.Create(uri)
        Try
            ' 设置压缩模式为GZip(内建默认支持)
            request.AutomaticDecompression = DecompressionMethods.[GZip] Or DecompressionMethods.Deflate
            request.KeepAlive = False
            '去掉匿名代理
            WebRequest.DefaultWebProxy = Nothing
            request.Proxy = WebRequest.DefaultWebProxy

            '不使用Nagle模式
            ServicePointManager.UseNagleAlgorithm = False
            '没有100 continue响应码的错误
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            ServicePointManager.MaxServicePointIdleTime = 2000
            request.ServicePoint.UseNagleAlgorithm = False
            request.ServicePoint.Expect100Continue = False
            request.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            request.ServicePoint.MaxIdleTime = 2000
            request.ServicePoint.ConnectionLimit = 1000

            '针对指定的URI执行某些操作的指令缓存的约束，在缓存中使用 RequestCachePolicy 使用HttpWebRequest来控制在HTTP缓存中读取和更新项目.
            request.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)

            request.Timeout = 30000

            request.Method = "GET"
            request.ContentType = "application/json;charset=UTF-8"

            '身份认证
            If Not String.IsNullOrEmpty(m_userName) AndAlso Not String.IsNullOrEmpty(m_password) Then
                request.Credentials = New NetworkCredential(m_userName, m_password)
            Else
                request.Credentials = CredentialCache.DefaultCredentials
            End If

            Using response As WebResponse = Await request.GetResponseAsync()
                Using rStream As Stream = response.GetResponseStream()
                    Using sr As New StreamReader(rStream)
                        ' A failure while reading the body is logged here, and the method then
                        ' ends at the last line with String.Empty.
                        Try
                            Return Await sr.ReadToEndAsync
                        Catch ex As Exception
                            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        End Try
                    End Using
                End Using
            End Using
        Catch ex As WebException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return String.Empty
        Finally
            request.Abort()
        End Try
        Return String.Empty
    End Function

#End Region

End Class
