Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The recording search as RecordingSearchControl opens it (SearchThumbnailRequest), against an AI
''' server on this machine: a listener on 127.0.0.1 that opens one search session. Reading the
''' session's results (a GET with a body through private .NET Framework members) and the result
''' pane's HTML export (PluginResultViewModel holds WPF controls) cannot run under Mono.
''' RequestAPI's client is shared, so these run in the collection of process-wide state.
''' </summary>
<Collection("Process-wide state")>
Public Class RecordingSearchTests
    Implements IAsyncLifetime

    Private ReadOnly _Server As New ThumbnailSearchServer()

    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        Dim connected = Await RequestAPI.InitialDefaultClientAPI(New AIConnectionSetting With {
            .IPAddress = "127.0.0.1", .HttpPort = _Server.Port.ToString(), .HttpCheck = True,
            .Username = String.Empty, .Password = String.Empty, .Version = "v1.0"})
        Assert.True(connected)
    End Function

    Public Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        _Server.Dispose()
        Return Task.CompletedTask
    End Function

    Private Shared Function Camera(id As String) As List(Of CameraSectionItem)
        Return New List(Of CameraSectionItem) From {New CameraSectionItem With {.SrvId = "1", .CameraID = id}}
    End Function

    ' Each kind of condition goes out in its own section of one thumbnail/search request.
    <Fact>
    Public Sub EachConditionGoesOutInItsOwnSection()
        Dim request As New ThumbnailSearchRequest With {.DateFrom = "2024-01-01 00:00:00", .DateTo = "2024-01-02 00:00:00",
            .Sort = New SortData With {.SortItem = "shot-date-time", .SortType = "desc"}}
        request.SectionFace = New Section_Face With {.Cameras = Camera("1"), .MatchingListId = "77", .Similarity = "70"}
        request.SectionPeople = New Section_People With {.Cameras = Camera("2")}
        request.SectionVehicle = New Section_Vehicle With {.Cameras = Camera("3")}
        request.SectionLPR = New SectionLPR With {.Cameras = Camera("4"), .LicensePlate = "ABC123", .VehicleType = New List(Of String) From {"car"}}

        Dim session = RequestAPI.GetInstance().GetThumbnailSearchSession(request)

        Assert.Equal("s1", session.ResultBody.SessionId)
        Dim sent = _Server.LastSearch
        Assert.Equal("77", CStr(sent("section_face")("matching_list_id")))
        Assert.Equal("2", CStr(sent("section_people")("cameras")(0)("camera_id")))
        Assert.Equal("3", CStr(sent("section_vehicle")("cameras")(0)("camera_id")))
        Assert.Equal("ABC123", CStr(sent("section_lpr")("license_plate")))
        Assert.Equal("car", CStr(sent("section_lpr")("vehicle_type")(0)))
    End Sub
End Class

''' <summary>
''' A local AI server for the recording search: thumbnail/search opens session "s1".
''' </summary>
Friend Class ThumbnailSearchServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener()
    Public ReadOnly Port As Integer
    Public LastSearch As JObject

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
        _Listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        While _Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _Listener.GetContext()
            Catch ex As HttpListenerException
                Return
            Catch ex As ObjectDisposedException
                Return
            End Try
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            Dim reply = Answer(context.Request.HttpMethod, context.Request.Url, body)
            Dim bytes = Encoding.UTF8.GetBytes(reply)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Answer(method As String, url As Uri, body As String) As String
        Dim path = url.AbsolutePath
        If method = "POST" AndAlso path.EndsWith("/thumbnail/search") Then
            LastSearch = JObject.Parse(body)
            Return "{""status_body"":{""status"":""true"",""details"":[]},""result_body"":{""search_session_id"":""s1""}}"
        End If
        Return "{""status_body"":{""status"":""false"",""details"":[]}}"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Stop()
        _Listener.Close()
    End Sub
End Class
