Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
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

    ''' <summary>An AI server's setting as the plug-in's settings hold it (plain HTTP, no password).</summary>
    Private Shared Function Setting(name As String, address As String, port As Integer) As AIConnectionSetting
        Return New AIConnectionSetting With {.ServerName = name, .IPAddress = address, .HttpPort = port.ToString(),
            .HttpCheck = True, .Username = String.Empty, .Password = String.Empty, .Version = "v1.0"}
    End Function

    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        Assert.True(Await RequestAPI.InitialDefaultClientAPI(Setting("AI", "127.0.0.1", _Server.Port)))
    End Function

    Public Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        PluginConfigUtils.AIServerCheck = Nothing
        _Server.Dispose()
        Return Task.CompletedTask
    End Function

    Private Shared Function Camera(id As String) As List(Of CameraSectionItem)
        Return New List(Of CameraSectionItem) From {New CameraSectionItem With {.SrvId = "1", .CameraID = id}}
    End Function

    Private Function SentSearches(server As LocalAIServer) As List(Of JObject)
        Return server.Requests.Where(Function(r) r.Key.StartsWith("POST ") AndAlso r.Key.EndsWith("/thumbnail/search")).Select(Function(r) r.Value).ToList()
    End Function

    ' Each kind of condition goes out in its own section of one thumbnail/search request; what is
    ' not chosen (a section without cameras, an attribute group without a pick) is left out. The
    ' directions come from DirectionSearchViewModel as the direction grid's check boxes set them.
    <Fact>
    Public Sub TheChosenConditionsGoOutInTheirSections()
        Dim directions As New DirectionSearchViewModel()
        directions.RightDownDirectionItem.IsCheckedDirection = True
        directions.LeftDownDirectionItem.IsCheckedDirection = True
        directions.UpDirectionItem.IsCheckedDirection = True
        directions.LeftDownDirectionItem.IsCheckedDirection = False

        ' RecordingSearchViewModel, which fills dates, sort and sections, and the face, people and LPR view models hold WPF-typed fields Mono can't load: their values are set here as they set them.
        Dim request As New ThumbnailSearchRequest With {.DateFrom = "2024-01-01 00:00:00", .DateTo = "2024-01-02 00:00:00",
            .Sort = New SortData With {.SortItem = "shot-date-time", .SortType = "desc"}}
        request.SectionFace = New Section_Face With {.Cameras = Camera("1"), .MatchingListId = "77", .Similarity = "70"}
        request.SectionPeople = New Section_People With {.Cameras = Camera("2"),
            .Gender = New List(Of String) From {"male"}, .UpperColor = New List(Of String) From {"red"},
            .Direction = directions.SetDirectionParameter()}
        request.SectionLPR = New SectionLPR With {.Cameras = Camera("4"), .LicensePlate = "ABC123", .VehicleType = New List(Of String) From {"car"}}

        Dim session = RequestAPI.GetInstance().GetThumbnailSearchSession(request)

        Assert.Equal("s1", session.ResultBody.SessionId)
        Dim sent = SentSearches(_Server).Single()
        Assert.Equal("77", CStr(sent("section_face")("matching_list_id")))
        Dim people = sent("section_people")
        Assert.Equal("2", CStr(people("cameras")(0)("camera_id")))
        Assert.Equal({"male"}, people("gender").Values(Of String)())
        Assert.Equal({"red"}, people("upper_color").Values(Of String)())
        ' In the grid's order (up before lower right), whatever the order of the clicks; the one ticked off again is gone.
        Assert.Equal({"top-middle", "lower-right-corner"}, people("direction").Values(Of String)())
        Assert.Null(people("age"))
        Assert.Null(sent("section_vehicle"))
        Assert.Equal("ABC123", CStr(sent("section_lpr")("license_plate")))
        Assert.Equal("car", CStr(sent("section_lpr")("vehicle_type")(0)))
    End Sub

    ' The AI server list (ServerSearchControl) sets ServerSearchViewModel.ServerItemSelected; the
    ' switch (RecordingSearchControl's _ChangeServerThread) then connects to that item's server, so
    ' the next search goes there.
    <Fact>
    Public Async Function ChoosingAnotherServerInTheListSendsTheNextSearchThere() As Task
        Using other As New LocalAIServer(AddressOf AnswerThumbnailSearch)
            ' The plug-in tells its servers apart by address.
            Dim first As New AIServerConnection With {.AIServer = Setting("AI 1", "localhost", _Server.Port), .IsSelected = True}
            Dim second As New AIServerConnection With {.AIServer = Setting("AI 2", "127.0.0.1", other.Port)}
            ' Its constructor also builds a WPF CollectionViewSource, which Mono lacks: made without it, it gets the list the constructor would give it.
            Dim servers = CType(FormatterServices.GetUninitializedObject(GetType(ServerSearchViewModel)), ServerSearchViewModel)
            servers.ServerConnections = New ObservableCollection(Of AIServerConnection) From {first, second}

            servers.ServerItemSelected = second
            ' The list clears its selection while it reloads: the chosen server stays.
            servers.ServerItemSelected = Nothing

            Assert.Same(second, servers.ServerItemSelected)
            Assert.Equal({False, True}, PluginConfigUtils.AIServerCheck.Select(Function(s) s.IsSelected))
            Assert.True(Await ResponseWrapper.InitAIServerConnection(servers.ServerItemSelected.AIServer))
            RequestAPI.GetInstance().GetThumbnailSearchSession(New ThumbnailSearchRequest With {
                .DateFrom = "2024-01-01 00:00:00", .DateTo = "2024-01-02 00:00:00",
                .SectionPeople = New Section_People With {.Cameras = Camera("2")}})

            Assert.Single(SentSearches(other))
            Assert.Empty(SentSearches(_Server))
        End Using
    End Function

    ' A direction already set to Nothing is skipped when the view model is disposed; the others are still released.
    <Fact>
    Public Sub DisposingAfterADirectionWasSetToNothingReleasesTheRest()
        Dim directions As New DirectionSearchViewModel()
        directions.UpDirectionItem = Nothing

        directions.Dispose()

        Assert.Null(directions.RightDownDirectionItem)
    End Sub
End Class
