Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The recording search as RecordingSearchControl drives it (SearchThumbnailRequest,
''' SearchResultThumbnailRequest, the load-more paging, the result pane's HTML export), against an
''' AI server on this machine: a listener on 127.0.0.1 that opens one search session over a fixed
''' set of thumbnails. RequestAPI's client is shared, so these run in the RequestAPI collection.
''' </summary>
<Collection("RequestAPI.ClientAPI")>
Public Class RecordingSearchTests
    Implements IAsyncLifetime

    Private ReadOnly _Server As New ThumbnailSearchServer(250)
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "rec-tests-" & Guid.NewGuid().ToString("N"))

    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        Directory.CreateDirectory(_Folder)
        Dim connected = Await RequestAPI.InitialDefaultClientAPI(New AIConnectionSetting With {
            .IPAddress = "127.0.0.1", .HttpPort = _Server.Port.ToString(), .HttpCheck = True,
            .Username = String.Empty, .Password = String.Empty, .Version = "v1.0"})
        Assert.True(connected)
    End Function

    Public Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        _Server.Dispose()
        Directory.Delete(_Folder, True)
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

    ' Load more: each next page asks from the first result not yet read, until the total is read.
    <Fact>
    Public Sub ResultsAreReadPageByPageUntilTheTotal()
        Dim sessionId = RequestAPI.GetInstance().GetThumbnailSearchSession(New ThumbnailSearchRequest With {.SectionFace = New Section_Face With {.Cameras = Camera("1")}}).ResultBody.SessionId
        Dim page As New SearchThumbnailResultRequest()
        Dim keys As New List(Of String)
        Dim total As Integer
        Do
            Dim result = RequestAPI.GetInstance().GetThumbnailSearchResult(page, sessionId)
            Assert.Equal("true", result.StatusBody.Status)
            total = Integer.Parse(result.ResultBody.ResultCount)
            keys.AddRange(result.ResultBody.SearchResult.Select(Function(r) r.ThumbnailKey))
            page.ResultFrom = (keys.Count + 1).ToString()
        Loop While keys.Count < total

        Assert.Equal(250, keys.Count)
        Assert.Equal(250, keys.Distinct().Count())
        Assert.Equal({"1", "101", "201"}, _Server.PagesAskedFrom)
    End Sub

    ' An unknown session is answered with status false, which the caller sees (no results).
    <Fact>
    Public Sub ResultsOfAnUnknownSessionComeBackAsFailed()
        Dim result = RequestAPI.GetInstance().GetThumbnailSearchResult(New SearchThumbnailResultRequest(), "nope")
        Assert.Equal("false", result.StatusBody.Status)
        Assert.Null(result.ResultBody.SearchResult)
    End Sub

    ' The result pane's export: ReportManager.ReportRecording writes the HTML report at the chosen
    ' path, with an Image folder beside it; no shown thumbnail gives a report with no tiles.
    <Fact>
    Public Async Function ExportWritesTheHtmlReport() As Task
        Dim reportPath = Path.Combine(_Folder, "Recording.html")
        Dim results As New PluginResultViewModel(String.Empty)

        Await New ReportManager(reportPath).ReportRecording(results, Nothing)

        Dim html = File.ReadAllText(reportPath)
        Assert.StartsWith("<html>", html)
        Assert.Contains("</html>", html)
        Assert.DoesNotContain("<img", html)
        Assert.True(Directory.Exists(Path.Combine(_Folder, "Image")))
    End Function
End Class

''' <summary>
''' A local AI server for the recording search: thumbnail/search opens session "s1" over
''' <c>count</c> face thumbnails; thumbnail/search/{id} returns the page asked for.
''' </summary>
Friend Class ThumbnailSearchServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener()
    Private ReadOnly _Count As Integer
    Public ReadOnly Port As Integer
    Public LastSearch As JObject
    Public ReadOnly PagesAskedFrom As New List(Of String)

    Public Sub New(count As Integer)
        _Count = count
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
        If path.Contains("/thumbnail/search/") Then
            If Not path.EndsWith("/s1") Then
                Return "{""status_body"":{""status"":""false"",""details"":[{""code"":""E0001"",""message"":""unknown session""}]}}"
            End If
            Dim query = url.Query.TrimStart("?"c).Split("&"c).Select(Function(p) p.Split("="c)).ToDictionary(Function(p) p(0), Function(p) p(1))
            Dim from = Integer.Parse(query("result-from"))
            Dim size = Integer.Parse(query("result-count"))
            PagesAskedFrom.Add(from.ToString())
            Dim items = Enumerable.Range(from, Math.Max(0, Math.Min(size, _Count - from + 1))).Select(
                Function(i) New JObject From {{"shot_date_time", "2024-01-01 10:00:00"}, {"camera_id", "1"}, {"srv_id", "1"},
                                              {"source_type", "face"}, {"thumbnail_key", $"SearchThumbnail\multi-AI\1\{i}.jpg"}})
            Dim result As New JObject From {{"search_session_id", "s1"}, {"result_count", _Count.ToString()}, {"search_result", New JArray(items)}}
            Return New JObject From {{"status_body", New JObject From {{"status", "true"}, {"details", New JArray()}}}, {"result_body", result}}.ToString(Formatting.None)
        End If
        Return "{""status_body"":{""status"":""false"",""details"":[]}}"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Stop()
        _Listener.Close()
    End Sub
End Class
