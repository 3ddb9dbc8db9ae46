' Supplies the Event Monitor view model's tab, filter and detail helpers. It builds one live-tab
' alarm model per server section, deep-copies those into separate past-tab models, sends filter
' border and reset changes to whichever tab is asked for, and shows an alert that hides itself
' after five seconds. GetAIServerInformation drives setup on the UI dispatcher: it requests
' servers, clones the camera list for the live tab, then calls InitializeControlLiveEventTab
' before InitializeControlPastEventTab, because the past models are copies of the live ones. Most
' helpers read SelectedTab to pick the live or past model and treat a model that is Nothing as an
' absent section. The ByRef getters copy one view-model value into the caller's variable, and most
' methods log exceptions instead of throwing.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.MultiAIPlugins.FaceMatching.Common
Imports System.Windows.Forms

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

#Region "Private Methods"
    ' Export Video Player VIPlayback SVI/WSVI
    Private Sub ExportVIPlaybackVideoPlayer(cameras As List(Of Integer), startTime As DateTime, endTime As DateTime)
        ' This only raises the export event with the given cameras and time range; the export
        ' itself is done by handlers of OnHandleExportVideoClip. With no handler
        ' attached, RaiseEvent does nothing.
        RaiseEvent OnHandleExportVideoClip(cameras, startTime, endTime)
    End Sub

#Region "Validate"
    ' Get detail people alarm item when user selected
    Private Sub GetDetailPeopleAlarmItem(ByRef peopleDetailAlarmItem As PeopleAlarmEventItem, matchingListId As String)
        ' The caller's variable is overwritten with whatever the lookup returns for
        ' matchingListId. No check is made here, so its earlier value is always replaced.
        peopleDetailAlarmItem = GetDetailPeopleAlarmByMatchingListID(matchingListId)
    End Sub
    ' Get detail vehicle alarm item when user selected
    Private Sub GetDetailVehicleAlarmItem(ByRef vehicleDetailAlarmItem As VehicleAlarmEventItem, matchingListId As String)
        ' This follows the same pattern as the people lookup: the caller's vehicle variable is
        ' overwritten with the result of GetDetailVehicleAlarmByMatchingListID.
        vehicleDetailAlarmItem = GetDetailVehicleAlarmByMatchingListID(matchingListId)
    End Sub
    ' Get object Selected tab Face control
    Private Sub GetDetailFaceAlarmItem(ByRef detailFaceAlarmItem As SectionFaceGetResponseItem, matchingListId As String)
        ' Each registered face's matching_list_id is compared with matchingListId. Any
        ' exception in the query is logged and leaves detailFaceAlarmItem unchanged.
        Try
            ' When DetailFaceAlamList is Nothing, the caller's value is kept as it was. A list
            ' that has no match behaves differently, because it resets the value to Nothing.
            If DetailFaceAlamList IsNot Nothing Then
                ' FirstOrDefault takes the first face in list order whose id matches, or Nothing
                ' when none does. An empty list therefore clears the caller's item.
                detailFaceAlarmItem = (From selectedAlarm As SectionFaceGetResponseItem In DetailFaceAlamList Where selectedAlarm.matching_list_id.Equals(matchingListId)).FirstOrDefault()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ' Get Camera Watchlist
    Private Sub GetCameraPeopleWatchlist(ByRef cameraPeopleWatchlist As CameraSearchViewModel)
        ' The live tab reads the deep copy in CameraServerItemLiveModel and the past tab reads the
        ' original CameraServerItem, so each tab keeps its own camera selection. Any other
        ' SelectedTab value leaves the caller's variable untouched.
        Select Case SelectedTab
            Case CInt(EventMonitorTabSelected.LiveEventTab)
                cameraPeopleWatchlist = Me.CameraServerItemLiveModel
            Case CInt(EventMonitorTabSelected.PastEventTab)
                cameraPeopleWatchlist = Me.CameraServerItem
        End Select
    End Sub

    ' Valid searching past event finished
    Private Sub ValidSearchingLatestAlarm(ByRef IsSearchingLatest As Boolean)
        ' The caller receives a snapshot of whether the live tab is still loading data. It does
        ' not stay linked to later changes of that flag.
        IsSearchingLatest = IsLoadingDataLiveEventTab
    End Sub
    ' Get camera informations
    Private Sub GetCameraByCameraID(ByRef aiCameraInfo As AICameraInfo, cameraId As String)
        ' The string id is converted by ConvertToCameraInfo, and the result replaces the caller's
        ' aiCameraInfo even if it differs from what was passed in.
        aiCameraInfo = ConvertToCameraInfo(cameraId)
    End Sub
    ' Get Camera Id
    Private Sub GetCameraID(ByRef aiCameraId As Integer, cameraId As String)
        ' ConvertToCameraId turns the string id into the integer id that is written back to the
        ' caller.
        aiCameraId = ConvertToCameraId(cameraId)
    End Sub
    ' Check permission current license/user(user login)
    Private Sub ValidPermissionWatchlist(ByRef permissionFaceWatchlist As Boolean, ByRef permissionPeopleWatchlist As Boolean, ByRef permissionVehicleWatchlist As Boolean)
        ' All three flags are overwritten together, one for each watchlist kind, from the view
        ' model's current permission properties.
        permissionFaceWatchlist = HasFacewatchlistPermission
        permissionPeopleWatchlist = HasPeoplewatchlistPermission
        permissionVehicleWatchlist = HasVehiclewatchlistPermission
    End Sub
