Imports Newtonsoft.Json.Linq

''' <summary>
''' Watchlists and face registration as the watchlist and registration view models send them,
''' against an AI server on this machine: a listener on 127.0.0.1 that keeps the matching lists it
''' is sent. RequestAPI's client is shared, so this runs in the one collection of such tests.
''' </summary>
<Collection("Process-wide state")>
Public Class WatchlistTests
    Implements IAsyncLifetime

    Private ReadOnly _Lists As New List(Of JObject)
    Private ReadOnly _Server As New LocalAIServer(Function(route, request) AnswerMatchingLists(route, request).ToString())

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

    ' The people and vehicle watchlist view models' SaveDataChanged: a list without id is created, a
    ' saved one updated by its id; each section lists only its own lists; deleting goes by section and id.
    ' The requests are built as their CreateBodyContentRequest does: both view models hold WPF types in their fields, which Mono cannot load.
    <Fact>
    Public Sub PeopleAndVehicleWatchlistsCreatedUpdatedListedAndDeleted()
        Dim people As New SetMatchingRequest With {.SectionPeople = New SectionPeopleSetRequest With {
            .MatchingListName = "Suspicious People 01", .Gender = "male", .UpperColor = "red",
            .Cameras = New List(Of CameraSectionItem) From {New CameraSectionItem With {.SrvId = "1", .CameraID = "c1"}},
            .DeleteType = "stop-matching", .MatchingStatus = "enable", .Similarity = "middle"}}
        Dim vehicle As New SetMatchingRequest With {.SectionVehicle = New SectionVehicleSetRequest With {
            .MatchingListName = "Suspicious Vehicle 01", .VehicleType = "sedan", .VehicleColor = "white"}}
        Dim created = RequestAPI.GetInstance().SetMatchingList(people)
        Assert.Equal("true", created.StatusBody.Status)
        Dim peopleId = created.ResultBody.MatchingListID
        Dim vehicleId = RequestAPI.GetInstance().SetMatchingList(vehicle).ResultBody.MatchingListID

        people.SectionPeople.MatchingListName = "Staff entrance"
        vehicle.SectionVehicle.VehicleColor = "black"
        Dim updated As SetMatchingResponse = RequestAPI.GetInstance().UpdateMatchingList(people, peopleId)
        Assert.Equal("true", updated.StatusBody.Status)
        updated = RequestAPI.GetInstance().UpdateMatchingList(vehicle, vehicleId)
        Assert.Equal("true", updated.StatusBody.Status)
        Dim sent = _Server.Requests.Last(Function(r) r.Key = "PUT /ai/v1.0/matchinglist/" & vehicleId)
        Assert.Equal("9999", CStr(sent.Value("srv_id")))

        Dim listedPeople = RequestAPI.GetInstance().GetPeopleWatchlist(New GetMatchingRequest()).ResultBody.MatchingList.Single()
        Assert.Equal(peopleId, listedPeople.matching_list_id)
        Assert.Equal("Staff entrance", listedPeople.MatchingListName)
        Assert.Equal("red", listedPeople.UpperColor)
        Assert.Equal("c1", listedPeople.Cameras.Single().CameraID)
        Dim listedVehicle = RequestAPI.GetInstance().GetVehicleWatchlist(New GetMatchingRequest()).ResultBody.MatchingList.Single()
        Assert.Equal("black", listedVehicle.VehicleColor)
        Assert.Equal("sedan", listedVehicle.VehicleType)

        Assert.NotNull(RequestAPI.GetInstance().DeleteMatchingList(ElviVex.Plugins.MultiAIPlugins.Constants.SystemType.People.ToString.ToLower, peopleId))
        Assert.Empty(RequestAPI.GetInstance().GetPeopleWatchlist(New GetMatchingRequest()).ResultBody.MatchingList)
        Assert.Single(RequestAPI.GetInstance().GetVehicleWatchlist(New GetMatchingRequest()).ResultBody.MatchingList)
        ' Deleting it again is refused by the server and comes back as Nothing.
        Assert.Null(RequestAPI.GetInstance().DeleteMatchingList("people", peopleId))
        Assert.NotNull(RequestAPI.GetInstance().DeleteMatchingList(ElviVex.Plugins.MultiAIPlugins.Constants.SystemType.Vehicle.ToString.ToLower, vehicleId))
        Assert.Empty(RequestAPI.GetInstance().GetVehicleWatchlist(New GetMatchingRequest()).ResultBody.MatchingList)
    End Sub

    ' InformationRegistrationViewModel.SaveData: one face section with a shared new id, the
    ' detected face as representative image; on another server the id is looked up first.
    ' The section is built as its CreateFaceRegisteredItemRequest does: the view model and its face tiles hold WPF images in their fields, which Mono cannot load.
    <Fact>
    Public Async Function PersonRegisteredWithFaceImage() As Task
        Dim face = Convert.ToBase64String(New Byte() {&HFF, &HD8, &HFF, &HE0, 1, 2, 3})
        Dim section As New SectionFaceSetRequest With {.FirstName = "Ann", .LastName = "Lee", .DeleteType = "stop-matching",
                                                       .MatchingListId = Guid.NewGuid().ToString()}
        section.ImageIDList.Add(New ImageIDListRequest With {.ImageId = Guid.NewGuid().ToString(), .ImageRepresentive = "yes", .Image = face,
                                                             .FaceCoordinateX = "10", .FaceCoordinateY = "12", .FaceWidth = "80", .FaceHeight = "80"})
        Assert.False(RequestAPI.IsMatchingListIdExistAsync(RequestAPI.ClientAPI, section.MatchingListId))

        Dim response = Await RequestAPI.SetMatchingListAsync(RequestAPI.ClientAPI, New SetMatchingRequest With {.SectionFace = section})

        Assert.Equal("true", response.StatusBody.Status)
        Assert.True(RequestAPI.IsMatchingListIdExistAsync(RequestAPI.ClientAPI, section.MatchingListId))
        Dim stored = _Lists.Single()
        Assert.Equal("Ann", CStr(stored("first_name")))
        Assert.Equal(face, CStr(stored("image_id_list")(0)("image")))
        Assert.Equal("yes", CStr(stored("image_id_list")(0)("image_representive")))
    End Function

    ''' <summary>
    ''' The matching-list part of an AI server: lists kept in memory with their section, created
    ''' under a new id or the id the request carries, replaced by id, listed by section and deleted.
    ''' </summary>
    Private Function AnswerMatchingLists(route As String, request As JObject) As JObject
        Dim method = route.Split(" "c)(0)
        Dim parts = route.Split(" "c)(1).Trim("/"c).Split("/"c) ' ai, v1.0, matchinglist, ...
        If parts.Length < 3 OrElse parts(2) <> "matchinglist" Then
            Return Status(True)
        End If
        If method = "POST" AndAlso parts.Length = 4 AndAlso parts(3) = "list" Then
            Dim section = {"section_face", "section_people", "section_vehicle"}.First(Function(s) request(s) IsNot Nothing AndAlso request(s).Type <> JTokenType.Null)
            Dim found = _Lists.Where(Function(l) CStr(l("section")) = section)
            Dim cond = request.SelectToken("section_face.cond[0].value")
            If cond IsNot Nothing Then found = found.Where(Function(l) CStr(l("matching_list_id")) = CStr(cond))
            Dim items = New JArray(found.Select(Function(l) l.DeepClone()))
            Dim answered = Status(True)
            answered("result_body") = New JObject From {{"result_count", items.Count.ToString()}, {"matching_list", items}}
            Return answered
        End If
        If method = "POST" AndAlso parts.Length = 3 Then
            Dim section = {"section_face", "section_people", "section_vehicle"}.First(Function(s) request(s) IsNot Nothing AndAlso request(s).Type <> JTokenType.Null)
            Dim list = CType(request(section), JObject)
            If String.IsNullOrEmpty(CStr(list("matching_list_id"))) Then list("matching_list_id") = Guid.NewGuid().ToString()
            list("section") = section
            _Lists.Add(list)
            Dim answered = Status(True)
            answered("result_body") = New JObject From {{"matching_list_id", list("matching_list_id")}}
            Return answered
        End If
        If method = "PUT" AndAlso parts.Length = 4 Then
            Dim index = _Lists.FindIndex(Function(l) CStr(l("matching_list_id")) = parts(3))
            If index < 0 Then Return Status(False)
            Dim section = CStr(_Lists(index)("section"))
            Dim list = CType(request(section), JObject)
            list("matching_list_id") = parts(3)
            list("section") = section
            _Lists(index) = list
            Return Status(True)
        End If
        If method = "DELETE" AndAlso parts.Length = 6 Then
            Return Status(_Lists.RemoveAll(Function(l) CStr(l("matching_list_id")) = parts(5) AndAlso CStr(l("section")) = "section_" & parts(3)) > 0)
        End If
        Return Status(False)
    End Function

    Private Shared Function Status(ok As Boolean) As JObject
        Return New JObject From {{"status_body", New JObject From {{"status", If(ok, "true", "false")}, {"details", New JArray()}}}}
    End Function
End Class
