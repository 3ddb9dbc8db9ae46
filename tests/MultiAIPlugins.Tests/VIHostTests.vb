Imports System.Threading
Imports System.Threading.Tasks
Imports ElviVex.PluginSDK
Imports Elvivex.LIB

''' <summary>
''' The VI host's part: it creates the entry, starts a workspace and passes the entry server events
''' (HandleServerEvent), built here from the stand-in's types. What reaches EventMonitorAgent's
''' listeners and the user and rights the shared screens get are checked. The recorded-video actions
''' can't be read under Mono: their getter builds PlaybackFullScreenAction, which holds a WPF control.
''' </summary>
<Collection("Process-wide state")>
Public Class VIHostTests

    Private Const CameraWithRights As Integer = 5
    Private Const CameraWithoutRights As Integer = 6
    Private Const Server As Integer = 3

    Public Sub New()
        ' The entry posts to the thread that created it, so the host creates it where a context runs.
        SynchronizationContext.SetSynchronizationContext(New SynchronizationContext())
        UserPermissionUtils.AllPlaybackPermission = New Dictionary(Of String, Boolean) From {{CStr(CameraWithRights), True}, {CStr(CameraWithoutRights), False}}
        UserPermissionUtils.AllLivePermission = New Dictionary(Of String, Boolean) From {{CStr(CameraWithRights), False}, {CStr(CameraWithoutRights), False}}
        Dim store As New DataStore()
        store.LPRPlates(Server) = New List(Of LPRPlate) From {
            New LPRPlate With {.Id = 41, .LicensePlate = "AB-123", .LicensePlateState = "CA", .FirstName = "Ann", .LastName = "Lee", .ThreatLevel = "High"}}
        ClientPlugin.SetHost(New ApplicationWindowController(), store)
    End Sub

    ''' <summary>Passes one server event to a new entry and returns what the agent's listeners got.</summary>
    Private Shared Function PassServerEvent(item As ServerEventItem, Optional waitMs As Integer = 5000) As EventInfoArgs
        Dim received As New TaskCompletionSource(Of EventInfoArgs)
        Dim listener As EventHandler(Of EventInfoArgs) = Sub(sender, e) received.TrySetResult(e)
        Dim agent = EventMonitorAgent.GetInstance()
        AddHandler agent.EventNotification, listener
        AddHandler agent.ServerEventNotification, listener
        Try
            Dim entry As New VI_MultiAIPlugins()
            entry.HandleServerEvent(New ServerEventItemExtended(item, New DateTime(2026, 12, 14, 10, 0, 0)))
            Return If(received.Task.Wait(waitMs), received.Task.Result, Nothing)
        Finally
            RemoveHandler agent.EventNotification, listener
            RemoveHandler agent.ServerEventNotification, listener
        End Try
    End Function

    ''' <summary>
    ''' A workspace's Invoke, up to its WPF control: the login user and the camera rights, which the
    ''' plug-in reads through ASM300Service from the users and commands the host SDK holds.
    ''' </summary>
    <Fact>
    Public Sub VIStartGivesTheScreensTheHostsUserAndRights()
        PluginCacheProvider.Clear()
        PluginSDKHost.Users.Clear()
        PluginSDKHost.Commands.Clear()
        PluginSDKHost.Equipments.Clear()
        PluginSDKHost.AvailableCameras.Clear()
        PluginSDKHost.Users.Add(New PluginSDKUserModel With {.UserId = "operator"})
        PluginSDKHost.Commands.Add("play")
        Dim recorder As New PluginSDKEquipmentModel With {.EquipmentType = ELVIVEXPLUGIN.EquipmentType.Camera, .EquipmentId = 1, .IPAddress = "127.0.0.1"}
        recorder.CameraList.Add(CameraWithRights, New PluginSDKCameraModel With {.CameraId = CameraWithRights, .CameraName = "Gate"})
        recorder.CameraList.Add(CameraWithoutRights, New PluginSDKCameraModel With {.CameraId = CameraWithoutRights, .CameraName = "Yard"})
        PluginSDKHost.Equipments.Add(recorder)
        PluginSDKHost.AvailableCameras.Add(CameraWithRights)

        Dim entry As New VI_MultiAIPlugins()            ' then the host invokes a shortcut
        Dim user = ResponseWrapper.GetCurrentLoginUser()
        UserPermissionUtils.GetAllCameraPermission()
        UserPermissionUtils.GetAllResourcesPermission()

        Assert.Equal("operator", user)
        Assert.True(Utilities.HasPlaybackPermission(CameraWithRights))
        Assert.True(Utilities.HasLivePermission(CameraWithRights))
        Assert.False(Utilities.HasLivePermission(CameraWithoutRights))
        Assert.Equal({CameraWithRights}, UserPermissionUtils.AllResourcesPermission.Keys)
    End Sub

    <Fact>
    Public Sub AlarmReachesListenersAsAlarmEvent()
        Dim item As New ServerEventItem(ServerEventItem.EventType.AlarmReceived) With {
            .strData1 = "<Alarm><CameraID>12</CameraID><AlertName>Intrusion</AlertName><Category>person</Category><Area>Gate</Area></Alarm>"}

        Dim alarm = PassServerEvent(item).EventInfo

        Assert.Equal("12", alarm.CameraID)
        Assert.Equal("Intrusion", alarm.AlertName)
        Assert.Equal("person", alarm.Category)
        Assert.Equal("Gate", alarm.Area)
    End Sub

    <Fact>
    Public Sub AIServerStatusAlarmIsNotPassedOn()
        Dim item As New ServerEventItem(ServerEventItem.EventType.AlarmReceived) With {
            .strData1 = "<Alarm><CameraID>12</CameraID><AlertName>AI server system error</AlertName></Alarm>"}

        Assert.Null(PassServerEvent(item, 1000))
    End Sub

    <Fact>
    Public Sub LPREventOfKnownPlateTakesThePlateStoreDetails()
        Dim item As New ServerEventItem(ServerEventItem.EventType.LPREvent) With {
            .EventID = 900, .iData1 = Server, .iData2 = CameraWithRights, .iData3 = 87,
            .strData1 = "ab-123|NV", .strData2 = "2|Passenger", .strData3 = "White"}

        Dim lpr = DirectCast(PassServerEvent(item).ServerEventInfo, LPREvent)

        Assert.Equal(900, lpr.Id)
        Assert.True(lpr.IsKnownPlate)
        Assert.Equal(41, lpr.PlateId)
        Assert.Equal("AB-123", lpr.Plate)
        Assert.Equal("CA", lpr.PlateCountryState)
        Assert.Equal("Ann", lpr.OwnerFirstName)
        Assert.Equal(2, lpr.PlateTypeCode)
        Assert.Equal("Passenger", lpr.PlateTypeDescription)
        Assert.Equal("White", lpr.PlateColor)
        Assert.Equal(87, lpr.ConfidenceLevel)
        Assert.Equal(CameraWithRights, lpr.CameraId)
    End Sub

    <Fact>
    Public Sub LPREventOfUnknownPlateKeepsTheReadText()
        Dim item As New ServerEventItem(ServerEventItem.EventType.LPREvent) With {
            .iData1 = Server, .iData2 = CameraWithRights, .strData1 = "XY-987|NV", .strData2 = "x|Truck", .strData3 = "Blue"}

        Dim lpr = DirectCast(PassServerEvent(item).ServerEventInfo, LPREvent)

        Assert.False(lpr.IsKnownPlate)
        Assert.Equal("XY-987", lpr.Plate)
        Assert.Equal("NV", lpr.PlateCountryState)
        Assert.Equal(0, lpr.PlateTypeCode)
    End Sub

    <Fact>
    Public Sub AccessControlEventReachesListeners()
        Dim item As New ServerEventItem(ServerEventItem.EventType.ACSReaderEvents) With {
            .iData1 = CameraWithRights, .iData2 = Server,
            .strData1 = "77|Door forced", .strData2 = "1024|Front door", .strData3 = "Opened without badge"}

        Dim acs = DirectCast(PassServerEvent(item).ServerEventInfo, AccessControlEvent)

        Assert.Equal("77", acs.EventId)
        Assert.Equal("Door forced", acs.EventName)
        Assert.Equal("1024", acs.CustomerID)
        Assert.Equal("Front door", acs.DoorOrDevice)
        Assert.Equal("Opened without badge", acs.Detail)
        Assert.Equal(ServerEventItem.EventType.ACSReaderEvents, acs.AlarmItemType)
        Assert.Equal(CStr(CameraWithRights), acs.CameraId)
        Assert.Equal(CLng(Server), acs.ServerId)
    End Sub

    <Fact>
    Public Sub EventOfCameraWithoutRightsIsNotPassedOn()
        Dim item As New ServerEventItem(ServerEventItem.EventType.HWOutput) With {
            .iData1 = CameraWithoutRights, .iData2 = Server, .strData1 = "77|Door forced", .strData2 = "1024|Front door"}

        Assert.Null(PassServerEvent(item, 1000))
    End Sub

    <Fact>
    Public Sub VCAEventIsPassedOnOnlyForVCADetections()
        Dim vca As New ServerEventItem(ServerEventItem.EventType.ClientSideAlarmEvent) With {
            .ServerUniqueID = 5001, .iData1 = CameraWithRights, .strData2 = "VCA detected,Line crossing,1,2"}
        Dim other As New ServerEventItem(ServerEventItem.EventType.ClientSideAlarmEvent) With {
            .iData1 = CameraWithRights, .strData2 = "Disk full,1,2,3"}

        Dim received = DirectCast(PassServerEvent(vca).ServerEventInfo, VCAEvent)

        Assert.Equal(5001, received.ServerID)
        Assert.Equal(CStr(CameraWithRights), received.CameraID)
        Assert.Equal("VCA detected,Line crossing,1,2", received.Metadata)
        Assert.Null(PassServerEvent(other, 1000))
    End Sub

End Class
