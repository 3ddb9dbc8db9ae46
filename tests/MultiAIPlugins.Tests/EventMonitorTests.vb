Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Event monitor: the alarm message of the ASM300 listener, the per-camera report the report engine
''' writes from an alarm search, and the alarm status change sent to an AI server on this machine.
''' The alarm list classes (AlarmItemViewModel, EventMonitorViewModel) hold WPF types and cannot
''' be loaded under Mono, so the common CSV and HTML reports and the past-search request are not
''' run here.
''' </summary>
Public Class EventMonitorTests

    ''' <summary>A one-shot AI server on 127.0.0.1: answers each request by its path and keeps what was sent.</summary>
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
                Catch ex As HttpListenerException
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

    ''' <summary>The plug-in's server setting, pointed at the local server.</summary>
    Private Shared Sub PointServerSettingAt(server As LocalAIServer)
        Dim setting As New AIConnectionSetting With {.IPAddress = "127.0.0.1", .HttpPort = server.Port.ToString(), .HttpCheck = True, .Version = "v1"}
        Assert.True(RequestAPI.InitialDefaultClientAPI(setting).Result)
    End Sub

    <Fact>
    Public Sub SoundAlarmMessageCarriesItsLevelAndThreshold()
        ElviVex.Plugins.MultiAIPlugins.Plugin.IsPluginAlreadyLoaded = True
        Dim received As New TaskCompletionSource(Of AlarmEvent)
        Dim handler As EventHandler(Of EventInfoArgs) = Sub(sender, e) received.TrySetResult(e.EventInfo)
        AddHandler EventMonitorAgent.GetInstance.EventNotification, handler
        Try
            Dim listenerType = GetType(ElviVex.Plugins.MultiAIPlugins.Plugin).Assembly.GetType("ElviVex.Plugins.MultiAIPlugins.ASM300EventListenner")
            Dim listener = FormatterServices.GetUninitializedObject(listenerType)
            listenerType.GetMethod("SendLiveAlarm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(listener, New Object() {"4", "127.0.0.1",
                "EVENTTIME=2026-01-02T03:04:05.000Z GUID=cam-9 ALERTNAME=Glass\sbreak IP=127.0.0.9 IMG1NAME=s.jpg DCTPATH=/tmp/s.jpg LEVEL=78 THRESHOLD=60 CH=1"})
            Assert.True(received.Task.Wait(5000))
        Finally
            RemoveHandler EventMonitorAgent.GetInstance.EventNotification, handler
        End Try

        Dim alarm = received.Task.Result
        Assert.Equal("Glass break", alarm.AlertName)
        Assert.Equal("78", alarm.Other1)
        Assert.Equal("60", alarm.Other2)
        Assert.Equal("/tmp/s.jpg", alarm.Image1Data)
    End Sub

    <Fact>
    Public Sub DismissIsPostedToTheServersAlarmCheck()
        Using server As New LocalAIServer(Function(path) "{""status_body"":{""status"":""true""}}")
            PointServerSettingAt(server)
            ' As AlarmParam.SendActionAlarmRequest builds it for "Dismissed".
            Dim request As New AlarmActionRequest With {.CameraID = "7", .AlarmDateTime = "2026-01-02 03:04:05.006", .Command = "checked"}

            Dim response = RequestAPI.SendAlarmActionAsync(request).Result

            Assert.Equal("true", response.StatusBody.Status)
            Dim sent = server.Received.Single()
            Assert.StartsWith("POST /", sent)
            Assert.Contains("/v1.1/alarm/check ", sent)
            Assert.Contains("""command"":""checked""", sent)
            Assert.Contains("""camera_id"":""7""", sent)
            Assert.Contains("""alarm_date_time"":""2026-01-02 03:04:05.006""", sent)
        End Using
    End Sub

    <Fact>
    Public Sub CameraTimeReportCountsTheFoundFaceAlarmsPerHour()
        Dim results = "[{""alarm_date_time"":""2026-01-02 03:10:00"",""camera_id"":""7"",""matching_list_id"":""m1""}," &
                      "{""alarm_date_time"":""2026-01-02 03:50:00"",""camera_id"":""7"",""matching_list_id"":""m2""}," &
                      "{""alarm_date_time"":""2026-01-02 17:00:00"",""camera_id"":""7"",""matching_list_id"":""m1""}]"
        Using server As New LocalAIServer(Function(path) If(path.EndsWith("/ai-alarm/search"),
                                                            "{""status_body"":{""status"":""true""},""result_body"":{""search_session_id"":""s1""}}",
                                                            "{""status_body"":{""status"":""true""},""result_body"":{""search_session_id"":""s1"",""search_result"":" & results & "}}"))
            PointServerSettingAt(server)
            Dim cameras As New CameraSearchViewModel()
            cameras.SupportedCameraList = New ObjectModel.ObservableCollection(Of SupportedCameraItem) From {New SupportedCameraItem With {.SupportedValue = "face", .IsCheckedSupported = True}}
            cameras.CameraInfoList = New ObjectModel.ObservableCollection(Of CameraViewModel) From {
                New CameraViewModel With {.CameraId = "7", .CameraName = "Gate", .SrvId = "1", .IsChecked = True, .Capability = New List(Of String) From {"face"}},
                New CameraViewModel With {.CameraId = "8", .CameraName = "Hall", .SrvId = "1", .IsChecked = True, .Capability = New List(Of String) From {"people"}}}
            Dim reportPath = Path.Combine(Path.GetTempPath(), $"CountbyCamera_{Guid.NewGuid():N}.csv")
            Dim engine As New ReportEngine With {.ReportPath = reportPath, .CameraSearchModel = cameras,
                .SearchTimePastEventModel = New DateTimeViewModel With {.IsQuickSearchDate = False, .DateFrom = New Date(2026, 1, 2), .DateTo = New Date(2026, 1, 3)}}

            engine.ExtractCsvData(Constants.ReportType.CameraTime, Nothing).Wait()

            ' Only the face camera is searched; the search covers the fixed range.
            Dim search = server.Received.First()
            Assert.Contains("""camera_id"":""7""", search)
            Assert.DoesNotContain("""camera_id"":""8""", search)
            Dim lines = File.ReadAllLines(reportPath)
            File.Delete(reportPath)
            Assert.Equal(2, lines.Length)
            Dim hours = Enumerable.Repeat("0", 24).ToArray()
            hours(3) = "2"
            hours(17) = "1"
            Assert.Equal("""Gate"",3," & String.Join(",", hours), lines(1))
        End Using
    End Sub
End Class
