Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Event monitor: the alarm message of the ASM300 listener, the report groupings the report engine
''' writes from an alarm search, and the alarm status change sent to an AI server on this machine.
''' AlarmItemViewModel, SupportedCameraItem and EventMonitorViewModel hold WPF types, which Mono
''' cannot load: the common CSV and HTML reports (lists of AlarmItemViewModel) and the past-search
''' request are not run here.
''' </summary>
<Collection("RequestAPI.ClientAPI")>
Public Class EventMonitorTests

    ''' <summary>An AI server on 127.0.0.1: answers each request by its path and keeps what was sent.</summary>
    Private NotInheritable Class LocalAIServer
        Implements IDisposable
        Private ReadOnly _Listener As New HttpListener()
        Public ReadOnly Port As Integer
        Public ReadOnly Received As New List(Of String)
        Private ReadOnly _Answer As Func(Of String, String)

        Public Sub New(answer As Func(Of String, String))
            _Answer = answer
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            _Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
            _Listener.Start()
            Task.Run(AddressOf Serve)
        End Sub

        Private Sub Serve()
            While _Listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = _Listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                Using reader As New StreamReader(context.Request.InputStream)
                    SyncLock Received
                        Received.Add($"{context.Request.HttpMethod} {context.Request.Url.PathAndQuery} {reader.ReadToEnd()}")
                    End SyncLock
                End Using
                Dim body = Encoding.UTF8.GetBytes(_Answer(context.Request.Url.AbsolutePath))
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Listener.Close()
        End Sub
    End Class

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
            Dim listenerType = GetType(ElviVex.Plugins.MultiAIPlugins.Plugin).Assembly.GetType("ElviVex.Plugins.MultiAIPlugins.ASM300EventListenner")
            Dim listener = FormatterServices.GetUninitializedObject(listenerType)
            listenerType.GetMethod("SendLiveAlarm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(listener, New Object() {"3", "127.0.0.1",
                "EVENTTIME=2026-01-02T03:04:05.000Z GUID=cam-9 ALERTNAME=Intrusion IP=127.0.0.9 IMG1NAME=v.jpg DCTPATH=/tmp/v.jpg OBJECT=person AREA=2 CH=3 LIKELIHOOD=0.8"})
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
    Public Async Function DismissIsPostedToTheServersAlarmCheck() As Task
        Using server As New LocalAIServer(Function(path) "{""status_body"":{""status"":""true""}}")
            Await PointServerSettingAt(server)
            ' As AlarmParam.SendActionAlarmRequest builds it for the Dismissed status.
            Dim request As New AlarmActionRequest With {.CameraID = "7", .AlarmDateTime = "2026-01-02 03:04:05.006", .Command = "checked"}

            Dim response = Await RequestAPI.SendAlarmActionAsync(request)

            Assert.Equal("true", response.StatusBody.Status)
            Dim sent = server.Received.Single()
            Assert.StartsWith("POST /", sent)
            Assert.Contains("/v1.1/alarm/check ", sent)
            Assert.Contains("""command"":""checked""", sent)
            Assert.Contains("""camera_id"":""7""", sent)
            Assert.Contains("""alarm_date_time"":""2026-01-02 03:04:05.006""", sent)
        End Using
    End Function

    ''' <summary>An AI server that opens a search session and lists these face alarms for it.</summary>
    Private Shared Function AlarmSearchServer(ParamArray alarms As String()) As LocalAIServer
        Dim results = String.Join(",", alarms)
        Return New LocalAIServer(Function(path) If(path.EndsWith("/ai-alarm/search"),
                                                   "{""status_body"":{""status"":""true""},""result_body"":{""search_session_id"":""s1""}}",
                                                   "{""status_body"":{""status"":""true""},""result_body"":{""search_session_id"":""s1"",""search_result"":[" & results & "]}}"))
    End Function

    Private Shared Function Alarm(time As String, cameraId As String, matchingListId As String) As String
        Return $"{{""alarm_date_time"":""{time}"",""camera_id"":""{cameraId}"",""matching_list_id"":""{matchingListId}""}}"
    End Function

    ''' <summary>Writes one CSV grouping for 2026-01-01 to 2026-01-03 and returns the file's lines.</summary>
    Private Shared Async Function WriteReport(reportType As Constants.ReportType, cameras As CameraSearchViewModel, faces As List(Of SectionFaceGetResponseItem)) As Task(Of String())
        Dim reportPath = Path.Combine(Path.GetTempPath(), $"Report_{Guid.NewGuid():N}.csv")
        Dim engine As New ReportEngine With {.ReportPath = reportPath, .CameraSearchModel = cameras, .FaceRegistedItems = faces,
            .SearchTimePastEventModel = New DateTimeViewModel With {.IsQuickSearchDate = False, .DateFrom = New Date(2026, 1, 1), .DateTo = New Date(2026, 1, 3)}}
        ' ExtractCsvData's steps for these groupings; its body also builds the common report from
        ' AlarmItemViewModel, which Mono cannot load.
        Await engine.SearchFaceAlarmRequest(reportType)
        engine.SaveCsvCameraTime(reportType)
        Dim lines = File.ReadAllLines(reportPath)
        File.Delete(reportPath)
        Return lines
    End Function

    ''' <summary>24 hourly counts, zero except the given (hour, count) pairs.</summary>
    Private Shared Function Hours(ParamArray hourCounts As Integer()) As String
        Dim row = Enumerable.Repeat("0", 24).ToArray()
        For i = 0 To hourCounts.Length - 1 Step 2
            row(hourCounts(i)) = hourCounts(i + 1).ToString()
        Next
        Return String.Join(",", row)
    End Function

    <Fact>
    Public Async Function CameraReportCountsEachCamerasAlarmsPerHourWithAGuardedName() As Task
        Using server = AlarmSearchServer(Alarm("2026-01-02 03:10:00", "7", "m1"), Alarm("2026-01-02 03:50:00", "7", "m2"), Alarm("2026-01-02 17:00:00", "7", "m1"))
            Await PointServerSettingAt(server)
            Dim cameras As New CameraSearchViewModel()
            cameras.CameraInfoList.Add(New CameraViewModel With {.CameraId = "7", .CameraName = "=Gate"})

            Dim lines = Await WriteReport(Constants.ReportType.CameraTime, cameras, Nothing)

            Assert.Equal(2, lines.Length)
            Assert.StartsWith("Camera,Total,0:00,", lines(0))
            Assert.Equal("""'=Gate"",3," & Hours(3, 2, 17, 1), lines(1))
        End Using
    End Function

    <Fact>
    Public Async Function PersonReportsCountOnlyRegisteredPeopleByDayAndByHour() As Task
        Dim faces As New List(Of SectionFaceGetResponseItem) From {New SectionFaceGetResponseItem With {.matching_list_id = "m1", .FirstName = "Ann", .LastName = "Lee"}}
        Using server = AlarmSearchServer(Alarm("2026-01-01 08:00:00", "7", "m1"), Alarm("2026-01-03 09:00:00", "7", "m1"),
                                         Alarm("2026-01-03 09:30:00", "7", "m1"), Alarm("2026-01-02 10:00:00", "7", "m2"))
            Await PointServerSettingAt(server)

            Dim byDate = Await WriteReport(Constants.ReportType.PersonDate, New CameraSearchViewModel(), faces)
            Dim byTime = Await WriteReport(Constants.ReportType.PersonTime, New CameraSearchViewModel(), faces)

            Assert.Equal({"Name,Total,2026/01/01,2026/01/02,2026/01/03", """Ann Lee"",3,1,0,2"}, byDate)
            Assert.Equal(2, byTime.Length)
            Assert.Equal("""Ann Lee "",3," & Hours(8, 1, 9, 2), byTime(1))
        End Using
    End Function
End Class
