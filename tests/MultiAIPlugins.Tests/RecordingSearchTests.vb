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

    Private ReadOnly _Server As New LocalAIServer(AddressOf AnswerThumbnailSearch)

    ''' <summary>The AI server's thumbnail/search opens session "s1".</summary>
    Private Shared Function AnswerThumbnailSearch(route As String, body As JObject) As String
        If route.StartsWith("POST ") AndAlso route.EndsWith("/thumbnail/search") Then
            Return "{""status_body"":{""status"":""true"",""details"":[]},""result_body"":{""search_session_id"":""s1""}}"
        End If
        Return "{""status_body"":{""status"":""false"",""details"":[]}}"
    End Function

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
        Dim sent = _Server.Requests.Last(Function(r) r.Key.StartsWith("POST ") AndAlso r.Key.EndsWith("/thumbnail/search")).Value
        Assert.Equal("77", CStr(sent("section_face")("matching_list_id")))
        Assert.Equal("2", CStr(sent("section_people")("cameras")(0)("camera_id")))
        Assert.Equal("3", CStr(sent("section_vehicle")("cameras")(0)("camera_id")))
        Assert.Equal("ABC123", CStr(sent("section_lpr")("license_plate")))
        Assert.Equal("car", CStr(sent("section_lpr")("vehicle_type")(0)))
    End Sub
End Class
