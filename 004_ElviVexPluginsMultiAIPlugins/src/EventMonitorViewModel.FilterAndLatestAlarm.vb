' Keeps the event monitor's filter state and runs the background search that fills the Live Event
' tab with the latest alarms. SetAppliedForCurrentFilter snapshots the editable live models into
' "Applied" copies, which GetFilterControlStatus and GetStatusCameraByCameraID read later.
' SearchLatestAlamByConfig starts a dedicated thread that builds a request, gets a session id,
' waits, fetches results, and converts them on thread-pool workers. The workers put their output
' into a shared dictionary keyed by result index. The _IsGettingAlarmItemLiveEvent flag ties the
' workers, the waiting thread and StopThreadGetLatestAlarm together, and
' SearchLatestAlarmCompleted resets that state on every exit.
Imports ASM300PluginSDK.Model
Imports MahApps.Metro.IconPacks
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports ElviVex.Media.Player
Imports ElviVex.Plugins.FaceMatching.Common
Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

    ''' <summary>
    ''' Only marks filters as changed and applies nothing. Before IsInitializeModel is set, changes
    ''' are ignored, so loading the initial values does not mark anything dirty. On the live tab it
    ''' flags a pending apply, on the past tab a pending search, and on any other tab it does
    ''' nothing.
    ''' </summary>
    Public Sub FilterItem_SelectionChanged()
        Try
            If IsInitializeModel Then
                Select Case _SelectedTab
                    Case Constants.EventMonitorTabSelected.LiveEventTab
                        IsFilterDataApplyChanged = True
                    Case Constants.EventMonitorTabSelected.PastEventTab
                        IsFilterDataSearchChanged = True
                End Select
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the Applied snapshots made by SetAppliedForCurrentFilter, not the editable models, so
    ''' it reports the last applied filter. A key is added only when its section exists: a missing
    ''' key means the section is absent, while False means its filter is switched off. Unlike
    ''' GetFilterAlarmSetup, this one includes the Other section.
    ''' </summary>
    Public Function GetFilterControlStatus() As Dictionary(Of Constants.SystemType, Boolean)
        Dim Filter As Dictionary(Of Constants.SystemType, Boolean) = New Dictionary(Of Constants.SystemType, Boolean)()
        If FaceLiveModelApplied IsNot Nothing Then
            Filter.Add(Constants.SystemType.Face, FaceLiveModelApplied.IsOnFilter)
        End If

        If PeopleLiveModelAppied IsNot Nothing Then
            Filter.Add(Constants.SystemType.People, PeopleLiveModelAppied.IsOnFilter)
        End If

        If AIVMDLiveModelApplied IsNot Nothing Then
            Filter.Add(Constants.SystemType.Aivmd, AIVMDLiveModelApplied.IsOnFilter)
        End If

        If SoundLiveModelApplied IsNot Nothing Then
            Filter.Add(Constants.SystemType.Sound, SoundLiveModelApplied.IsOnFilter)
        End If

        If OccupancyLiveModelApplied IsNot Nothing Then
            Filter.Add(Constants.SystemType.PeopleCount, OccupancyLiveModelApplied.IsOnFilter)
        End If

        If OtherLiveModelApplied IsNot Nothing Then
            Filter.Add(Constants.SystemType.Other, OtherLiveModelApplied.IsOnFilter)
        End If

        If VehicleLiveModelApplied IsNot Nothing Then
            Filter.Add(Constants.SystemType.Vehicle, VehicleLiveModelApplied.IsOnFilter)
        End If

        If AnomalyLiveModelApplied IsNot Nothing Then
            Filter.Add(Constants.SystemType.Anomaly, AnomalyLiveModelApplied.IsOnFilter)
        End If

        Return Filter
    End Function
    ''' <summary>
    ''' Same shape as GetFilterControlStatus, but reads the editable live models, so it reports
    ''' current unapplied choices and has no Other entry. On an exception it returns an empty
    ''' dictionary, so callers that loop over it simply do nothing.
    ''' </summary>
    Public Function GetFilterAlarmSetup() As Dictionary(Of Constants.SystemType, Boolean)
        Try
            Dim Filter As Dictionary(Of Constants.SystemType, Boolean) = New Dictionary(Of Constants.SystemType, Boolean)()
            If FaceLiveEventModel IsNot Nothing Then
                Filter.Add(Constants.SystemType.Face, FaceLiveEventModel.IsOnFilter)
            End If

            If PeopleLiveEventModel IsNot Nothing Then
                Filter.Add(Constants.SystemType.People, PeopleLiveEventModel.IsOnFilter)
            End If

            If AIVMDLiveEventModel IsNot Nothing Then
                Filter.Add(Constants.SystemType.Aivmd, AIVMDLiveEventModel.IsOnFilter)
            End If

            If SoundLiveEventModel IsNot Nothing Then
                Filter.Add(Constants.SystemType.Sound, SoundLiveEventModel.IsOnFilter)
            End If

            If OccupancyLiveEventModel IsNot Nothing Then
                Filter.Add(Constants.SystemType.PeopleCount, OccupancyLiveEventModel.IsOnFilter)
            End If

            If VehicleLiveEventModel IsNot Nothing Then
                Filter.Add(Constants.SystemType.Vehicle, VehicleLiveEventModel.IsOnFilter)
            End If

            If AnomalyLiveEventModel IsNot Nothing Then
                Filter.Add(Constants.SystemType.Anomaly, AnomalyLiveEventModel.IsOnFilter)
            End If
            Return Filter
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return New Dictionary(Of Constants.SystemType, Boolean)()
    End Function
    ''' <summary>
    ''' isChecked is only ever set to True, never reset, so the caller's starting value survives any
    ''' failed check; callers must pass False first. A camera counts only when it is in the list and
    ''' checked (a Nothing IsChecked counts as unchecked) and the event type has a supported entry
    ''' that is not explicitly switched off. The live tab checks the applied snapshot and the past
    ''' tab checks CameraServerItem.
    ''' </summary>
    Private Sub GetStatusCameraByCameraID(ByRef isChecked As Boolean, cameraId As String, eventType As Constants.SystemType)
        Try
            Select Case SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab
                    If CameraLiveModelApplied IsNot Nothing Then
                        Dim cameraItem = CameraLiveModelApplied.CameraInfoList.FirstOrDefault(Function(a) a.CameraId = cameraId)
                        If cameraItem IsNot Nothing AndAlso cameraItem.IsChecked.GetValueOrDefault() Then
                            Dim supportedCameraItem = CameraLiveModelApplied.SupportedCameraList.FirstOrDefault(Function(a) a.SupportedValue = eventType)
                            If supportedCameraItem IsNot Nothing Then
                                ' IsCheckedSupported is nullable, and only an explicit False
                                ' rejects. For example, Nothing skips the Return and isChecked
                                ' becomes True.
                                If supportedCameraItem.IsCheckedSupported IsNot Nothing AndAlso Not CBool(supportedCameraItem.IsCheckedSupported) Then
                                    Return
                                End If
                                isChecked = True
                            End If
                        End If
                    End If
                Case Constants.EventMonitorTabSelected.PastEventTab
                    If CameraServerItem IsNot Nothing Then
                        Dim cameraItem = CameraServerItem.CameraInfoList.FirstOrDefault(Function(a) a.CameraId = cameraId)
                        If cameraItem IsNot Nothing AndAlso cameraItem.IsChecked.GetValueOrDefault() Then
                            Dim supportedCameraItem = CameraServerItem.SupportedCameraList.FirstOrDefault(Function(a) a.SupportedValue = eventType)
                            If supportedCameraItem IsNot Nothing Then
                                If supportedCameraItem.IsCheckedSupported IsNot Nothing AndAlso Not CBool(supportedCameraItem.IsCheckedSupported) Then
                                    Return
                                End If
                                isChecked = True
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Only the live tab is validated; any other tab falls through to the final Return False. It
    ''' checks the editable camera model against GetFilterAlarmSetup and stops at the first checked
    ''' type that has no supported camera selected. It then requires at least one checked camera.
    ''' validSystemAlarm holds True once a problem is found; in that case a message box is shown and
    ''' False is returned.
    ''' </summary>
    Public Function ValidApplyFilterAlarm() As Boolean
        Try
            Select Case SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab

                    Dim validSystemAlarm = False
                    Dim noCamSelectMess = String.Empty
                    Dim titleMess = String.Empty
                    Dim FilterSetup = GetFilterAlarmSetup()
                    For Each filterItem In FilterSetup
                        If filterItem.Value Then 'is Checked
                            Dim cameraItem = CameraServerItemLiveModel.SupportedCameraList.FirstOrDefault(Function(a) a.SupportedValue = filterItem.Key)
                            ' In an OrElse, Not on a Nothing nullable Boolean yields Nothing,
                            ' which If treats as False. So an entry whose IsCheckedSupported is
                            ' Nothing is not flagged here; only a missing entry or an explicit
                            ' False is.
                            If cameraItem Is Nothing OrElse Not cameraItem.IsCheckedSupported Then
                                validSystemAlarm = True
                                titleMess = My.Resources.NoCameraFilterSelect
                                Select Case filterItem.Key
                                    Case Constants.SystemType.Face
                                        noCamSelectMess = My.Resources.NoFaceCameraSelectMessage
                                    Case Constants.SystemType.People
                                        noCamSelectMess = My.Resources.NoPeopleCameraSelectMessage
                                    Case Constants.SystemType.Aivmd
                                        noCamSelectMess = My.Resources.NoAIVMDCameraSelectMessage
                                    Case Constants.SystemType.Sound
                                        noCamSelectMess = My.Resources.NoSoundCameraSelectMessage
                                    Case Constants.SystemType.PeopleCount
                                        noCamSelectMess = My.Resources.NoOccupancyCameraSelectMessage
                                    Case Constants.SystemType.Vehicle
                                        noCamSelectMess = My.Resources.NoVehicleCameraSelectMessage
                                    Case Constants.SystemType.Anomaly
                                        noCamSelectMess = My.Resources.NoAnomalyCameraSelectMessage
                                End Select
                            End If
                            ' Leaving at the first failing type means the message names that type
                            ' only, and later types are not examined.
                            If validSystemAlarm Then
                                Exit For
                            End If
                        End If
                    Next

                    ' validCam is True when the unchecked count equals the total, which means no
                    ' camera is checked. For example, 3 cameras with none checked gives 3 = 3. An
                    ' empty camera list gives 0 = 0, so it is rejected as well.
                    Dim validCam = CameraServerItemLiveModel.CameraInfoList.Where(Function(a) Not a.IsChecked.GetValueOrDefault()).Count.Equals(CameraServerItemLiveModel.CameraInfoList.Count)
                    If Not validSystemAlarm Then
                        If validCam Then
                            ' Reported only when no type-level problem was found. titleMess stays
                            ' empty on this path.
                            noCamSelectMess = My.Resources.NoCameraSelectMessage
                            validSystemAlarm = True
                        End If
                    End If
                    If validSystemAlarm Then
                        Utilities.ShowMessageBox(New MessageBoxUI(noCamSelectMess, String.Empty, Constants.MessageLayoutType.OKLayout, titleMess, True), False, True, 1.0)
                        Return False
                    Else
                        ' validSystemAlarm is False on this branch, so this returns True.
                        Return Not validSystemAlarm
                    End If

            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Rebuilds CameraLiveModelApplied from new SupportedCameraItem and CameraViewModel objects,
    ''' copying only the listed properties, so later edits to the live collections do not change the
    ''' applied lists. The applied model is replaced even when CameraServerItemLiveModel is Nothing;
    ''' it then keeps whatever lists a new CameraSearchViewModel starts with. If an exception occurs
    ''' part way, the assignments made before it stay and the later ones keep their old values.
    ''' </summary>
    Public Sub SetAppliedForCurrentFilter()
        Try

            Me.CameraLiveModelApplied = New CameraSearchViewModel()
            If CameraServerItemLiveModel IsNot Nothing Then
                Dim suportedCamList As New List(Of SupportedCameraItem)
                For Each camSupport In CameraServerItemLiveModel.SupportedCameraList
                    suportedCamList.Add(New SupportedCameraItem() With {.IsCheckedSupported = camSupport.IsCheckedSupported,
                                                                        .SortIndex = camSupport.SortIndex,
                                                                        .SupportedValue = camSupport.SupportedValue,
                                                                        .TextSupported = camSupport.TextSupported,
                                                                        .IsUpdateSupportCameraItem = camSupport.IsUpdateSupportCameraItem})
                Next
                Me.CameraLiveModelApplied.SupportedCameraList = New ObservableCollection(Of SupportedCameraItem)(suportedCamList)
                Dim camInfoList As New List(Of CameraViewModel)
                For Each camInfo In CameraServerItemLiveModel.CameraInfoList
                    camInfoList.Add(New CameraViewModel() With {.CameraId = camInfo.CameraId,
                                                                 .IsChecked = camInfo.IsChecked,
                                                                 .Capability = camInfo.Capability,
                                                                 .Camera = camInfo.Camera,
                                                                 .CameraIP = camInfo.CameraIP,
                                                                 .CameraModel = camInfo.CameraModel,
                                                                 .CameraName = camInfo.CameraName,
                                                                 .CapabilityName = camInfo.CapabilityName,
                                                                 .SrvId = camInfo.SrvId,
                                                                 .HTTPPort = camInfo.HTTPPort,
                                                                 .IsNotUpdateCameraInMapFlag = camInfo.IsNotUpdateCameraInMapFlag,
                                                                 .IsUpdateStateRelateFlag = camInfo.IsUpdateStateRelateFlag,
                                                                 .MetaProtocol = camInfo.MetaProtocol,
                                                                 .Username = camInfo.Username})
                Next
                Me.CameraLiveModelApplied.CameraInfoList = New ObservableCollection(Of CameraViewModel)(camInfoList)
            End If
            ' Each section is passed through Utilities.DeepCopy and cast back to its own type. The
            ' result becomes the value that GetFilterControlStatus reads.
            FaceLiveModelApplied = CType(Utilities.DeepCopy(FaceLiveEventModel), SectionFaceAlarmViewModel)
            PeopleLiveModelAppied = CType(Utilities.DeepCopy(PeopleLiveEventModel), SectionPeopleAlarmViewModel)
            AIVMDLiveModelApplied = CType(Utilities.DeepCopy(AIVMDLiveEventModel), SectionAIVMDAlarmViewModel)
            SoundLiveModelApplied = CType(Utilities.DeepCopy(SoundLiveEventModel), SectionSoundAlarmViewModel)
            OccupancyLiveModelApplied = CType(Utilities.DeepCopy(OccupancyLiveEventModel), SectionOccupancyAlarmViewModel)
            VehicleLiveModelApplied = CType(Utilities.DeepCopy(VehicleLiveEventModel), SectionVehicleAlarmViewModel)
            AnomalyLiveModelApplied = CType(Utilities.DeepCopy(AnomalyLiveEventModel), SectionAnomalyAlarmViewModel)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' A window is created only when the current tab's camera model exists; otherwise nothing
    ''' opens. The live tab passes the editable CameraServerItemLiveModel rather than the applied
    ''' snapshot, and the past tab passes CameraServerItem. rectPosition and the three permission
    ''' flags go straight to the window constructor.
    ''' </summary>
    Public Sub OpenWatchlistSetupWindow(rectPosition As Rect)
        Try
            Dim watchlistWindow As WatchlistSetupWindow = Nothing
            Select Case SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab
                    If CameraServerItemLiveModel IsNot Nothing Then
                        watchlistWindow = New WatchlistSetupWindow(HasFacewatchlistPermission, HasPeoplewatchlistPermission, HasVehiclewatchlistPermission, rectPosition, Constants.PluginWorkspaceType.EventMonitor)
                        watchlistWindow.CreateTabItemControl(CameraServerItemLiveModel)
                    End If
                Case Constants.EventMonitorTabSelected.PastEventTab
                    If CameraServerItem IsNot Nothing Then
                        watchlistWindow = New WatchlistSetupWindow(HasFacewatchlistPermission, HasPeoplewatchlistPermission, HasVehiclewatchlistPermission, rectPosition, Constants.PluginWorkspaceType.EventMonitor)
                        watchlistWindow.CreateTabItemControl(CameraServerItem)
                    End If
            End Select
            If watchlistWindow IsNot Nothing Then
                Utilities.OpenWindowDialog(watchlistWindow)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#Region "Search Latest Alam On LiveEvent tab"
    'Search alarm on page Live event when switch to tab live, or on change filter, Camera, velocity on LiveEvent tab
    Public Sub SearchLatestAlamByConfig()
        ' Does nothing when the show-latest-alarm setting is off. It clears
        ' _IsSearchButtonClicked, which SearchAlarmBySearchButton sets to True, before starting
        ' the worker. IsLoadingDataLiveEventTab is turned back off by SearchLatestAlarmCompleted
        ' on every exit of SearchLatestAlarmFromAnotherThread.
        Try
            If Utilities.GetShowLastestAlarmItem() Then
                IsLoadingDataLiveEventTab = True
                _IsSearchButtonClicked = False
                StartThreadGetLatestAlarm()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    'SearchLatestAlarmFromAnotherThread
    Private Sub StartThreadGetLatestAlarm()
        Try
            ' Each run gets a new token source. The token is passed as the thread's start argument
            ' and unboxed in the lambda, while OpenThreadGetLatestAlarm reads the field
            ' _CancelTokenLiveEventTab directly.
            _CancelTokenLiveEventTab = New CancellationTokenSource()
            _SearchLatestAlarmThread = New Thread(Sub(token)
                                                      SearchLatestAlarmFromAnotherThread(DirectCast(token, CancellationToken))
                                                  End Sub)
            _SearchLatestAlarmThread.Start(_CancelTokenLiveEventTab.Token)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Public Sub StopThreadGetLatestAlarm()
        Try
            If _SearchLatestAlarmThread IsNot Nothing Then
                ' Clearing the flag first makes workers that have not started return early in
                ' MultiThreadGetLatestAlarm and ends the polling loop in
                ' GetLatestAlarmMultiThread. Join then blocks the caller until the search thread
                ' finishes.
                _IsGettingAlarmItemLiveEvent = False
                _SearchLatestAlarmThread.Join()
                ' safely abort thread
                _SearchLatestAlarmThread.Abort()
                ' With the reference cleared, a repeated call finds Nothing and does nothing.
                _SearchLatestAlarmThread = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Called on every exit path of the search thread, including cancellation, empty requests and
    ''' exceptions. It resets the worker flag, empties the shared result dictionary and clears the
    ''' loading indicator, all from the background thread.
    ''' </summary>
    Private Sub SearchLatestAlarmCompleted()
        Try
            _IsGettingAlarmItemLiveEvent = False
            _LocalAlarmItemLiveEventThread.Clear()
            IsLoadingDataLiveEventTab = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Steps in order: check cancellation, build the request, skip if no section is present, open a
    ''' session, pause, fetch results, then fill the list. Each path ends in
    ''' SearchLatestAlarmCompleted.
    ''' </summary>
    Private Sub SearchLatestAlarmFromAnotherThread(token As CancellationToken)
        Try
            If token.IsCancellationRequested Then
                SearchLatestAlarmCompleted()
                Return
            End If
            'Search alarm
            Dim searchAlarmRequest As New AlarmSearchRequest
            CreateAlarmSearchRequest(searchAlarmRequest, False)
            ' All seven sections being Nothing means no alarm type was selected, so no session is
            ' requested.
            If searchAlarmRequest.SectionFace Is Nothing AndAlso searchAlarmRequest.SectionPeople Is Nothing AndAlso searchAlarmRequest.SectionAIVMD Is Nothing _
                AndAlso searchAlarmRequest.SectionSound Is Nothing AndAlso searchAlarmRequest.SectionOccupancy Is Nothing _
                AndAlso searchAlarmRequest.SectionVehicle Is Nothing AndAlso searchAlarmRequest.SectionAnomaly Is Nothing Then
                SearchLatestAlarmCompleted()
                Return
            End If
            'Session Id
            Dim searchResponse As SearchSessionResponse = RequestAPI.GetInstance().GetAlarmSearchSession(searchAlarmRequest)
            ' The status must equal "true" exactly, because String.Equals is ordinal and
            ' case-sensitive, and the session id must be non-empty; otherwise the code goes
            ' straight to completion.
            If searchResponse IsNot Nothing AndAlso searchResponse.StatusBody IsNot Nothing AndAlso "true".Equals(searchResponse.StatusBody.Status) _
                AndAlso searchResponse.ResultBody IsNot Nothing AndAlso Not String.IsNullOrEmpty(searchResponse.ResultBody.SessionId) Then

                ' Pauses two seconds between opening the session and asking for its results. Wait
                ' with the token throws an AggregateException if cancellation happens during the
                ' pause; the Catch below logs it and still completes.
                Task.Delay(2000, token).Wait()

                Dim searchResultResponse = SearchResultAlarmRequest(token, New AlarmSearchResultRequest(), False, searchResponse.ResultBody.SessionId)

                If searchResultResponse IsNot Nothing AndAlso searchResultResponse.StatusBody IsNot Nothing AndAlso "true".Equals(searchResultResponse.StatusBody.Status) _
                       AndAlso searchResultResponse.ResultBody IsNot Nothing Then

                    FillLatestAlarmFromSearchResult(searchResultResponse.ResultBody.SearchResult)
                End If
            End If
            SearchLatestAlarmCompleted()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            SearchLatestAlarmCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the setting because it can change while the search runs. Results are split by
    ''' SeparateAlarmList, and each group is converted in parallel. Each group is sorted newest
    ''' first by DateItem, because the converted items come back in dictionary order, not search
    ''' order. The final Dispatcher.Invoke runs whether or not the setting is on and blocks this
    ''' thread until UpdateListAlarmFromCache finishes on the UI thread.
    ''' </summary>
    Private Sub FillLatestAlarmFromSearchResult(resultList As List(Of AlarmItemResult))
        Try
            If Utilities.GetShowLastestAlarmItem() Then
                'Separate list alarm
                Dim separateAlarmList = Me.SeparateAlarmList(resultList)

                For Each groupAlarmList In separateAlarmList
                    Dim alarmItemsLatest = GetLatestAlarmMultiThread(groupAlarmList)
                    If alarmItemsLatest IsNot Nothing Then
                        alarmItemsLatest = alarmItemsLatest.OrderByDescending(Function(a) a.DateItem).ToList()
                        ' Returns without waiting for the insertion, which is queued to the thread
                        ' pool.
                        UpdateAlarmListLiveEventTab(alarmItemsLatest)
                    End If
                Next
            End If

            Application.Current.Dispatcher.Invoke(Sub()
                                                      LiveEventResultModel.UpdateListAlarmFromCache()
                                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Nothing is queued when the list or LiveEventResultModel is Nothing. Each call queues its own
    ''' work item, so AddFirstRange calls from separate groups are not ordered among themselves.
    ''' </summary>
    Private Sub UpdateAlarmListLiveEventTab(alarmItems As List(Of AlarmItemViewModel))
        Try
            If alarmItems IsNot Nothing AndAlso LiveEventResultModel IsNot Nothing Then
                ThreadPool.QueueUserWorkItem(Sub()
                                                 LiveEventResultModel.AddFirstRange(alarmItems)
                                             End Sub)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    'Used multi thread to convert list item search alarm result to list alarm items view model
    Private Function GetLatestAlarmMultiThread(resultAlarmList As List(Of AlarmItemResult)) As List(Of AlarmItemViewModel)
        ' OpenThreadGetLatestAlarm blocks until every queued worker finishes and then clears the
        ' flag. The 500 ms polling loop therefore only waits when the flag is still True on
        ' return. Thumbnail log buffers collected by the workers are written once per group and
        ' then cleared.
        Try
            _LocalAlarmItemLiveEventThread.Clear()
            Dim outputResult As List(Of AlarmItemViewModel) = New List(Of AlarmItemViewModel)()
            OpenThreadGetLatestAlarm(resultAlarmList)
            While _IsGettingAlarmItemLiveEvent
                Thread.Sleep(500)
            End While
            ' Keys are the index strings "0", "1" and so on. Items whose CreateAlarmItem returned
            ' Nothing, or whose worker threw, are absent, so the output can be shorter than the
            ' input; for example, 5 results with one failure give 4 items.
            outputResult.AddRange(_LocalAlarmItemLiveEventThread.Values)

            If _LogMultiThreadGetThumbnailLiveEvent IsNot Nothing Then
                For Each sbMsg In _LogMultiThreadGetThumbnailLiveEvent.Values
                    WriteLogFile.LogInfo(sbMsg.ToString())
                Next
                _LogMultiThreadGetThumbnailLiveEvent.Clear()
            End If
            Return outputResult
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Queues one pool work item per result. coutAlarmResultTemp counts the outstanding items down
    ''' with Interlocked.Decrement, and the worker that takes it to zero sets the event, so WaitOne
    ''' returns only after every queued item has run. For example, with 3 results the counter goes
    ''' 3→2→1→0. An empty list clears the flag and returns at once.
    ''' </summary>
    Private Sub OpenThreadGetLatestAlarm(searchResult As List(Of AlarmItemResult))
        Try
            'Create multi thread to get thumbnail
            Dim coutAlarmResultTemp = searchResult.Count
            If coutAlarmResultTemp <= 0 Then
                _IsGettingAlarmItemLiveEvent = False
                Return
            End If
            _IsGettingAlarmItemLiveEvent = True
            Using resetEvent = New ManualResetEvent(False)
                For j As Integer = 0 To coutAlarmResultTemp - 1
                    ' Checked before queuing each item. On cancellation it clears the flag, so
                    ' queued workers that have not started skip their work, and it returns without
                    ' waiting on the event.
                    If _CancelTokenLiveEventTab Is Nothing OrElse _CancelTokenLiveEventTab.IsCancellationRequested Then
                        _IsGettingAlarmItemLiveEvent = False
                        Return
                    End If
                    Dim alarmItemResultTmp = searchResult(j)
                    'Thread has a parameter(item), because when use i, index in thread not true value
                    Dim itemlocal As DictionaryEntry = New DictionaryEntry()
                    ' The index j becomes the dictionary key through CStr in
                    ' MultiThreadGetLatestAlarm. Because indexes are distinct, TryAdd never meets
                    ' a duplicate within a run.
                    itemlocal.Key = j
                    itemlocal.Value = alarmItemResultTmp

                    ' The token is passed as the state argument, which the lambda does not read.
                    ' Cancellation reaches running workers only through
                    ' _IsGettingAlarmItemLiveEvent.
                    ThreadPool.QueueUserWorkItem(Sub()
                                                     MultiThreadGetLatestAlarm(itemlocal)
                                                     ' coutAlarmResultTemp is captured by every lambda,
                                                     ' so all workers decrement the same variable.
                                                     ' MultiThreadGetLatestAlarm catches its own
                                                     ' exceptions, so the decrement always runs and the
                                                     ' event is always set once the last item finishes.
                                                     If Interlocked.Decrement(coutAlarmResultTemp) = 0 Then
                                                         resetEvent.Set()
                                                     End If
                                                 End Sub, _CancelTokenLiveEventTab.Token)
                Next
                resetEvent.WaitOne()
            End Using
            ' Reached only after every worker has finished. This releases the polling loop in
            ' GetLatestAlarmMultiThread.
            _IsGettingAlarmItemLiveEvent = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub MultiThreadGetLatestAlarm(dictionaryEntry As DictionaryEntry)
        Try
            ' A cleared flag means a stop or cancellation happened, so the item is skipped and
            ' leaves no entry.
            If Not _IsGettingAlarmItemLiveEvent Then
                Return
            End If
            Dim resultAlarmItem As AlarmItemResult = CType(dictionaryEntry.Value, AlarmItemResult)
            Dim thumbnailSource As ThumbnailResponse = Nothing
            ' A thumbnail is requested only when DetectedThumbnail is present; otherwise
            ' CreateAlarmItem receives Nothing for it. Thumbnail logs go into the shared
            ' _LogMultiThreadGetThumbnailLiveEvent, which GetLatestAlarmMultiThread writes out and
            ' clears.
            If resultAlarmItem.DetectedThumbnail IsNot Nothing Then
                thumbnailSource = GetThumbailResponse(resultAlarmItem.DetectedThumbnail, _LogMultiThreadGetThumbnailLiveEvent)
            End If
            Dim itemDisplay = CreateAlarmItem(resultAlarmItem, thumbnailSource)
            If itemDisplay IsNot Nothing Then
                _LocalAlarmItemLiveEventThread.TryAdd(CStr(dictionaryEntry.Key), itemDisplay)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region
#Region "Search Latest Alam On Past Event Tab"
    'default:click on search button
    'when click on load more, click on update by Map, show various item of instance about Face, people ... not seen on screen
    Public Sub SearchAlarmBySearchButton()
        Try
            ' Marks the search as started from the button. SearchLatestAlamByConfig clears this
            ' same field before its automatic search.
            _IsSearchButtonClicked = True
            SearchAlarmPastEventTab()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub SearchAlarmCompleted()
        Try
            ' Runs synchronously on the UI thread through Invoke, so the calling thread waits. It
            ' restores the button text and clears the loading and dirty flags. If
            ' _SessionExceedLimit is set, it shows the limit message. SetProcessWorkingSetSize
            ' with -1, -1 asks Windows to trim the process working set.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      SearchButtonName = My.Resources.DisplayTextSearchButton
                                                      IsLoadingDataPastEventTab = False
                                                      IsFilterDataSearchChanged = False
                                                      If _SessionExceedLimit Then
                                                          Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.SessionExceedLimitMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                                                      End If
                                                      SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1)
                                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub CancelSearchAlarmRequest(Optional isCancelClicked As Boolean = False)
        Try
            ' Cancels the past-event token only when one exists. IsCancelRequestSearch is set only
            ' in that case.
            If _CancelTokenPastEventTab IsNot Nothing Then
                _CancelTokenPastEventTab.Cancel()
                IsCancelRequestSearch = True
            End If
            ' The server-side thumbnail session is cancelled only when the user clicked cancel and
            ' a session id exists. The id is cleared only when a response comes back, so it is
            ' kept after a call that returns Nothing. The API call blocks the calling thread.
            If Not String.IsNullOrEmpty(_SearchSessionID) AndAlso isCancelClicked Then
                Dim reqCancelSessionThumbnail As CancelSearchThumbnailRequest = New CancelSearchThumbnailRequest() With {.search_session_id = _SearchSessionID}
                Dim responseCancelThumnail = RequestAPI.GetInstance().CancelThumbnailSearchResult(reqCancelSessionThumbnail)
                If responseCancelThumnail IsNot Nothing Then
                    _SearchSessionID = String.Empty
                End If
            End If
            ' After any cancel, loading is turned off and the load-more button is hidden. The
            ' size-changed event is raised before the background alarm thread is stopped.
            IsLoadingDataPastEventTab = False
            PastEventResultModel.IsDisplayLoadMoreButton = False

            RaiseEvent OnHandleEventMonitorSizeChanged()
            StopThreadGetAlarmBackground()

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region
End Class