#End Region

#Region "PopupMessages"
    ' Display popup alert for user after Adding/edit watchlist
    Private Sub DisplayAlertWorkspace(ByVal isSuccessfully As Boolean, ByVal message As String)
        ' This always opens the popup and always starts a fresh five-second timer through
        ' SettingAlertWorkspace, which then hides the popup again unless another alert comes
        ' first.
        SettingAlertWorkspace(isSuccessfully, True, message)
    End Sub
    ' Refresh filter control after adding/watchlist successfully
    Private Sub RefreshFilterControl(filterSystemType As SystemType)
        ' Only the event is raised here, carrying the section type. Handlers perform the actual
        ' refresh, and if none is attached nothing happens.
        RaiseEvent OnHandleRefreshBorderBrushColor(filterSystemType)
    End Sub
#End Region

#Region "Selected Tab"
    ' System type current selected tab
    Private Sub GetFaceControlTabSelected(ByRef faceAlarmTab As Integer)
        ' Only the selected tab's face model is read. If that model is Nothing, or if SelectedTab
        ' matches neither tab, faceAlarmTab keeps the value the caller passed in, such as the -1
        ' set by GetAlarmEventList.
        Select Case SelectedTab
            Case CInt(EventMonitorTabSelected.LiveEventTab)
                If FaceLiveEventModel IsNot Nothing Then
                    faceAlarmTab = FaceLiveEventModel.SelectedFaceAlarmTab
                End If
            Case CInt(EventMonitorTabSelected.PastEventTab)
                If FacePastEventModel IsNot Nothing Then
                    faceAlarmTab = FacePastEventModel.SelectedFaceAlarmTab
                End If
        End Select
    End Sub
    ' Get alarm event list
    Private Sub GetAlarmEventList(alarmType As SystemType, ByRef alarmEventList As List(Of AlarmEventItem))
        ' Fills alarmEventList with the live-tab events for one section. Most sections replace the
        ' reference with a new list from ToList, so the caller's original list object ends up
        ' emptied, not refilled. The face watchlist path instead appends to the same cleared list.
        Try
            If alarmEventList IsNot Nothing Then
                alarmEventList.Clear()
            End If
            ' An alarmType with no case here, or a section whose live model is Nothing, leaves the
            ' caller with the cleared list. If the caller passed Nothing, the result stays
            ' Nothing, except on the face watchlist path, which creates a new list.
            Select Case alarmType
                ' Face Alarm Event
                Case SystemType.Face
                    If FaceLiveEventModel IsNot Nothing Then
                        ' The value stays -1 when the selected tab's face model is Nothing,
                        ' because GetFaceControlTabSelected then does not overwrite it.
                        Dim faceAlarmTab As Integer = -1
                        ' The tab index comes from the live or the past face model depending on
                        ' SelectedTab. The events below, however, are always read from
                        ' FaceLiveEventModel.
                        GetFaceControlTabSelected(faceAlarmTab)
                        Select Case faceAlarmTab
                            Case CInt(SectionFaceAlarmTab.WatchlistAlarmTab)
                                If alarmEventList Is Nothing Then
                                    alarmEventList = New List(Of AlarmEventItem)()
                                End If
                                ' The watchlist tab produces exactly one entry, the live model's
                                ' WatchlistItem. For example, a list that held three items is
                                ' cleared and then holds only this one.
                                alarmEventList.Add(FaceLiveEventModel.WatchlistItem)
                            Case CInt(SectionFaceAlarmTab.GeneralAlarmTab)
                                ' ToList builds a separate list, so items the caller later adds or
                                ' removes do not change the model's AlarmEventList.
                                alarmEventList = FaceLiveEventModel.AlarmEventList.ToList()
                        End Select
                    End If
                ' People Alarm Event 
                Case SystemType.People
                    If PeopleLiveEventModel IsNot Nothing Then
                        alarmEventList = PeopleLiveEventModel.AlarmEventList.ToList()
                    End If
                ' AI VMD Alarm Event
                Case SystemType.Aivmd
                    If AIVMDLiveEventModel IsNot Nothing Then
                        alarmEventList = AIVMDLiveEventModel.AlarmEventList.ToList()
                    End If
                ' Sound Alarm Event
                Case SystemType.Sound
                    If SoundLiveEventModel IsNot Nothing Then
                        alarmEventList = SoundLiveEventModel.AlarmEventList.ToList()
                    End If
                ' PeopleCount events are taken from the occupancy model.
                Case SystemType.PeopleCount
                    If OccupancyLiveEventModel IsNot Nothing Then
                        alarmEventList = OccupancyLiveEventModel.AlarmEventList.ToList()
                    End If
                Case SystemType.Other
                    If OtherLiveEventModel IsNot Nothing Then
                        alarmEventList = OtherLiveEventModel.AlarmEventList.ToList()
                    End If
                Case SystemType.Vehicle
                    If VehicleLiveEventModel IsNot Nothing Then
                        alarmEventList = VehicleLiveEventModel.AlarmEventList.ToList()
                    End If
                Case SystemType.Anomaly
                    If AnomalyLiveEventModel IsNot Nothing Then
                        alarmEventList = AnomalyLiveEventModel.AlarmEventList.ToList()
                    End If
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

