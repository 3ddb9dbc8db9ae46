Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' The ASM300 host's side as the plug-in reads it: the entry's role by its install folder, ASM300Service over the host SDK (the stand-in in
''' stubs/, filled here as the host would be), and the alarm listener's parsing of the KEY=value alarm
''' messages the native MediaControl library hands it.
''' </summary>
<Collection("Process-wide state")>
Public Class ASM300HostTests

    Public Sub New()
        PluginCacheProvider.Clear()
        PluginSDKHost.Equipments.Clear()
        PluginSDKHost.AvailableCameras.Clear()
        PluginSDKHost.Commands.Clear()
        PluginSDKHost.Users.Clear()
    End Sub

    <Fact>
    Public Sub HostCamerasAvailableToTheUserBecomeThePluginsCameras()
        Dim cameraEquipment As New PluginSDKEquipmentModel With {.EquipmentType = ELVIVEXPLUGIN.EquipmentType.Camera, .EquipmentId = 4, .IPAddress = "127.0.0.4"}
        cameraEquipment.CameraList.Add(11, New PluginSDKCameraModel With {.CameraId = 11, .CameraName = "", .IPAddress = "127.0.0.11", .HttpPortNo = 8080, .ChannelId = 2})
        cameraEquipment.CameraList.Add(12, New PluginSDKCameraModel With {.CameraId = 12, .CameraName = "Gate", .IPAddress = "127.0.0.12"})
        Dim otherEquipment As New PluginSDKEquipmentModel With {.EquipmentId = 5}
        otherEquipment.CameraList.Add(11, New PluginSDKCameraModel With {.CameraId = 11, .CameraName = "not a camera equipment"})
        PluginSDKHost.Equipments.Add(cameraEquipment)
        PluginSDKHost.Equipments.Add(otherEquipment)
        PluginSDKHost.AvailableCameras.Add(11)

        Dim camera = Assert.Single(ASM300Service.GetCameras())

        Assert.Equal(11, camera.CameraID)
        Assert.Equal("127.0.0.11", camera.CameraName)
        Assert.Equal(8080, camera.HTTPPort)
        Assert.Equal(2, camera.ChannelID)
        Assert.Equal(4, camera.EquipmentID)
        Assert.Equal("127.0.0.4", camera.EquipmentIP)
    End Sub

    <Fact>
    Public Sub CurrentUserIsTheAdminWithTheHostsCommandsAsRights()
        PluginSDKHost.Users.Add(New PluginSDKUserModel With {.UserId = "operator"})
        PluginSDKHost.Users.Add(New PluginSDKUserModel With {.UserId = "admin", .AdminFlag = True})
        PluginSDKHost.Commands.Add("alarmLog")
        PluginSDKHost.Commands.Add("print")

        Dim user = ASM300Service.GetCurrentUser()

        Assert.Equal("admin", user.UserName)
        Assert.True(user.IsAdmin)
        Assert.True(user.AllowEventMonitor)
        Assert.True(user.AllowSnapshot)
        Assert.False(user.AllowExport)
        Assert.False(user.AllowRecorderControl)
    End Sub

    <Fact>
    Public Sub NoUserKnownToTheHostGivesAnEmptyUserName()
        Assert.Equal(String.Empty, ASM300Service.CurrentUser())
    End Sub

    ''' <summary>
    ''' The built plug-in placed in each install folder and created there in a domain of its own, as
    ''' the host creates the entry (a MarshalByRefObject); the host reads its role from the properties.
    ''' </summary>
    <Fact>
    Public Sub InstallFolderDecidesTheRoleTheHostReads()
        Dim root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Try
            For Each subPlugin In {"EventMonitorPlugin", "RecordingSearchPlugin"}
                Dim entry = EntryInstalledIn(Path.Combine(root, "SubPlugins", subPlugin))
                Assert.Equal(subPlugin, entry.Name)
                Assert.Equal(subPlugin, entry.ProductName)
                Assert.Equal({String.Empty}, entry.SubPlugins)
            Next

            Dim launcher = EntryInstalledIn(Path.Combine(root, "Plugins", "MultiAI"))
            Assert.Equal({"EventMonitorPlugin", "RecordingSearchPlugin"}, launcher.SubPlugins)
            Assert.DoesNotContain(launcher.Name, launcher.SubPlugins)
            Assert.DoesNotContain(launcher.ProductName, launcher.SubPlugins)
        Finally
            For Each domain In Domains
                AppDomain.Unload(domain)
            Next
            Directory.Delete(root, True)
        End Try
    End Sub

    Private ReadOnly Domains As New List(Of AppDomain)

    Private Function EntryInstalledIn(folder As String) As IASM300Plugin2
        Directory.CreateDirectory(folder)
        For Each dll In {GetType(ElviVex.Plugins.MultiAIPlugins.Plugin).Assembly.Location, GetType(IASM300Plugin2).Assembly.Location}
            File.Copy(dll, Path.Combine(folder, Path.GetFileName(dll)))
        Next
        Dim domain = AppDomain.CreateDomain(folder, Nothing, New AppDomainSetup With {.ApplicationBase = folder})
        Domains.Add(domain)
        Return CType(domain.CreateInstanceFromAndUnwrap(Path.Combine(folder, Path.GetFileName(GetType(ElviVex.Plugins.MultiAIPlugins.Plugin).Assembly.Location)),
                                                        GetType(ElviVex.Plugins.MultiAIPlugins.Plugin).FullName), IASM300Plugin2)
    End Function

    Private Shared ReadOnly ListenerType As Type = GetType(ElviVex.Plugins.MultiAIPlugins.Plugin).Assembly.GetType("ElviVex.Plugins.MultiAIPlugins.ASM300EventListenner")

    ''' <summary>Calls a private method of a listener built without its constructor, which would start the native library.</summary>
    Friend Shared Sub CallListener(methodName As String, ParamArray args As Object())
        Dim listener = FormatterServices.GetUninitializedObject(ListenerType)
        ListenerType.GetMethod(methodName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(listener, args)
    End Sub

    ''' <summary>The alarm EventMonitorAgent passes on when the listener gets a live alarm of this AI type and message.</summary>
    Friend Shared Function ReceivedLiveAlarm(aiType As String, message As String) As AlarmEvent
        Dim received As New TaskCompletionSource(Of AlarmEvent)
        Dim handler As EventHandler(Of EventInfoArgs) = Sub(sender, e) received.TrySetResult(e.EventInfo)
        AddHandler EventMonitorAgent.GetInstance.EventNotification, handler
        Try
            CallListener("SendLiveAlarm", aiType, "127.0.0.1", message)
            Assert.True(received.Task.Wait(5000))
        Finally
            RemoveHandler EventMonitorAgent.GetInstance.EventNotification, handler
        End Try
        Return received.Task.Result
    End Function

    <Fact>
    Public Sub FaceAlarmMessageBecomesAnAlarmEvent()
        ElviVex.Plugins.MultiAIPlugins.Plugin.IsPluginAlreadyLoaded = True
        Dim alarm = ReceivedLiveAlarm("1",
            "EVENTTIME=2026-01-02T03:04:05.678Z GUID=cam-7 ALERTNAME=Front\sdoor IP=127.0.0.7 MAC=00:11:22:33:44:55 " &
            "IMG1NAME=d.jpg DCTPATH=/tmp/d.jpg IMG2NAME=r.jpg REGPATH=/tmp/r.jpg CATEGORY=VIP REGID=42 SCORE=0.91 VIA_DEVICE=NX400 CH=3")

        Assert.Equal("cam-7", alarm.CameraID)
        Assert.Equal("Front door", alarm.AlertName)
        Assert.Equal("127.0.0.7", alarm.DeviceIp)
        Assert.Equal("3", alarm.ChNumber)
        Assert.Equal("/tmp/d.jpg", alarm.Image1Data)
        Assert.Equal("/tmp/r.jpg", alarm.Image2Data)
        Assert.Equal("VIP", alarm.Category)
        Assert.Equal("42", alarm.EventMatchingId)
        Assert.Equal("0.91", alarm.Other1)
        Assert.Equal("NX400", alarm.CameraRegisteredRecorder)
        Assert.Equal("127.0.0.1", alarm.ServerIPAddress)
    End Sub

    <Fact>
    Public Sub SystemErrorMessageBecomesAnAlarmErrorWithItsCode()
        ElviVex.Plugins.MultiAIPlugins.Plugin.IsReadyReceivedAlarm = True
        Dim received As New TaskCompletionSource(Of AlarmError)
        Dim handler As EventHandler(Of EventInfoArgs) = Sub(sender, e) received.TrySetResult(e.ErrorInfo)
        AddHandler EventMonitorAgent.GetInstance.ErrorNotification, handler
        Try
            CallListener("OnAlarmReceived", "2026-01-02 03:04:05", "127.0.0.1", 1, 0, "5", "ALERTCODE=E1201", String.Empty)
            Assert.True(received.Task.Wait(5000))
        Finally
            RemoveHandler EventMonitorAgent.GetInstance.ErrorNotification, handler
        End Try

        Assert.Equal("E1201", received.Task.Result.ErrorCode)
        Assert.Equal("127.0.0.1", received.Task.Result.ServerIPAddress)
    End Sub

End Class
