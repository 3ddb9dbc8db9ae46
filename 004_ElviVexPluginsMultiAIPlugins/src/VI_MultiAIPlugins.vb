' Acts as a client plugin that adds an admin setup menu entry and two workspaces, then receives
' subscribed server events and passes each through a type switch, a camera permission check and a
' converter before posting the result to the event monitor agent on the UI thread. Face watchlist
' changes raised by the recording workspace are relayed through this class's own event to the
' event monitor workspace. Shortcuts must be read before RecordedVideoActions, because the
' playback action is built from the workspace fields that GetWorkspaceDefinitions assigns.
' IsPlaybackFromPlugin is a shared one-shot flag that RecordedVideoActions reads and then clears.
Imports System.Windows.Automation.Provider
Imports System.Xml
Imports ElviVex.PluginSDK
Imports Elvivex.lib
Imports System.IO
Imports ElviVex.Core
Public Class VI_MultiAIPlugins
    Inherits ClientPlugin

    ''' <summary>
    ''' Alarm names that HandleServerEvent drops from the event window; they are matched with
    ''' case-sensitive Equals, so a name that differs only in case still gets through.
    ''' </summary>
    Const AIServerSystemError = "AI server system error"
    Const AIServerMaxDiskSpace = "AI server reach the max disk space"
    Const AIServerDataLimit = "AI server exceed the receiving data limit"
    ''' <summary>
    ''' Shared across all instances; while it is True, the next read of RecordedVideoActions returns
    ''' the full-screen playback action and resets it to False.
    ''' </summary>
    Public Shared IsPlaybackFromPlugin = False
    ''' <summary>
    ''' Shared, yet assigned only in the constructor, so AIPluginID holds no assigned ID until an
    ''' instance has been created.
    ''' </summary>
    Private Shared _PluginID As Guid

    Public Event OnFaceWatchlistDataChanged(matchingListId$, serverName$)
    ''' <summary>
    ''' Captured when the instance is created, so the plugin must be constructed on a thread with a
    ''' synchronization context (the UI thread); FromCurrentSynchronizationContext throws otherwise.
    ''' Every Send method schedules its notification on this scheduler.
    ''' </summary>
    Dim _UIContext As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()

    Public Sub New()
        _PluginID = New Guid("9e0da241-1a3f-4d45-887e-8f445e2b7109")
    End Sub

    ''' <summary>
    ''' Shared accessor, so other code can read the ID without holding the plugin instance.
    ''' </summary>
    Public Shared ReadOnly Property AIPluginID As Guid
        Get
            Return _PluginID
        End Get
    End Property

    Public Overrides ReadOnly Property PluginID As System.Guid
        Get
            Return _PluginID
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Multi AI Plugins"
        End Get
    End Property

    Public Overrides ReadOnly Property Version As String
        Get
            Return GetType(VI_MultiAIPlugins).Assembly.GetName().Version.ToString()
        End Get
    End Property

    ' Plugin Menu items
    Public Overrides ReadOnly Property MenuItems As System.Collections.Generic.List(Of PluginSDK.IPluginMenuItem)
        Get
            Return GetMenuItem()
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list holding the single administration root item on each call, so every read of
    ''' MenuItems gives a new menu item object.
    ''' </summary>
    Private Function GetMenuItem() As List(Of PluginSDK.IPluginMenuItem)
        Dim lPluginMenuItems As New List(Of PluginSDK.IPluginMenuItem)
        If lPluginMenuItems.Count > 0 Then Return lPluginMenuItems
        Dim mnuPluginAdminRoot = New PluginSDK.PluginMenuItem(Elvivex.LIB.VI.GetUniqueIntID(), My.Resources.AdminSetupTitle, PluginSDK.PluginMenuType.Administration, Nothing, 0)
        ' WeakEventManager holds the plugin only weakly as the listener, so the menu item's Click
        ' subscription does not by itself keep the plugin alive.
        System.Windows.WeakEventManager(Of System.Windows.Controls.MenuItem, System.Windows.RoutedEventArgs).AddHandler(mnuPluginAdminRoot, "Click", AddressOf PluginAdminSetup_Click)
        lPluginMenuItems.Add(mnuPluginAdminRoot)

        Return lPluginMenuItems
    End Function

    ''' <summary>
    ''' ShowDialog is modal, so this click handler does not return until the admin window closes.
    ''' </summary>
    Private Sub PluginAdminSetup_Click(sender As Object, e As EventArgs)
        Dim adminSetupWindow As New AdminSetupControl()
        adminSetupWindow.ShowDialog()
    End Sub

    'Plugin Workspaces Windows
    Public Overrides ReadOnly Property Shortcuts As System.Collections.Generic.List(Of PluginSDK.IPluginShortcut)
        Get
            Return GetWorkspaceDefinitions()
        End Get
    End Property

    ''' <summary>
    ''' Makes sure the log folder exists and prunes expired logs on every read of Shortcuts, before
    ''' the cache check. The workspaces are created only on the first call because the Static list
    ''' is kept per instance; later calls return the same two objects.
    ''' </summary>
    Private Function GetWorkspaceDefinitions() As List(Of PluginSDK.IPluginShortcut)
        If Not Directory.Exists("C:\Temp\Logs\AIPlugins") Then
            Directory.CreateDirectory("C:\Temp\Logs\AIPlugins")
        End If
        DeleteTempLogFile()
        Static lWorkspacesList As New List(Of IPluginShortcut)
        If lWorkspacesList.Count > 0 Then Return lWorkspacesList

        _PluginEventMonitorWorkspace = New PluginEventMonitorWorkspace()
        lWorkspacesList.Add(_PluginEventMonitorWorkspace)

        _PluginRecordingWorkspace = New PluginRecordingWorkspace
        ' Relay chain: recording workspace event, then FaceWatchlistDataChanged, then this class's
        ' OnFaceWatchlistDataChanged, then the event monitor workspace's handler. The Static cache
        ' makes sure these handlers are attached only once.
        AddHandler _PluginRecordingWorkspace.OnFaceWatchlistDataChanged, AddressOf FaceWatchlistDataChanged
        AddHandler Me.OnFaceWatchlistDataChanged, AddressOf _PluginEventMonitorWorkspace.FaceWatchlistDataChanged
        lWorkspacesList.Add(_PluginRecordingWorkspace)

        Return lWorkspacesList
    End Function

    Private _PluginRecordingWorkspace As PluginRecordingWorkspace
    Private _PluginEventMonitorWorkspace As PluginEventMonitorWorkspace

    ''' <summary>
    ''' Routes each subscribed event type to its converter. The camera ID is read from iData1 for
    ''' access control and VCA events but from iData2 for LPR events, and either playback or live
    ''' permission on that camera is enough. Any exception is logged and the event is dropped.
    ''' </summary>
    Public Overrides Sub HandleServerEvent(seiEx As Elvivex.LIB.ServerEventItemExtended)

        Try
            Dim event_type = seiEx.ServerItem.GetEvent()

            Select Case event_type
                ' Hardware output and ACS reader events both take the access control path.
                Case Elvivex.LIB.ServerEventItem.EventType.HWOutput, Elvivex.LIB.ServerEventItem.EventType.ACSReaderEvents
                    Dim cameraId As Integer = seiEx.ServerItem.iData1
                    If Utilities.HasPlaybackPermission(cameraId) OrElse Utilities.HasLivePermission(cameraId) Then
                        Dim acsEvent = ConvertServerItemToAccessControlEvent(seiEx)
                        SendAccessControlEventToWindow(acsEvent)
                    End If
                Case Elvivex.LIB.ServerEventItem.EventType.AlarmReceived
                    ' The alarm XML arrives in strData1; ExtractAlarmEvent returns Nothing on any
                    ' parse failure, and such alarms are skipped.
                    Dim alarmEvent = ExtractAlarmEvent(seiEx.ServerItem.strData1)
                    If alarmEvent Is Nothing Then Exit Select
                    If alarmEvent.AlertName.Equals(AIServerSystemError) OrElse alarmEvent.AlertName.Equals(AIServerMaxDiskSpace) OrElse alarmEvent.AlertName.Equals(AIServerDataLimit) Then Exit Select

                    'send to Event windows
                    SendToEventWindow(alarmEvent)
                Case Elvivex.LIB.ServerEventItem.EventType.LPREvent
                    Dim cameraId As Integer = seiEx.ServerItem.iData2
                    If Utilities.HasPlaybackPermission(cameraId) OrElse Utilities.HasLivePermission(cameraId) Then
                        Dim newLPREvent = ConvertServerItemToLPREvent(seiEx)
                        SendLPREventToWindow(newLPREvent)
                    End If
                Case Elvivex.LIB.ServerEventItem.EventType.ClientSideAlarmEvent
                    ' Only client-side alarms whose first comma-separated field contains "VCA
                    ' detected" are forwarded. For example, "VCA detected,zone" passes, while
                    ' "Motion,VCA detected" is dropped because only values(0) is checked.
                    Dim xmlString = seiEx.ServerItem.strData2   'System Error VCA event
                    If String.IsNullOrEmpty(xmlString) Then
                        Exit Select
                    End If
                    Dim values As String() = xmlString.Split(New Char() {","c})
                    If values.Count <= 0 OrElse Not values(0).Contains("VCA detected") Then
                        Exit Select
                    End If
                    Dim cameraId As Integer = seiEx.ServerItem.iData1
                    If Utilities.HasPlaybackPermission(cameraId) OrElse Utilities.HasLivePermission(cameraId) Then
                        Dim vcaEvent = ConvertServerItemToVCAEvent(seiEx)
                        SendVCAEventToWindow(vcaEvent)
                    End If

            End Select
        Catch ex As Exception
            ' Only the message is logged here, not the stack trace, unlike the converters.
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ' for Evnt Monitor
    Private Sub SendToEventWindow(newEvent As AlarmEvent)
        ' A Nothing event (failed conversion) is skipped. The notification is queued on the UI
        ' scheduler and not awaited, so HandleServerEvent returns at once and an exception inside
        ' the task is not caught by its Try block.
        If newEvent IsNot Nothing Then
            Task.Factory.StartNew(Sub()
                                      EventMonitorAgent.GetInstance.NotifyEvent(newEvent)
                                  End Sub, Nothing, Threading.CancellationToken.None, TaskCreationOptions.None, _UIContext)
        End If
    End Sub

    ''' <summary>
    ''' Same UI-thread hand-off as SendToEventWindow, for access control events.
    ''' </summary>
    Private Sub SendAccessControlEventToWindow(newEvent As AccessControlEvent)
        If newEvent IsNot Nothing Then
            Task.Factory.StartNew(Sub()
                                      EventMonitorAgent.GetInstance.NotifyAccessControlEvent(newEvent)
                                  End Sub, Nothing, Threading.CancellationToken.None, TaskCreationOptions.None, _UIContext)
        End If
    End Sub

    ''' <summary>
    ''' Same UI-thread hand-off, for VCA events.
    ''' </summary>
    Private Sub SendVCAEventToWindow(newEvent As VCAEvent)
        If newEvent IsNot Nothing Then
            Task.Factory.StartNew(Sub()
                                      EventMonitorAgent.GetInstance.NotifyVCAEvent(newEvent)
                                  End Sub, Nothing, Threading.CancellationToken.None, TaskCreationOptions.None, _UIContext)
        End If
    End Sub

    ''' <summary>
    ''' Same UI-thread hand-off, for LPR events.
    ''' </summary>
    Private Sub SendLPREventToWindow(newEvent As Elvivex.LIB.LPREvent)
        If newEvent IsNot Nothing Then
            Task.Factory.StartNew(Sub()
                                      EventMonitorAgent.GetInstance.NotifyLPREvent(newEvent)
                                  End Sub, Nothing, Threading.CancellationToken.None, TaskCreationOptions.None, _UIContext)
        End If
    End Sub

    ''' <summary>
    ''' Any failure, such as ServerUniqueID not converting with CInt, is logged with its full text
    ''' and turns the result into Nothing. The camera name is filled in only when the camera lookup
    ''' finds the ID, and the raw strData2 text is kept as Metadata.
    ''' </summary>
    Private Function ConvertServerItemToVCAEvent(seiEx As Elvivex.LIB.ServerEventItemExtended) As VCAEvent
        Dim vcaEvent As VCAEvent = Nothing
        Try
            Dim alarmRef As Integer = CInt(seiEx.ServerItem.ServerUniqueID)
            Dim cameraId = seiEx.ServerItem.iData1
            Dim iData2Value As Integer = seiEx.ServerItem.iData2
            Dim cam = Utilities.GetCameraByID(cameraId)
            Dim alarm_start_date_as_string = seiEx.ServerItem.strData1
            Dim xmlString = seiEx.ServerItem.strData2

            vcaEvent = New VCAEvent()
            With vcaEvent
                .EventTime = seiEx.TimeCreated
                .ServerID = alarmRef
                .CameraID = cameraId
                If cam IsNot Nothing Then
                    .CameraName = cam.CameraName
                End If
                .Metadata = xmlString
            End With
        Catch ex As Exception
            Utilities.WriteLogException(ex.ToString(), System.Reflection.MethodBase.GetCurrentMethod().Name)
            vcaEvent = Nothing
        End Try

        Return vcaEvent
    End Function

    ''' <summary>
    ''' Has no Try block of its own, so a parse failure in AccessControlEventData goes up to
    ''' HandleServerEvent's handler and the event is dropped. Here ServerId comes from iData2 and
    ''' CameraId from iData1, the reverse of the LPR mapping.
    ''' </summary>
    Private Function ConvertServerItemToAccessControlEvent(seiEx As Elvivex.LIB.ServerEventItemExtended) As AccessControlEvent
        Dim acsEvent As New AccessControlEvent()
        Dim acr_event As Elvivex.LIB.AccessControlEventData = New Elvivex.LIB.AccessControlEventData(seiEx.ServerItem.strData1, seiEx.ServerItem.strData2, seiEx.ServerItem.strData3)

        acsEvent.EventTime = seiEx.TimeCreated()
        acsEvent.EventId = acr_event.EventId
        acsEvent.EventName = acr_event.EventName
        acsEvent.ServerId = seiEx.ServerItem.iData2
        acsEvent.CameraId = seiEx.ServerItem.iData1
        acsEvent.AlarmItemType = seiEx.ServerItem.GetEvent()
        acsEvent.CustomerID = acr_event.UserId
        acsEvent.DoorOrDevice = acr_event.DoorName
        acsEvent.Detail = acr_event.EventMessage

        Return acsEvent
    End Function

    ''' <summary>
    ''' Reads three pipe-separated fields: strData1 holds the plate text then the state, strData2
    ''' the type code then the description, and strData3 the colour first. A field that is too short
    ''' raises IndexOutOfRangeException, which is logged and gives Nothing. For example, strData2
    ''' "3|Private" sets PlateTypeCode 3 and PlateTypeDescription "Private".
    ''' </summary>
    Private Function ConvertServerItemToLPREvent(seiEx As Elvivex.LIB.ServerEventItemExtended) As Elvivex.LIB.LPREvent
        Dim lprEvent As Elvivex.LIB.LPREvent = Nothing
        Try

            Dim plate As String
            Dim serverId = seiEx.ServerItem.iData1
            Dim cam_id = seiEx.ServerItem.iData2
            Dim cam = Utilities.GetCameraByID(cam_id)
            Dim server_plateinfo = seiEx.ServerItem.strData1
            Dim server_platetype = seiEx.ServerItem.strData2
            Dim server_platecolour = seiEx.ServerItem.strData3

            Dim plateinfo_array As String() = server_plateinfo.Split(New Char() {"|"c})
            Dim platetype_array As String() = server_platetype.Split(New Char() {"|"c})
            Dim platecolour_array As String() = server_platecolour.Split(New Char() {"|"c})

            plate = LPR_Functions.GetLicensePlateFromUnicodeInText(plateinfo_array(0).ToString())
            ' Matches the decoded plate against the server's stored plates without regard to case;
            ' when the store has duplicates, the first match wins. A stored plate with a null
            ' LicensePlate would throw and give Nothing for the whole event.
            Dim aPlate As LPRPlate = PluginSDK.ClientPlugin.GetDataStore.GetLPRPlates(serverId).FirstOrDefault(Function(v) v.LicensePlate.ToLower() = plate.ToLower())

            lprEvent = New Elvivex.LIB.LPREvent(seiEx.ServerItem.EventID(), seiEx.TimeCreated)
            With lprEvent
                .ServerId = serverId
                .CameraId = cam_id
                If cam IsNot Nothing Then
                    .CameraName = cam.CameraName
                End If
                ' A non-numeric code leaves PlateTypeCode at its default, but the description at
                ' index 1 is still required.
                If IsNumeric(platetype_array(0)) Then
                    .PlateTypeCode = CInt(platetype_array(0))
                End If

                .PlateTypeDescription = platetype_array(1).ToString()
                .PlateColor = platecolour_array(0).ToString
                .ConfidenceLevel = seiEx.ServerItem.iData3

                ' For a known plate, the stored record's text and vehicle and owner details
                ' replace the decoded values; for an unknown plate, the decoded text and the
                ' second strData1 field are used.
                If aPlate IsNot Nothing Then
                    .IsKnownPlate = True
                    .PlateId = aPlate.Id
                    .Plate = aPlate.LicensePlate
                    .PlateCountryState = aPlate.LicensePlateState
                    .VehicleYear = aPlate.VehicleYear
                    .VehicleMake = aPlate.VehicleMake
                    .VehicleModel = aPlate.VehicleModel
                    .VehicleColor = aPlate.VehicleColor
                    .OwnerFirstName = aPlate.FirstName
                    .OwnerLastName = aPlate.LastName
                    .OwnerImage = aPlate.OwnerImage
                    .ThreatLevel = aPlate.ThreatLevel
                Else
                    .IsKnownPlate = False
                    .Plate = plate
                    .PlateCountryState = plateinfo_array(1)
                End If
            End With
        Catch ex As Exception
            Utilities.WriteLogException(ex.ToString(), System.Reflection.MethodBase.GetCurrentMethod().Name)
            lprEvent = Nothing
        End Try

        Return lprEvent
    End Function

    ''' <summary>
    ''' Expects an &lt;Alarm&gt; root element. CameraID is required because CInt of an empty string
    ''' throws, which makes the whole result Nothing; missing text elements become empty strings. If
    ''' EventTime is absent or empty, EventTime keeps its default value.
    ''' </summary>
    Private Function ExtractAlarmEvent(xmlString As String) As AlarmEvent
        Try
            Dim document As XmlDocument = New XmlDocument()
            document.LoadXml(xmlString)

            ' The absolute path finds a node only when the document element is named Alarm;
            ' otherwise root is Nothing, the first GetXMLNodeValue call throws, and Nothing is
            ' returned.
            Dim root As XmlNode = document.DocumentElement.SelectSingleNode("/Alarm")
            Dim alarm As AlarmEvent = New AlarmEvent()

            Dim strServerTime = GetXMLNodeValue(root, "EventTime")

            If Not String.IsNullOrEmpty(strServerTime) Then

                Dim dt As DateTime
                ' The formats are tried in order and the first match wins; they cover one, two or
                ' three fractional digits with a trailing Z, one or two without it, and whole
                ' seconds with Z. AssumeUniversal treats the text as UTC and returns it converted
                ' to local time, which is why ConvertLocalToServerTime is applied next.
                If (DateTime.TryParseExact(strServerTime, "yyyy-MM-ddTHH:mm:ss.ffZ", Nothing, Globalization.DateTimeStyles.AssumeUniversal, dt) OrElse DateTime.TryParseExact(strServerTime, "yyyy-MM-ddTHH:mm:ss.fZ", Nothing, Globalization.DateTimeStyles.AssumeUniversal, dt) OrElse DateTime.TryParseExact(strServerTime, "yyyy-MM-ddTHH:mm:ssZ", Nothing, Globalization.DateTimeStyles.AssumeUniversal, dt) OrElse DateTime.TryParseExact(strServerTime, "yyyy-MM-ddTHH:mm:ss.f", Nothing, Globalization.DateTimeStyles.AssumeUniversal, dt) OrElse DateTime.TryParseExact(strServerTime, "yyyy-MM-ddTHH:mm:ss.ff", Nothing, Globalization.DateTimeStyles.AssumeUniversal, dt) OrElse DateTime.TryParseExact(strServerTime, "yyyy-MM-ddTHH:mm:ss.fffZ", Nothing, Globalization.DateTimeStyles.AssumeUniversal, dt)) Then
                    alarm.EventTime = Utilities.ConvertLocalToServerTime(dt)
                Else
                    ' A time in none of these formats falls back to the current local time instead
                    ' of failing the alarm.
                    alarm.EventTime = Utilities.ConvertLocalToServerTime(DateTime.Now)
                End If
            End If

            alarm.CameraID = CInt(GetXMLNodeValue(root, "CameraID"))
            alarm.AlertName = GetXMLNodeValue(root, "AlertName")
            alarm.Image1Name = GetXMLNodeValue(root, "Image1Name")
            alarm.Image1Data = GetXMLNodeValue(root, "Image1Data")
            alarm.Image2Name = GetXMLNodeValue(root, "Image2Name")
            alarm.Image2Data = GetXMLNodeValue(root, "Image2Data")
            alarm.Category = GetXMLNodeValue(root, "Category")
            alarm.Area = GetXMLNodeValue(root, "Area")
            alarm.Other1 = GetXMLNodeValue(root, "Other1")
            alarm.Other2 = GetXMLNodeValue(root, "Other2")
            Return alarm
        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the InnerText of the first match for nodeName relative to root, or an empty string
    ''' when there is none. Callers therefore never get Nothing, only "" for a missing element.
    ''' </summary>
    Private Function GetXMLNodeValue(root As XmlNode, nodeName$) As String

        Dim childNode As XmlNode = root.SelectSingleNode(nodeName)
        If childNode IsNot Nothing Then
            Return childNode.InnerText
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes top-level files named logs_*.log or logs_*.txt whose creation time is earlier than N
    ''' days ago, where N comes from the log config. For example, with N = 7, a file created 8 days
    ''' ago is removed. The first failure, such as a locked file, ends the loop, so later files stay
    ''' until the next call.
    ''' </summary>
    Private Sub DeleteTempLogFile()
        Try
            Dim intExpiredLogs% = Utilities.GetExpiredLogConfig()
            Dim di As New IO.DirectoryInfo("C:\Temp\Logs\AIPlugins")
            Dim aryFi As IO.FileInfo() = Nothing
            Dim iExpiredDate = DateTime.Now.AddDays(-1 * intExpiredLogs)

            If di IsNot Nothing Then
                aryFi = di.GetFiles()
                Dim fi As IO.FileInfo
                For Each fi In aryFi
                    If fi.Name.StartsWith("logs_") AndAlso (fi.Name.EndsWith(".log") OrElse fi.Name.EndsWith(".txt")) Then
                        If fi.CreationTime < iExpiredDate Then
                            fi.Delete()
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Built once per instance; the five types match the five case labels in HandleServerEvent, so
    ''' a type added here needs a matching case there to have any effect.
    ''' </summary>
    Public Overrides ReadOnly Property SubscribedEventTypes() As List(Of Elvivex.LIB.ServerEventItem.EventType)
        Get
            Static lEvents As New List(Of Elvivex.LIB.ServerEventItem.EventType)
            If lEvents.Count > 0 Then Return lEvents

            lEvents.Add(Elvivex.LIB.ServerEventItem.EventType.AlarmReceived)
            lEvents.Add(Elvivex.LIB.ServerEventItem.EventType.LPREvent)
            lEvents.Add(Elvivex.LIB.ServerEventItem.EventType.ClientSideAlarmEvent)
            lEvents.Add(Elvivex.LIB.ServerEventItem.EventType.HWOutput)
            lEvents.Add(Elvivex.LIB.ServerEventItem.EventType.ACSReaderEvents)
            Return lEvents
        End Get
    End Property

    ''' <summary>
    ''' Returns the full-screen playback action only when the flag is set, and clears the flag so
    ''' the next read returns an empty list. The workspace fields stay Nothing until Shortcuts has
    ''' been read.
    ''' </summary>
    Public Overrides ReadOnly Property RecordedVideoActions() As List(Of PluginSDK.IVideoAction)
        Get
            If Not IsPlaybackFromPlugin Then Return New List(Of PluginSDK.IVideoAction)
            Dim action As PluginSDK.IVideoAction = New PlaybackFullScreenAction(_PluginRecordingWorkspace, _PluginEventMonitorWorkspace)
            Dim playbackActions As List(Of PluginSDK.IVideoAction) = New List(Of PluginSDK.IVideoAction)
            playbackActions.Add(action)

            IsPlaybackFromPlugin = False
            Return playbackActions
        End Get
    End Property

    ''' <summary>
    ''' Handler for the recording workspace's event; re-raising it passes the change on to every
    ''' subscriber of this plugin's event, including the event monitor workspace.
    ''' </summary>
    Public Sub FaceWatchlistDataChanged(matchingListId As String, serverName As String)
        RaiseEvent OnFaceWatchlistDataChanged(matchingListId, serverName)
    End Sub

End Class

''' <summary>
''' Gives access to the panel that hosts a live camera element and accepts the live video control,
''' typed as Object.
''' </summary>
Public Interface ICameraLiveControl
    Function GetElementUserControl() As System.Windows.Controls.Panel
    Sub SetLiveVideoControl(ByVal liveVideoControl As Object)
End Interface

''' <summary>
''' Gives access to the panel that hosts a playback element.
''' </summary>
Public Interface IPlayBackControl
    Function GetElementUserControl() As System.Windows.Controls.Panel
End Interface

''' <summary>
''' Holds one bitmap for a camera capacity image, marked Serializable.
''' </summary>
<Serializable()>
Public Class CameraCapacityImage
    Public Property ImageSource As Windows.Media.Imaging.BitmapImage
End Class