#Region "AWorkspace"
    ' Setting Display Alert
    Private Sub SettingAlertWorkspace(isAlertSuccess As Boolean, isOpenAlert As Boolean, message As String, Optional IsStopShowAlert As Boolean = False)
        ' Sets the popup's text, visibility and success state, then manages the auto-hide timer.
        ' Normal calls restart the five-second timer. The timer's own tick passes IsStopShowAlert
        ' as True, which hides the popup and stops the timer.
        Try
            Me.TextMessage = message
            Me.IsShowPopupMessage = isOpenAlert
            Me.IsAlertSuccessfully = isAlertSuccess
            ' The stop branch needs both the stop flag and an existing timer. If IsStopShowAlert
            ' is True but there is no timer, control goes to the Else and a new timer is started,
            ' so one more tick later runs this hide path again.
            If IsStopShowAlert AndAlso _AlertWorkspaceTimer IsNot Nothing Then
                StopAlertWorkspaceTimer()
            Else
                StartAlertWorkspaceTimer()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ' The method is used to stop thread send workspace
    Private Sub StopAlertWorkspaceTimer()
        ' Does nothing when no timer exists, so callers can call it without checking first.
        If _AlertWorkspaceTimer IsNot Nothing Then
            ' The handler is detached as well as the timer being stopped, so the discarded
            ' DispatcherTimer keeps no link back to AlertWorkspaceTimer_Tick.
            RemoveHandler _AlertWorkspaceTimer.Tick, AddressOf AlertWorkspaceTimer_Tick
            _AlertWorkspaceTimer.Stop()
            _AlertWorkspaceTimer = Nothing
        End If
    End Sub

    ' The method is used to start thread get workspace
    Private Sub StartAlertWorkspaceTimer()
        ' Stopping first means repeated alerts never leave two timers running. Each new alert
        ' restarts the countdown from the full interval.
        StopAlertWorkspaceTimer()
        _AlertWorkspaceTimer = New System.Windows.Threading.DispatcherTimer()
        AddHandler _AlertWorkspaceTimer.Tick, AddressOf AlertWorkspaceTimer_Tick
        ' The interval is five seconds. For example, an alert shown at t = 0 s is hidden by the
        ' first tick near t = 5 s, and a second alert at t = 3 s moves the hide to about t = 8 s.
        _AlertWorkspaceTimer.Interval = New TimeSpan(0, 0, 5)
        _AlertWorkspaceTimer.Start()
    End Sub
    ' Call timer tick event
    Private Sub AlertWorkspaceTimer_Tick(sender As Object, e As EventArgs)
        ' Hides the popup, clears its text and marks it as not successful. Passing IsStopShowAlert
        ' as True stops and releases this timer, so each alert hides itself only once.
        SettingAlertWorkspace(False, False, String.Empty, True)
    End Sub
