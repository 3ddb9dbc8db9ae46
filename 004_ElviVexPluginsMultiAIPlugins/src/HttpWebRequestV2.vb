' HttpWebRequestV2 sends plain GET requests and returns the response body as a string.
' GetWebRequest builds each request without keep-alive, bypassing the cache and using the system
' proxy and default credentials. It also rewrites process-wide proxy and ServicePointManager
' settings on every call, so those settings also apply to other requests in the process.
Imports System.IO
Imports System.Net
Imports System.Net.Cache

Public Class HttpWebRequestV2

    Public Sub New()
    End Sub

    Private Function GetWebRequest(uri As String) As System.Net.HttpWebRequest
        Dim req As System.Net.HttpWebRequest

        req = CType(WebRequest.Create(uri), System.Net.HttpWebRequest)
        req.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        req.KeepAlive = False

        WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy()
        req.Proxy = WebRequest.DefaultWebProxy

        'ServicePointManager Config
        ServicePointManager.UseNagleAlgorithm = False
        ServicePointManager.Expect100Continue = False
        ServicePointManager.SetTcpKeepAlive(False, 0, 0)
        ServicePointManager.DefaultConnectionLimit = 1000
        ServicePointManager.MaxServicePointIdleTime = 2000

        'ServicePoint Config
        req.ServicePoint.UseNagleAlgorithm = False
        req.ServicePoint.Expect100Continue = False
        req.ServicePoint.SetTcpKeepAlive(False, 0, 0)
        req.ServicePoint.MaxIdleTime = 2000
        req.ServicePoint.ConnectionLimit = 1000

        req.CachePolicy = New RequestCachePolicy(RequestCacheLevel.BypassCache)
        ' HttpWebRequest.Timeout is in milliseconds.
        req.Timeout = AppConstant.RequestTimeOut
        req.Credentials = CredentialCache.DefaultNetworkCredentials

        Return req
    End Function

    Public Function GetRequestWithQueryParameter(uri As String) As String
        Dim request As System.Net.HttpWebRequest
        Dim responseBodyText As String

        request = GetWebRequest(uri)
        request.Method = "GET"
        request.ContentType = "text/xml"

        ' GetResponse throws WebException on timeouts and error status codes. Nothing catches it
        ' here, so the caller receives it.
        Dim response As WebResponse = request.GetResponse
        Dim data As Stream
        data = response.GetResponseStream
        Dim sr As New StreamReader(data)
        Try
            responseBodyText = sr.ReadToEnd
        Finally
            ' Closing the reader also closes the response stream. The Finally block releases the
            ' connection even if reading fails.
            sr.Close()

            response.Close()
        End Try
        request.Abort()

        Return responseBodyText
    End Function

End Class
