''' <summary>
''' Event monitor: the alarm message of the ASM300 listener, and an alarm's status change and
''' action sent to an AI server on this machine. The report groupings, the common CSV and HTML
''' reports and the past-search request are not run here: ReportEngine, AlarmItemViewModel,
''' SupportedCameraItem and EventMonitorViewModel hold WPF images in their fields or method
''' bodies, which Mono cannot load.
''' </summary>
<Collection("Process-wide state")>
Public Class EventMonitorTests

    ''' <summary>The one request the server got, as "METHOD /path {json body}".</summary>
    Private Shared Function TheOneRequestSent(server As LocalAIServer) As String
        Dim request = server.Requests.Single()
        Return $"{request.Key} {request.Value.ToString(Newtonsoft.Json.Formatting.None)}"
    End Function

    ''' <summary>The plug-in's AI server setting, pointed at the local server.</summary>
    Private Shared Async Function PointServerSettingAt(server As LocalAIServer) As Task
        Dim setting As New AIConnectionSetting With {.IPAddress = "127.0.0.1", .HttpPort = server.Port.ToString(), .HttpCheck = True,
            .Username = String.Empty, .Password = String.Empty, .Version = "v1"}
        Assert.True(Await RequestAPI.InitialDefaultClientAPI(setting))
    End Function

    <Fact>
    Public Sub AiVmdMessageReadsItsChannelBeforeTheLikelihoodAtTheEnd()
        ElviVex.Plugins.MultiAIPlugins.Plugin.IsPluginAlreadyLoaded = True
        Dim received As New TaskCompletionSource(Of AlarmEvent)
        Dim handler As EventHandler(Of EventInfoArgs) = Sub(sender, e) received.TrySetResult(e.EventInfo)
        AddHandler EventMonitorAgent.GetInstance.EventNotification, handler
        Try
            ASM300HostTests.CallListener("SendLiveAlarm", "3", "127.0.0.1",
                "EVENTTIME=2026-01-02T03:04:05.000Z GUID=cam-9 ALERTNAME=Intrusion IP=127.0.0.9 IMG1NAME=v.jpg DCTPATH=/tmp/v.jpg OBJECT=person AREA=2 CH=3 LIKELIHOOD=0.8")
            Assert.True(received.Task.Wait(5000))
        Finally
            RemoveHandler EventMonitorAgent.GetInstance.EventNotification, handler
        End Try

        Dim alarm = received.Task.Result
        Assert.Equal("person", alarm.Other1)
        Assert.Equal("2", alarm.Area)
        Assert.Equal("3", alarm.ChNumber)
        Assert.Equal("0.8", alarm.Likelihood)
    End Sub

    <Fact>
    Public Async Function StatusChangeIsPostedWithItsCommentToTheServersAlarmCheck() As Task
        Using server As New LocalAIServer(Function(route, body) "{""status_body"":{""status"":""true""}}")
            Await PointServerSettingAt(server)
            ' As AlarmItemViewModel.UpdateAlarm("viewed") builds it for a commented alarm.
            Dim request As New AlarmActionRequest With {.CameraID = "7", .AlarmDateTime = "2026-01-02 03:04:05.006", .Comment = "guard sent", .Command = "viewed"}

            Dim response = RequestAPI.GetInstance().AlarmCheck(request)

            Assert.Equal("true", response.StatusBody.Status)
            Dim sent = TheOneRequestSent(server)
            Assert.StartsWith("POST /", sent)
            Assert.Contains("/v1.1/alarm/check ", sent)
            Assert.Contains("""command"":""viewed""", sent)
            Assert.Contains("""comment"":""guard sent""", sent)
            Assert.Contains("""camera_id"":""7""", sent)
            Assert.Contains("""alarm_date_time"":""2026-01-02 03:04:05.006""", sent)
        End Using
    End Function

    <Fact>
    Public Async Function AuxOpenActionIsPostedToTheServersAlarmCheck() As Task
        Using server As New LocalAIServer(Function(route, body) "{""status_body"":{""status"":""true""}}")
            Await PointServerSettingAt(server)
            ' As AlarmParam.SendActionAlarmRequest builds it for the camera's output (ActionAlarmSendCGIOpen).
            Dim request As New AlarmActionRequest With {.CameraID = "7", .AlarmDateTime = "2026-01-02 03:04:05.006", .Command = "aux-open"}

            Dim response = Await RequestAPI.SendAlarmActionAsync(request)

            Assert.Equal("true", response.StatusBody.Status)
            Dim sent = TheOneRequestSent(server)
            Assert.Contains("/v1.1/alarm/check ", sent)
            Assert.Contains("""command"":""aux-open""", sent)
        End Using
    End Function
End Class