#End Region
#End Region

#Region "Inherits Methods"
    ' Get AI Server information
    Public Sub GetAIServerInformation()
        ' Builds everything both tabs need once the servers are known: the camera lists for the
        ' past and live tabs and the alarm models for each section. Exceptions thrown inside the
        ' dispatched block come back through Invoke and are logged here.
        Try
            ' Invoke runs the block synchronously on the WPF UI thread. The bound properties
            ' therefore change on that thread, and this method returns only after setup has
            ' finished.
            System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                     ' Get Camera Server Item
                                                                     MyBase.OnRequestGetServers(PluginWorkspaceType.EventMonitor)
                                                                     ' If CameraServerItem is still Nothing after the
                                                                     ' server request, nothing below runs, and the camera
                                                                     ' copy and section models of both tabs are not
                                                                     ' built.
                                                                     If CameraServerItem IsNot Nothing Then
                                                                         CameraServerItem.CreateCameraSupportedList(PluginWorkspaceType.EventMonitor, SystemType.None)
                                                                         ' The live tab gets a deep copy, so its camera
                                                                         ' selection and border thickness stay separate from
                                                                         ' the past tab's CameraServerItem.
                                                                         CameraServerItemLiveModel = Utilities.DeepCopy(CameraServerItem)
                                                                         ' Marks the copy as belonging to the live tab before
                                                                         ' the copy's supported camera list is rebuilt.
                                                                         Me.CameraServerItemLiveModel.ItemModel = EventMonitorTabSelected.LiveEventTab
                                                                         CameraServerItemLiveModel.CreateCameraSupportedList(PluginWorkspaceType.EventMonitor, SystemType.None)
                                                                         ' The live models must exist first, because
                                                                         ' InitializeControlPastEventTab deep-copies them.
                                                                         ' Swapping these two calls would leave past models
                                                                         ' missing or copied from older live state.
                                                                         InitializeControlLiveEventTab(AlarmTypes)
                                                                         InitializeControlPastEventTab()
                                                                     End If
                                                                 End Sub)

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region

#Region "Event Monitor Methods"
#Region "Live Event"
    ' Create objects once when AIPlugin is started 
    Private Sub InitializeControlLiveEventTab(systemAlarmTypes As List(Of AlarmType))
        ' Creates or updates one live-tab model for each alarm section the server reports. A model
        ' is created only while it is still Nothing, so a repeated call reuses the existing models
        ' and passes each one the section's data again.
        Try
            ' A Nothing list returns early and leaves all live models as they were.
            If systemAlarmTypes Is Nothing Then
                Return
            End If
            For Each systemAlarmType As AlarmType In systemAlarmTypes
                ' Both sides are lowercased, so a section named "FACE" or "Face" matches
                ' SystemType.Face. A Section that is Nothing throws here; the exception is logged
                ' and the remaining sections are skipped.
                Dim sectionName As String = systemAlarmType.Section.ToLower()
                'Face alarm
                If sectionName = SystemType.Face.ToString.ToLower Then
                    If _FaceLiveEventModel Is Nothing Then
                        _FaceLiveEventModel = New SectionFaceAlarmViewModel()
                    End If
                    ' The face model receives the section's alarm type names to build its
                    ' categories.
                    _FaceLiveEventModel.CreateCategoryTypeFaceAlarmEvent(systemAlarmType.AlarmTypeNames)
                    ' People alarm
                ElseIf sectionName = SystemType.People.ToString.ToLower Then
                    If _PeopleLiveEventModel Is Nothing Then
                        _PeopleLiveEventModel = New SectionPeopleAlarmViewModel()
                    End If
                    ' The people and vehicle models are built without using the section's
                    ' AlarmTypeNames.
                    _PeopleLiveEventModel.CreatePeopleAlarmEvent()
                    ' AI VMD alarm
                ElseIf sectionName = SystemType.Aivmd.ToString.ToLower Then
                    If _AIVMDLiveEventModel Is Nothing Then
                        _AIVMDLiveEventModel = New SectionAIVMDAlarmViewModel()
                    End If
                    _AIVMDLiveEventModel.CreateAIVMDAlarmEvent(systemAlarmType.AlarmTypeNames)
                    'Sound alarm
                ElseIf sectionName = SystemType.Sound.ToString.ToLower Then
                    If _SoundLiveEventModel Is Nothing Then
                        _SoundLiveEventModel = New SectionSoundAlarmViewModel()
                    End If
                    _SoundLiveEventModel.CreateSoundAlarmEvent(systemAlarmType.AlarmTypeNames)
                    'PeopleCount alarm
                ElseIf sectionName = SystemType.PeopleCount.ToString.ToLower Then
                    If _OccupancyLiveEventModel Is Nothing Then
                        _OccupancyLiveEventModel = New SectionOccupancyAlarmViewModel()
                    End If
                    _OccupancyLiveEventModel.CreateOccupancyAlarmEvent(systemAlarmType.AlarmTypeNames)
                    'Vehicle alarm
                ElseIf sectionName = SystemType.Vehicle.ToString.ToLower Then
                    If _VehicleLiveEventModel Is Nothing Then
                        _VehicleLiveEventModel = New SectionVehicleAlarmViewModel()
                    End If
                    _VehicleLiveEventModel.CreateVehicleAlarmEvent()
                    'Anomaly alarm
                ElseIf sectionName = SystemType.Anomaly.ToString.ToLower Then
                    ' The anomaly model is only created here; no create step is called with
                    ' the section's AlarmTypeNames values.
                    If _AnomalyLiveEventModel Is Nothing Then
                        _AnomalyLiveEventModel = New SectionAnomalyAlarmViewModel()
                    End If
                    'Other alarm
                Else
                    ' Any section name not matched above, for example a section called "xyz", is
                    ' handled as Other.
                    If _OtherLiveEventModel Is Nothing Then
                        _OtherLiveEventModel = New SectionOtherAlarmViewModel()
                    End If
                    ' Each AlarmTypeNames string becomes one Other event, checked by default, with the
                    ' same text as name and value. Entries are appended to whatever the list
                    ' already holds.
                    For Each Item As String In systemAlarmType.AlarmTypeNames
                        OtherLiveEventModel.AlarmEventList.Add(New AlarmEventItem With {.AlarmType = SystemType.Other, .IsCheckedEvent = True, .EventItemName = Item, .EventItemValue = Item})
                    Next
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region



