Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' An AI server for the tests on 127.0.0.1, on a free port. Every request is recorded with its
''' route ("METHOD /path") and its JSON body (an empty body as an empty object), and answered with
''' the text the test's reply function gives for that route and body.
''' </summary>
Friend NotInheritable Class LocalAIServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener()
    Private ReadOnly _ReplyForRouteAndBody As Func(Of String, JObject, String)
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Requests As New List(Of KeyValuePair(Of String, JObject))

    Public Sub New(replyForRouteAndBody As Func(Of String, JObject, String))
        _ReplyForRouteAndBody = replyForRouteAndBody
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
        _Listener.Start()
        Dim serveLoop As New Thread(AddressOf Serve) With {.IsBackground = True}
        serveLoop.Start()
    End Sub

    Private Sub Serve()
        While _Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim bodyText As String
            Using reader As New StreamReader(context.Request.InputStream)
                bodyText = reader.ReadToEnd()
            End Using
            Dim body = If(String.IsNullOrWhiteSpace(bodyText), New JObject(), JObject.Parse(bodyText))
            Dim route = $"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath}"
            Dim reply As String
            SyncLock Requests
                Requests.Add(New KeyValuePair(Of String, JObject)(route, body))
                reply = _ReplyForRouteAndBody(route, body)
            End SyncLock
            Dim replyBytes = Encoding.UTF8.GetBytes(reply)
            context.Response.ContentType = "application/json"
            context.Response.ContentLength64 = replyBytes.Length
            context.Response.OutputStream.Write(replyBytes, 0, replyBytes.Length)
            context.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Close()
    End Sub
End Class
