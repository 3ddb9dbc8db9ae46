Imports System.IO
Imports Microsoft.Win32
Imports Newtonsoft.Json

''' <summary>
''' Event monitor: the alarm message of the ASM300 listener, the past tab's alarm search and presets,
''' and an alarm's status change and actions sent to an AI server on this machine. The report
''' groupings, the common CSV and HTML reports and the event monitor's own request building are not
''' run here: ReportEngine, AlarmItemViewModel (and so
''' AlarmParam and every alarm row), SupportedCameraItem and EventMonitorViewModel hold WPF images in
''' their fields or method bodies, which Mono cannot load.
''' </summary>
<Collection("Process-wide state")>
Public Class EventMonitorTests

    ''' <summary>The plug-in's AI server setting, pointed at the local server.</summary>
    Private Shared Async Function PointServerSettingAt(server As LocalAIServer) As Task
        Dim setting As New AIConnectionSetting With {.IPAddress = "127.0.0.1", .HttpPort = server.Port.ToString(), .HttpCheck = True,
            .Username = String.Empty, .Password = String.Empty, .Version = "v1"}
        Assert.True(Await RequestAPI.InitialDefaultClientAPI(setting))
    End Function

    <Fact>
    Public Sub AiVmdMessageReadsItsChannelBeforeTheLikelihoodAtTheEnd()
        ElviVex.Plugins.MultiAIPlugins.Plugin.IsPluginAlreadyLoaded = True
        Dim alarm = ASM300HostTests.ReceivedLiveAlarm("3",
            "EVENTTIME=2026-01-02T03:04:05.000Z GUID=cam-9 ALERTNAME=Intrusion IP=127.0.0.9 IMG1NAME=v.jpg DCTPATH=/tmp/v.jpg OBJECT=person AREA=2 CH=3 LIKELIHOOD=0.8")

        Assert.Equal("person", alarm.Other1)
        Assert.Equal("2", alarm.Area)
        Assert.Equal("3", alarm.ChNumber)
        Assert.Equal("0.8", alarm.Likelihood)
    End Sub

    <Fact>
    Public Async Function StatusChangeAndAuxOpenArePostedToTheServersAlarmCheck() As Task
        Using server As New LocalAIServer(Function(route, body) "{""status_body"":{""status"":""true""}}")
            Await PointServerSettingAt(server)
            ' As AlarmItemViewModel.UpdateAlarm("viewed") builds it for a commented alarm, and
            ' AlarmParam.SendActionAlarmRequest for the camera's output (ActionAlarmSendCGIOpen): written
            ' here, as both classes hold WPF-typed fields Mono cannot load.
            Dim statusChange As New AlarmActionRequest With {.CameraID = "7", .AlarmDateTime = "2026-01-02 03:04:05.006", .Comment = "guard sent", .Command = "viewed"}
            Dim auxOpen As New AlarmActionRequest With {.CameraID = "7", .AlarmDateTime = "2026-01-02 03:04:05.006", .Command = "aux-open"}

            Assert.Equal("true", RequestAPI.GetInstance().AlarmCheck(statusChange).StatusBody.Status)
            Assert.Equal("true", (Await RequestAPI.SendAlarmActionAsync(auxOpen)).StatusBody.Status)

            Dim sent = server.Requests.Select(Function(r) $"{r.Key} {r.Value.ToString(Newtonsoft.Json.Formatting.None)}").ToList()
            Assert.Equal(2, sent.Count)
            Assert.All(sent, Sub(request) Assert.Matches("^POST /.*/v1.1/alarm/check ", request))
            Assert.Contains("""command"":""viewed""", sent(0))
            Assert.Contains("""comment"":""guard sent""", sent(0))
            Assert.Contains("""camera_id"":""7""", sent(0))
            Assert.Contains("""alarm_date_time"":""2026-01-02 03:04:05.006""", sent(0))
            Assert.Contains("""command"":""aux-open""", sent(1))
        End Using
    End Function

    ' The past tab's search (EventMonitorViewModel.SearchAlarmRequest): a session for the request,
    ' then the session's results. The request is written as CreateAlarmSearchRequest builds it for one
    ' face camera, as EventMonitorViewModel cannot be loaded under Mono.
    <Fact>
    Public Async Function PastAlarmSearchOpensASessionAndReadsItsResults() As Task
        Using server As New LocalAIServer(
            Function(route, body) If(route.StartsWith("POST"),
                "{""status_body"":{""status"":""true""},""result_body"":{""search_session_id"":""s-42""}}",
                "{""status_body"":{""status"":""true""},""result_body"":{""result_count"":""1"",""search_result"":[{""camera_id"":""7"",""alarm_name"":""Intrusion"",""alarm_date_time"":""2026-01-02 03:04:05.006""}]}}"))
            Await PointServerSettingAt(server)
            Dim request As New AlarmSearchRequest With {.DateFrom = "2026-01-01 00:00:00", .DateTo = "2026-01-02 00:00:00", .Sort = New SortData(),
                .SectionFace = New SectionFaceAlarmRequest With {.Cameras = New List(Of CameraSectionItem) From {New CameraSectionItem With {.SrvId = "1", .CameraID = "7"}}}}

            Dim session = RequestAPI.GetInstance().GetAlarmSearchSession(request)
            Dim results = RequestAPI.GetInstance().GetAlarmSearchResult(New AlarmSearchResultRequest(), session.ResultBody.SessionId)

            Dim alarm = Assert.Single(results.ResultBody.SearchResult)
            Assert.Equal("Intrusion", alarm.AlarmName)
            Assert.Equal("7", alarm.CameraID)
            Assert.Equal(2, server.Requests.Count)
            Assert.Matches("^POST /.*/ai-alarm/search$", server.Requests(0).Key)
            Dim search = server.Requests(0).Value
            Assert.Equal("2026-01-01 00:00:00", search("date_from").ToString())
            Assert.Equal("7", search("section_face")("cameras")(0)("camera_id").ToString())
            Assert.Matches("^GET /.*/ai-alarm/search/s-42$", server.Requests(1).Key)
        End Using
    End Function

    Private Shared Function PresetRecord(settingId As String, presets As Object) As List(Of SettingInfo)
        Return New List(Of SettingInfo) From {New SettingInfo With {.SettingID = New Guid(settingId), .CharData = JsonConvert.SerializeObject(presets)}}
    End Function

    ' Both searches keep their presets in PresetSetting.xml, each saving only its own record:
    ' FilterSearchViewModel (recording search) under ...0598, PastEventFilterSearchViewModel under
    ' ...0500. The past-event view model reads PluginDefinitions.PluginID, whose class holds a WPF
    ' icon, so its save is called here as it calls it.
    <Fact>
    Public Async Function PastEventPresetSaveKeepsTheRecordingSearchPresets() As Task
        Dim savedFolder = Utilities.VIGetRegistryValue(AppConstant.PluginDataFolder)
        Dim folder = Path.Combine(Path.GetTempPath(), "presets-" & Guid.NewGuid().ToString("N"))
        Utilities.VISetRegistryValue(AppConstant.PluginDataFolder, folder, "")
        Try
            Dim recording As New PresetSetting()
            recording.UserList.Add(New UserPresetSetting With {.Username = "admin"})
            Assert.True(Await ASMPluginSetting.SaveSettingsAsync(PresetRecord("b7d27780-6e25-4048-ab7a-61bdd1da0598", recording), True))
            ' A named preset, then the latest search condition: each save rewrites the record.
            For Each user In {"first save", "second save"}
                Dim pastEvent As New EventMonitorUserSettingPreset()
                pastEvent.UserList.Add(New PastEventUserPresetSetting With {.Username = user})
                Assert.True(Await ASMPluginSetting.SaveSettingsAsync(PresetRecord("b7d27780-6e25-4048-ab7a-61bdd1da0500", pastEvent), True))
            Next

            ' Read back as the plug-in reads them when it starts.
            Assert.True(Await PluginConfigUtils.LoadAuthenticate())
            Assert.Equal("admin", Assert.Single(PluginConfigUtils.PresetSettings.UserList).Username)
            Assert.Equal("second save", Assert.Single(PluginConfigUtils.EventMonitorUserSettingPreset.UserList).Username)
            Assert.Equal(2, (Await ASMPluginSetting.GetSettingsAsync(True)).Count)
        Finally
            Using key = Registry.CurrentUser.CreateSubKey(Utilities.RegistryKeyPath)
                If String.IsNullOrEmpty(savedFolder) Then key.DeleteValue(AppConstant.PluginDataFolder, False) Else key.SetValue(AppConstant.PluginDataFolder, savedFolder)
            End Using
            PluginConfigUtils.PresetSettings = Nothing
            PluginConfigUtils.EventMonitorUserSettingPreset = Nothing
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Function
End Class