#Region "Get Past Event"
    ' Init Event Monitor 
    Private Sub InitializeControlPastEventTab()
        ' Each past-tab model is a deep copy of its live model, so changing filters on one tab
        ' does not affect the other. A section without a live model gets no past model here, and a
        ' past model left over from an earlier call is not cleared.
        Try
            If Me.FaceLiveEventModel IsNot Nothing Then
                Me.FacePastEventModel = Utilities.DeepCopy(Me.FaceLiveEventModel)
                ' After copying, the face, people, AIVMD, sound and vehicle copies get a past-tab
                ' init step. The occupancy, other and anomaly copies are used exactly as copied.
                Me.FacePastEventModel.InitFaceAlarmEventPastEventTab()
            End If
            If Me.PeopleLiveEventModel IsNot Nothing Then
                Me.PeoplePastEventModel = Utilities.DeepCopy(Me.PeopleLiveEventModel)
                Me.PeoplePastEventModel.InitPeopleAlarmEventPastEventTab()
            End If
            If Me.AIVMDLiveEventModel IsNot Nothing Then
                Me.AIVMDPastEventModel = Utilities.DeepCopy(Me.AIVMDLiveEventModel)
                Me.AIVMDPastEventModel.InitAIVMDAlarmEventPastEventTab()
            End If
            If Me.SoundLiveEventModel IsNot Nothing Then
                Me.SoundPastEventModel = Utilities.DeepCopy(Me.SoundLiveEventModel)
                Me.SoundPastEventModel.InitSoundAlarmEventPastEventTab()
            End If
            If Me.OccupancyLiveEventModel IsNot Nothing Then
                Me.OccupancyPastEventModel = Utilities.DeepCopy(Me.OccupancyLiveEventModel)
            End If
            If Me.OtherLiveEventModel IsNot Nothing Then
                Me.OtherPastEventModel = Utilities.DeepCopy(Me.OtherLiveEventModel)
            End If
            If Me.VehicleLiveEventModel IsNot Nothing Then
                Me.VehiclePastEventModel = Utilities.DeepCopy(Me.VehicleLiveEventModel)
                Me.VehiclePastEventModel.InitVehicleAlarmEventPastEventTab()
            End If
            If Me._AnomalyLiveEventModel IsNot Nothing Then
                Me.AnomalyPastEventModel = Utilities.DeepCopy(Me.AnomalyLiveEventModel)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

#Region "Switch Event Monitor Control"
    ''' <summary>
    ''' Switches which tab's panel is open, setting the two open flags to opposite values. An
    ''' alarmTab other than the two known tabs leaves both flags unchanged but still raises the
    ''' size-change event.
    ''' </summary>
    Public Sub SwitchEventControlSelectedTab(alarmTab As Integer)
        Try
            Select Case alarmTab
                Case CInt(EventMonitorTabSelected.LiveEventTab)
                    ' Only opening the live tab reapplies the current filter resources through
                    ' SetAppliedForCurrentFilter; opening the past tab does not.
                    Me.IsLiveEventOpen = True
                    Me.IsPastEventOpen = False
                    ' Setting resources applied for current filter
                    SetAppliedForCurrentFilter()
                Case CInt(EventMonitorTabSelected.PastEventTab)
                    Me.IsPastEventOpen = True
                    Me.IsLiveEventOpen = False
            End Select
            ' This is raised on every call, so listeners can redo the layout whichever tab ends up
            ' open.
            RaiseEvent OnHandleEventMonitorSizeChanged()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region


#Region "Actions Filter Controls"
    ' Update Filter control BorderBrush Color depends on action event filter control selected Item 
    Public Sub UpdateFilterControlBorderBrush(filterItem As FilterSearchItemType, value As FilterBorderThicknessStyle, selectedTab As EventMonitorTabSelected)
        ' Applies one border thickness value to the filter control of the given section on the
        ' given tab. The live and past tabs hold separate models, so setting one tab never changes
        ' the other. A section whose model is Nothing, or a filter item not listed here, is
        ' skipped without error.
        Try
            Select Case filterItem
                ' The date-time filter has no section model; its thickness is stored on the view
                ' model itself, in one property per tab.
                Case FilterSearchItemType.DatetimeSearch
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            Me.FilterHeaderLiveEventBorderThickess = value
                        Case EventMonitorTabSelected.PastEventTab
                            Me.SearchtimePastEventBorderthickness = value
                    End Select
                ' Camera borders go to the live deep copy or to the original CameraServerItem, the
                ' same split GetCameraPeopleWatchlist uses.
                Case FilterSearchItemType.CameraSearch
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.CameraServerItemLiveModel IsNot Nothing Then
                                Me.CameraServerItemLiveModel.CameraBorderthickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.CameraServerItem IsNot Nothing Then
                                Me.CameraServerItem.CameraBorderthickness = value
                            End If
                    End Select
                Case FilterSearchItemType.FaceSearch
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.FaceLiveEventModel IsNot Nothing Then
                                Me.FaceLiveEventModel.FilterBorderThickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.FacePastEventModel IsNot Nothing Then
                                Me.FacePastEventModel.FilterBorderThickness = value
                            End If
                    End Select
                Case FilterSearchItemType.PeopleSearch
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.PeopleLiveEventModel IsNot Nothing Then
                                Me.PeopleLiveEventModel.FilterBorderThickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.PeoplePastEventModel IsNot Nothing Then
                                Me.PeoplePastEventModel.FilterBorderThickness = value
                            End If
                    End Select
                Case FilterSearchItemType.AIVMDAlarmEvent
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.AIVMDLiveEventModel IsNot Nothing Then
                                Me.AIVMDLiveEventModel.FilterBorderThickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.AIVMDPastEventModel IsNot Nothing Then
                                Me.AIVMDPastEventModel.FilterBorderThickness = value
                            End If
                    End Select
                Case FilterSearchItemType.SoundAlarmEvent
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.SoundLiveEventModel IsNot Nothing Then
                                Me.SoundLiveEventModel.FilterBorderThickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.SoundPastEventModel IsNot Nothing Then
                                Me.SoundPastEventModel.FilterBorderThickness = value
                            End If
                    End Select
                Case FilterSearchItemType.OtherAlarmEvent
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.OtherLiveEventModel IsNot Nothing Then
                                Me.OtherLiveEventModel.FilterBorderThickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.OtherPastEventModel IsNot Nothing Then
                                Me.OtherPastEventModel.FilterBorderThickness = value
                            End If
                    End Select
                Case FilterSearchItemType.VehicleSearch
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.VehicleLiveEventModel IsNot Nothing Then
                                Me.VehicleLiveEventModel.FilterBorderThickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.VehiclePastEventModel IsNot Nothing Then
                                Me.VehiclePastEventModel.FilterBorderThickness = value
                            End If
                    End Select
                Case FilterSearchItemType.AnomalySearch

                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If Me.AnomalyLiveEventModel IsNot Nothing Then
                                Me.AnomalyLiveEventModel.FilterBorderThickness = value
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If Me.AnomalyPastEventModel IsNot Nothing Then
                                Me.AnomalyPastEventModel.FilterBorderThickness = value
                            End If
                    End Select
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ' The method is used to find filter target which will apply BorderBrushValue
    Public Function FindFilterControlTarget(filterBorderItem As FilterSearchItemType, selectedTab As EventMonitorTabSelected) As FilterSearchItemType
        ' Returns the filter control that comes just before filterBorderItem, skipping sections
        ' whose model on the given tab is Nothing. The order is DatetimeSearch, OtherAlarmEvent,
        ' CameraSearch, FaceSearch, PeopleSearch, AIVMDAlarmEvent, SoundAlarmEvent. Any other
        ' item, or an unknown tab in the per-tab cases, returns None.
        Try
            Select Case filterBorderItem
                Case FilterSearchItemType.OtherAlarmEvent
                    Return FilterSearchItemType.DatetimeSearch
                Case FilterSearchItemType.CameraSearch
                    Return FilterSearchItemType.OtherAlarmEvent
                Case FilterSearchItemType.FaceSearch
                    Return FilterSearchItemType.CameraSearch
                ' People falls back to Camera when there is no face model on that tab. For
                ' example, the past tab with FacePastEventModel set to Nothing gives CameraSearch.
                Case FilterSearchItemType.PeopleSearch
                    ' Case not exist Face and People
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If FaceLiveEventModel Is Nothing Then

                                Return FilterSearchItemType.CameraSearch
                            Else
                                Return FilterSearchItemType.FaceSearch
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If FacePastEventModel Is Nothing Then

                                Return FilterSearchItemType.CameraSearch
                            Else

                                Return FilterSearchItemType.FaceSearch
                            End If
                    End Select

                ' If Face and People are both missing, the result is Camera; if only Face is
                ' present, it is Face. In every other case, including People present without Face,
                ' the result is People.
                Case FilterSearchItemType.AIVMDAlarmEvent
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            If FaceLiveEventModel Is Nothing AndAlso PeopleLiveEventModel Is Nothing Then
                                Return FilterSearchItemType.CameraSearch
                            ElseIf FaceLiveEventModel IsNot Nothing AndAlso PeopleLiveEventModel Is Nothing Then
                                Return FilterSearchItemType.FaceSearch
                            Else
                                Return FilterSearchItemType.PeopleSearch
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If FacePastEventModel Is Nothing AndAlso PeoplePastEventModel Is Nothing Then
                                Return FilterSearchItemType.CameraSearch
                            ElseIf FacePastEventModel IsNot Nothing AndAlso PeoplePastEventModel Is Nothing Then
                                Return FilterSearchItemType.FaceSearch
                            Else
                                Return FilterSearchItemType.PeopleSearch
                            End If
                    End Select

                Case FilterSearchItemType.SoundAlarmEvent
                    Select Case selectedTab
                        Case EventMonitorTabSelected.LiveEventTab
                            ' Examples on the live tab: Face set with People and AIVMD Nothing
                            ' gives FaceSearch. Face Nothing, People set and AIVMD Nothing gives
                            ' PeopleSearch. AIVMD set gives AIVMDAlarmEvent whatever the others
                            ' are.
                            If FaceLiveEventModel Is Nothing AndAlso PeopleLiveEventModel Is Nothing AndAlso AIVMDLiveEventModel Is Nothing Then
                                Return FilterSearchItemType.CameraSearch
                            ElseIf FaceLiveEventModel IsNot Nothing AndAlso PeopleLiveEventModel Is Nothing AndAlso AIVMDLiveEventModel Is Nothing Then
                                Return FilterSearchItemType.FaceSearch
                            ElseIf PeopleLiveEventModel IsNot Nothing AndAlso AIVMDLiveEventModel Is Nothing Then
                                Return FilterSearchItemType.PeopleSearch
                            Else
                                Return FilterSearchItemType.AIVMDAlarmEvent
                            End If
                        Case EventMonitorTabSelected.PastEventTab
                            If FacePastEventModel Is Nothing AndAlso PeoplePastEventModel Is Nothing AndAlso AIVMDPastEventModel Is Nothing Then
                                Return FilterSearchItemType.CameraSearch
                            ElseIf FacePastEventModel IsNot Nothing AndAlso PeoplePastEventModel Is Nothing AndAlso AIVMDPastEventModel Is Nothing Then
                                Return FilterSearchItemType.FaceSearch
                            ElseIf PeoplePastEventModel IsNot Nothing AndAlso AIVMDPastEventModel Is Nothing Then
                                Return FilterSearchItemType.PeopleSearch
                            Else
                                Return FilterSearchItemType.AIVMDAlarmEvent
                            End If
                    End Select

            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        ' This is reached for unlisted items, for unknown tabs, or after an exception has been
        ' logged.
        Return FilterSearchItemType.None
    End Function

    ' Clear alarm result list
    Private Sub ClearAlarmResultList()
        ' Resets the past-event results to an empty state: the lists are cleared, both counts are
        ' zeroed and shown, the detail panel is closed and the background alarm fetch is stopped.
        ' The scroll-to-top event is raised even when PastEventResultModel is Nothing.
        Try
            If PastEventResultModel IsNot Nothing Then
                ' Display search button center of screen
                DisplaySearchButtonCenterScreen(True)
                If PastEventResultModel.ListAlarmItemResult IsNot Nothing Then
                    PastEventResultModel.ListAlarmItemResult.Clear()
                End If
                If PastEventResultModel.ListAlarmItemResultToFilter IsNot Nothing Then
                    PastEventResultModel.ListAlarmItemResultToFilter.Clear()
                End If
                If PastEventResultModel.ListAlarmModelResult IsNot Nothing Then
                    PastEventResultModel.ListAlarmModelResult.Clear()
                End If
                ' The counts are zeroed before UpdateResultSearchContent runs, so the display
                ' receives zero for both values.
                PastEventResultModel.ResultCount = 0
                PastEventResultModel.TotalResultCount = 0
                ' Update result count
                UpdateResultSearchContent(PastEventResultModel.ResultCount, PastEventResultModel.TotalResultCount)
                ' Close detail alarm item
                PastEventResultModel.CloseDetailAlarmItem(True)
                StopThreadGetAlarmBackground()
            End If
            RaiseEvent OnHandleScrollToTop()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ' Reset data filter control(Live/past)
    Public Sub ResetFilterControlData()
        ' Returns every filter model of the selected tab to its defaults, while the other tab's
        ' models keep their values. The Other-section models are not reset on either tab.
        Try
            Select Case SelectedTab
                Case CInt(EventMonitorTabSelected.LiveEventTab)
                    If FaceLiveEventModel IsNot Nothing Then
                        FaceLiveEventModel.ResetValueToDefault()
                    End If
                    If PeopleLiveEventModel IsNot Nothing Then
                        PeopleLiveEventModel.ResetValueToDefault()
                    End If
                    If AIVMDLiveEventModel IsNot Nothing Then
                        AIVMDLiveEventModel.ResetValueToDefault()
                    End If
                    If SoundLiveEventModel IsNot Nothing Then
                        SoundLiveEventModel.ResetValueToDefault()
                    End If
                    If OccupancyLiveEventModel IsNot Nothing Then
                        OccupancyLiveEventModel.ResetValueToDefault()
                    End If
                    If VehicleLiveEventModel IsNot Nothing Then
                        VehicleLiveEventModel.ResetValueToDefault()
                    End If
                    If AnomalyLiveEventModel IsNot Nothing Then
                        AnomalyLiveEventModel.ResetValueToDefault()
                    End If
                Case CInt(EventMonitorTabSelected.PastEventTab)
                    If FacePastEventModel IsNot Nothing Then
                        FacePastEventModel.ResetValueToDefault()
                    End If
                    If PeoplePastEventModel IsNot Nothing Then
                        PeoplePastEventModel.ResetValueToDefault()
                    End If
                    If AIVMDPastEventModel IsNot Nothing Then
                        AIVMDPastEventModel.ResetValueToDefault()
                    End If
                    If SoundPastEventModel IsNot Nothing Then
                        SoundPastEventModel.ResetValueToDefault()
                    End If
                    If OccupancyPastEventModel IsNot Nothing Then
                        OccupancyPastEventModel.ResetValueToDefault()
                    End If
                    If VehiclePastEventModel IsNot Nothing Then
                        VehiclePastEventModel.ResetValueToDefault()
                    End If
                    If AnomalyPastEventModel IsNot Nothing Then
                        AnomalyPastEventModel.ResetValueToDefault()
                    End If
            End Select
            ' This is raised whatever SelectedTab is, including values that match neither tab, so
            ' the layout is recalculated after every reset.
            RaiseEvent OnHandleEventMonitorSizeChanged()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
#End Region

#End Region
End Class
