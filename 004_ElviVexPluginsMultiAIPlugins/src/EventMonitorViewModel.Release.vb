' Tears down the event monitor view model and provides a few helpers for its past-event search.
' Dispose runs the teardown in a fixed order. RemoveHandlerFilterControlModel first detaches this
' view model's handlers from the filter, camera and result models and disposes them.
' ReleaseMemoryProperties then cancels both tab token sources, stops the alert timer and the
' background alarm thread, and empties the caches. The base class is disposed last and the process
' working set is trimmed. StartThreadGetAlarmBackground and StopThreadGetAlarmBackground share the
' thread field and the running flags, while GetCameraTooltipOfPresetItem builds a tooltip that
' names a preset's cameras grouped by server.
Imports System.Threading
Imports ElviVex.Plugins.CameraList
Imports ASM300PluginSDK.Model
Imports ElviVex.Plugins.MediaControl
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports ElviVex.Plugins.FaceMatching.Common
Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel
    'Declare cancellation token
#Region "Properties Event Orientation"
#End Region
    ''' <summary>
    ''' Writes the tooltip for a preset's cameras into strTooltip, which is set to empty before the
    ''' Try so any exception leaves it empty. When server and camera lists are loaded, only cameras
    ''' whose CameraID is absent from CameraInfoList are named. Otherwise every preset camera is
    ''' named, grouped by ServerID. listResult collects alternating server and camera-name entries
    ''' that are joined at the end. If cameras is Nothing, the LINQ call throws, the exception is
    ''' logged and the tooltip stays empty.
    ''' </summary>
    Private Sub GetCameraTooltipOfPresetItem(cameras As List(Of PastEventCameraItemSelectPreset), ByRef strTooltip As String)
        strTooltip = String.Empty
        Try
            ' The header is the resource message plus a line break; the final format adds a second
            ' break, so a blank line separates the header from the server list.
            Dim strResult As String = My.Resources.TheseCameraAreNotFoundToolTipMessage & Environment.NewLine
            Dim strCameraNames = String.Empty
            Dim strServerNames = String.Empty
            Dim listResult As New List(Of String)
            ' Both the server list and the camera info list must be non-empty to check cameras
            ' against what is loaded; if either is missing, the else branch lists every preset
            ' camera without checking.
            If CameraServerItem IsNot Nothing AndAlso CameraServerItem.Servers IsNot Nothing AndAlso CameraServerItem.Servers.Count > 0 _
                AndAlso CameraServerItem.CameraInfoList IsNot Nothing AndAlso CameraServerItem.CameraInfoList.Count > 0 Then
                For Each serviceItem As ServerViewModel In CameraServerItem.Servers
                    'Find camera selected of Preset in server item
                    Dim camerasOfServer = cameras.Where(Function(c) c.ServerID = serviceItem.ServerId).ToList()
                    If camerasOfServer IsNot Nothing Then
                        Dim serverCameraNames = String.Empty
                        For Each camItem In camerasOfServer
                            ' A camera counts as missing when no CameraInfoList entry has its
                            ' CameraID; the lookup does not compare servers, so a matching ID on
                            ' any server counts as found.
                            Dim camera = CameraServerItem.CameraInfoList.FirstOrDefault(Function(c) c.CameraId = camItem.CameraID)
                            If camera Is Nothing Then
                                ' A server's names are separated by two spaces. For example,
                                ' missing A then B gives "A  B".
                                serverCameraNames += IIf(Not String.IsNullOrEmpty(serverCameraNames), String.Format("  {0}", camItem.CameraName), camItem.CameraName)
                                ' strServerNames keeps only the latest server that had a missing
                                ' camera, with a trailing line break so that server's camera names
                                ' start on the next line.
                                strServerNames = serviceItem.ServerName & Environment.NewLine
                            End If
                        Next
                        ' Only a server with a missing camera adds its server line and camera line.
                        If Not String.IsNullOrEmpty(serverCameraNames) Then
                            ' After the loop this holds the names of the last server with a
                            ' missing camera; a preset with no missing cameras leaves it empty,
                            ' which later suppresses the tooltip.
                            strCameraNames = serverCameraNames
                            listResult.Add(strServerNames)
                            listResult.Add(serverCameraNames)
                        End If
                    End If
                Next
            Else
                ' Without loaded server data nothing can be checked, so each ServerID group is
                ' listed in full, with the server name taken from the camera items themselves.
                Dim camerasOfServer = cameras.GroupBy(Function(c) c.ServerID).ToList()
                If camerasOfServer IsNot Nothing Then
                    For Each serverGroup In camerasOfServer
                        Dim camList = serverGroup.AsEnumerable.ToList
                        strCameraNames = String.Empty
                        If camList IsNot Nothing Then
                            For Each cam In camList
                                ' Names here are separated by one space, not the two used for
                                ' missing cameras above; a group with A then B gives "A B".
                                strCameraNames += IIf(Not String.IsNullOrEmpty(strCameraNames), String.Format(" {0}", cam.CameraName), cam.CameraName)
                                ' Each camera of the group overwrites the server line, so the name
                                ' comes from the group's last camera.
                                strServerNames = cam.ServerName & Environment.NewLine
                            Next
                        End If
                        ' Every group adds its pair, even when its camera names are empty.
                        listResult.Add(strServerNames)
                        listResult.Add(strCameraNames)
                    Next
                End If
            End If
            ' Both strings are left over from the loops. In the first branch they are set only
            ' when a camera is missing, so a tooltip appears only if at least one is missing. In
            ' the second branch they come from the last group, and with no preset cameras at all
            ' both stay empty.
            If Not String.IsNullOrEmpty(strServerNames) AndAlso Not String.IsNullOrEmpty(strCameraNames) Then
                ' Entries are joined with single spaces. For one server S1 missing cameras A and
                ' B, listResult holds "S1" plus a line break and "A  B". That gives the header, a
                ' blank line, "S1", then " A  B" on the next line, and a closing line break.
                strTooltip = String.Format("{0}{1}", strResult & Environment.NewLine, String.Join(" ", listResult.ToList()) & Environment.NewLine)
            End If
        Catch ex As Exception
            ' The tooltip is still empty here, because it is assigned only as the last step of the
            ' Try.
            Call WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Raises OnHandleFilterItemSizeChanged so subscribers can react to the filter item size, then
    ''' asks the past-event filter search model, if there is one, to refresh its save button state.
    ''' </summary>
    Public Sub ResizeItemSearch(Optional ByVal isAutomaticSearch As Boolean = False)

        Try
            ' RaiseEvent runs the handlers synchronously on this thread, so an exception from a
            ' handler lands in the Catch below and the save button is then not refreshed.
            RaiseEvent OnHandleFilterItemSizeChanged()
            If PastEventFilterSearchModel IsNot Nothing Then
                PastEventFilterSearchModel.ChangeStatusSaveButton()
            End If
        Catch ex As Exception
            Call WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the past-alarm worker: GetAlarmFromAnotherThread runs on a new thread and receives
    ''' the token as its Object start argument.
    ''' </summary>
    Private Sub StartThreadGetAlarmBackground(token As CancellationToken)
        'Open a thread to access the server and checking alarm 
        _SearchPastAlarmItemThread = New Thread(AddressOf GetAlarmFromAnotherThread)
        ' The apartment state must be set before Start; once the thread has started,
        ' SetApartmentState throws.
        _SearchPastAlarmItemThread.SetApartmentState(ApartmentState.STA)
        _SearchPastAlarmItemThread.Start(token)
    End Sub
    ''' <summary>
    ''' Stops the past-alarm worker and resets its state; a second call finds the field Nothing and
    ''' only resets the flags.
    ''' </summary>
    Public Sub StopThreadGetAlarmBackground()
        ' Both flags are cleared before the abort, so code that checks them sees the stopped state
        ' even if the abort does not take effect at once.
        _IsPastEventThreadRunning = False
        _IsGettingAlarmPastEvent = False
        If _SearchPastAlarmItemThread IsNot Nothing Then
            ' Abort raises a ThreadAbortException inside the worker wherever it is running;
            ' clearing the field afterwards makes a repeated call skip this block.
            _SearchPastAlarmItemThread.Abort()
            _SearchPastAlarmItemThread = Nothing
        End If
        ' Reset last, so the past-event tab is no longer marked as loading once the worker has
        ' been stopped.
        IsLoadingDataPastEventTab = False
    End Sub
    ''' <summary>
    ''' Release memory of object plugin
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReleaseMemoryObject()
        ' Disposes each model and drops the reference, so later null checks skip it. The order is
        ' the applied live models, then the live event models, the past event models, the anomaly
        ' models, and finally the camera list, result and alarm models. All steps share one Try,
        ' so if any release throws, the ones after it are skipped and only the exception is
        ' logged.
        Try
            'Camera model which is applied
            If CameraLiveModelApplied IsNot Nothing Then
                CameraLiveModelApplied.Dispose()
                CameraLiveModelApplied = Nothing
            End If
            If FaceLiveModelApplied IsNot Nothing Then
                ' Face, people, AIVMD, sound and occupancy models are released through Disposing,
                ' while camera, vehicle and anomaly models use Dispose.
                FaceLiveModelApplied.Disposing()
                FaceLiveModelApplied = Nothing
            End If
            If PeopleLiveModelAppied IsNot Nothing Then
                PeopleLiveModelAppied.Disposing()
                PeopleLiveModelAppied = Nothing
            End If
            If AIVMDLiveModelApplied IsNot Nothing Then
                AIVMDLiveModelApplied.Disposing()
                AIVMDLiveModelApplied = Nothing
            End If
            If SoundLiveModelApplied IsNot Nothing Then
                SoundLiveModelApplied.Disposing()
                SoundLiveModelApplied = Nothing
            End If
            If VehicleLiveModelApplied IsNot Nothing Then
                VehicleLiveModelApplied.Dispose()
                VehicleLiveModelApplied = Nothing
            End If

            If FaceLiveEventModel IsNot Nothing Then
                FaceLiveEventModel.Disposing()
                FaceLiveEventModel = Nothing
            End If
            If PeopleLiveEventModel IsNot Nothing Then
                PeopleLiveEventModel.Disposing()
                PeopleLiveEventModel = Nothing
            End If
            If AIVMDLiveEventModel IsNot Nothing Then
                AIVMDLiveEventModel.Disposing()
                AIVMDLiveEventModel = Nothing
            End If
            If SoundLiveEventModel IsNot Nothing Then
                SoundLiveEventModel.Disposing()
                SoundLiveEventModel = Nothing
            End If
            If OccupancyLiveEventModel IsNot Nothing Then
                OccupancyLiveEventModel.Disposing()
                OccupancyLiveEventModel = Nothing
            End If
            If VehicleLiveEventModel IsNot Nothing Then
                VehicleLiveEventModel.Dispose()
                VehicleLiveEventModel = Nothing
            End If

            If FacePastEventModel IsNot Nothing Then
                FacePastEventModel.Disposing()
                FacePastEventModel = Nothing
            End If
            If PeoplePastEventModel IsNot Nothing Then
                PeoplePastEventModel.Disposing()
                PeoplePastEventModel = Nothing
            End If
            If AIVMDPastEventModel IsNot Nothing Then
                AIVMDPastEventModel.Disposing()
                AIVMDPastEventModel = Nothing
            End If
            If SoundPastEventModel IsNot Nothing Then
                SoundPastEventModel.Disposing()
                SoundPastEventModel = Nothing
            End If
            If OccupancyPastEventModel IsNot Nothing Then
                OccupancyPastEventModel.Disposing()
                OccupancyPastEventModel = Nothing
            End If
            If VehiclePastEventModel IsNot Nothing Then
                VehiclePastEventModel.Dispose()
                VehiclePastEventModel = Nothing
            End If
            If AnomalyPastEventModel IsNot Nothing Then
                AnomalyPastEventModel.Dispose()
                AnomalyPastEventModel = Nothing
            End If
            If AnomalyLiveEventModel IsNot Nothing Then
                AnomalyLiveEventModel.Dispose()
                AnomalyLiveEventModel = Nothing
            End If
            If AnomalyLiveModelApplied IsNot Nothing Then
                AnomalyLiveModelApplied.Dispose()
                AnomalyLiveModelApplied = Nothing
            End If
            ' Only the reference is dropped here; RemoveHandlerFilterControlModel is where this
            ' model is disposed and its handler detached.
            If SearchTimePastEventModel IsNot Nothing Then
                SearchTimePastEventModel = Nothing
            End If
            'Camera model which is applied
            If CameraServerItemLiveModel IsNot Nothing Then
                ' This model and the two result models are also released by
                ' RemoveHandlerFilterControlModel; whichever method runs first disposes and nulls
                ' them, so the other method's null check skips them.
                CameraServerItemLiveModel.Dispose()
                CameraServerItemLiveModel = Nothing
            End If
            If LiveEventResultModel IsNot Nothing Then
                LiveEventResultModel.Dispose()
                LiveEventResultModel = Nothing
            End If
            If PastEventResultModel IsNot Nothing Then
                PastEventResultModel.Dispose()
                PastEventResultModel = Nothing
            End If
            If _AlarmModel IsNot Nothing Then
                _AlarmModel.Dispose()
                _AlarmModel = Nothing
            End If
            If _AlarmItemViewModel IsNot Nothing Then
                _AlarmItemViewModel.Dispose()
                _AlarmItemViewModel = Nothing
            End If
        Catch ex As Exception
            Call WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Called by Dispose after the models are detached. It stops work that may still be running and
    ''' empties the caches before the base class is disposed. The models themselves are not touched
    ''' here.
    ''' </summary>
    Private Sub ReleaseMemoryProperties()
        Try
            ' Cleared before being set to Nothing, so any other holder of the same list object
            ' also sees it empty.
            If DetailFaceAlamList IsNot Nothing Then
                DetailFaceAlamList.Clear()
                DetailFaceAlamList = Nothing
            End If

            ' The token sources are cancelled before the alarm thread is stopped, so work that
            ' observes the tokens is signalled first; the sources are neither disposed nor
            ' replaced here.
            If _CancelTokenLiveEventTab IsNot Nothing Then
                _CancelTokenLiveEventTab.Cancel()
            End If
            If _CancelTokenPastEventTab IsNot Nothing Then
                _CancelTokenPastEventTab.Cancel()
            End If
            Call StopAlertWorkspaceTimer()
            ' This also clears the running flags and resets IsLoadingDataPastEventTab.
            Call StopThreadGetAlarmBackground()
            'Clear data was searched
            If _LogMultiThreadGetThumbnailPastEvent IsNot Nothing Then
                ' The thumbnail logs and alarm caches are emptied with Clear rather than set to
                ' Nothing, so the fields keep their collections and later code that uses them
                ' finds them empty rather than Nothing.
                _LogMultiThreadGetThumbnailPastEvent.Clear()
            End If
            If _LocalAlarmPastEventThread IsNot Nothing Then
                _LocalAlarmPastEventThread.Clear()
            End If
            If _LocalCachePastAlarmModels IsNot Nothing Then
                _LocalCachePastAlarmModels.Clear()
            End If

            If _LogMultiThreadGetThumbnailLiveEvent IsNot Nothing Then
                _LogMultiThreadGetThumbnailLiveEvent.Clear()
            End If
            If _LocalAlarmItemLiveEventThread IsNot Nothing Then
                _LocalAlarmItemLiveEventThread.Clear()
            End If
            ' The search session ID and button name are cleared last, after the thread and timer
            ' that might read them have been stopped.
            _SearchSessionID = Nothing
            SearchButtonName = Nothing
        Catch ex As Exception
            Call WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Detaches this view model's handlers from each filter, camera and result model, then disposes
    ''' the model and sets it to Nothing. After that a model can no longer call back into this view
    ''' model, and its event delegates no longer reference it. RemoveHandler for a handler that is
    ''' not attached does nothing, so each block works whatever was subscribed. A single Try covers
    ''' every block, so an exception stops the remaining models from being detached.
    ''' </summary>
    Private Sub RemoveHandlerFilterControlModel()
        Try
            ' The time filter, the camera checked-changed events and every event model's filter
            ' change all lead to the same FilterItem_SelectionChanged handler.
            If SearchTimePastEventModel IsNot Nothing Then
                RemoveHandler SearchTimePastEventModel.OnHandleFilterItemSelectionChanged, AddressOf FilterItem_SelectionChanged
                SearchTimePastEventModel.Dispose()
                SearchTimePastEventModel = Nothing
            End If
            If CameraServerItemLiveModel IsNot Nothing Then
                RemoveHandler CameraServerItemLiveModel.OnHandleCameraItemCheckedChanged, AddressOf FilterItem_SelectionChanged
                CameraServerItemLiveModel.Dispose()
                CameraServerItemLiveModel = Nothing
            End If
            If CameraServerItem IsNot Nothing Then
                RemoveHandler CameraServerItem.OnHandleCameraItemCheckedChanged, AddressOf FilterItem_SelectionChanged
                CameraServerItem.Dispose()
                CameraServerItem = Nothing
            End If
            ' Each event model has two subscriptions, filter change and border refresh, and both
            ' are removed with the same method references that were used to add them.
            If FaceLiveEventModel IsNot Nothing Then
                RemoveHandler FaceLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler FaceLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                FaceLiveEventModel.Dispose()
                FaceLiveEventModel = Nothing
            End If
            If PeopleLiveEventModel IsNot Nothing Then
                RemoveHandler PeopleLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler PeopleLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                PeopleLiveEventModel.Dispose()
                PeopleLiveEventModel = Nothing
            End If
            If AIVMDLiveEventModel IsNot Nothing Then
                RemoveHandler AIVMDLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler AIVMDLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                AIVMDLiveEventModel.Dispose()
                AIVMDLiveEventModel = Nothing
            End If
            If SoundLiveEventModel IsNot Nothing Then
                RemoveHandler SoundLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler SoundLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                SoundLiveEventModel.Dispose()
                SoundLiveEventModel = Nothing
            End If
            If OccupancyLiveEventModel IsNot Nothing Then
                RemoveHandler OccupancyLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler OccupancyLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                OccupancyLiveEventModel.Dispose()
                OccupancyLiveEventModel = Nothing
            End If
            If VehicleLiveEventModel IsNot Nothing Then
                RemoveHandler VehicleLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler VehicleLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                VehicleLiveEventModel.Dispose()
                VehicleLiveEventModel = Nothing
            End If
            If AnomalyLiveEventModel IsNot Nothing Then
                RemoveHandler AnomalyLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler AnomalyLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                AnomalyLiveEventModel.Dispose()
                AnomalyLiveEventModel = Nothing
            End If

            If FacePastEventModel IsNot Nothing Then
                RemoveHandler FacePastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler FacePastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                FacePastEventModel.Dispose()
                FacePastEventModel = Nothing
            End If
            If PeoplePastEventModel IsNot Nothing Then
                RemoveHandler PeoplePastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler PeoplePastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                PeoplePastEventModel.Dispose()
                PeoplePastEventModel = Nothing
            End If
            If AIVMDPastEventModel IsNot Nothing Then
                RemoveHandler AIVMDPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler AIVMDPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                AIVMDPastEventModel.Dispose()
                AIVMDPastEventModel = Nothing
            End If
            If SoundPastEventModel IsNot Nothing Then
                RemoveHandler SoundPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler SoundPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                SoundPastEventModel.Dispose()
                SoundPastEventModel = Nothing
            End If
            If OccupancyPastEventModel IsNot Nothing Then
                RemoveHandler OccupancyPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler OccupancyPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                OccupancyPastEventModel.Dispose()
                OccupancyPastEventModel = Nothing
            End If
            If VehiclePastEventModel IsNot Nothing Then
                RemoveHandler VehiclePastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler VehiclePastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                VehiclePastEventModel.Dispose()
                VehiclePastEventModel = Nothing
            End If
            If AnomalyPastEventModel IsNot Nothing Then
                RemoveHandler AnomalyPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                RemoveHandler AnomalyPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
                AnomalyPastEventModel.Dispose()
                AnomalyPastEventModel = Nothing
            End If
            ' Handlers on the nested PluginMenuModel are removed as well, before the result model
            ' that holds it is disposed.
            If _LiveEventResultModel IsNot Nothing Then
                RemoveHandler _LiveEventResultModel.OnHandleGetDetailPeopleAlarmItem, AddressOf GetDetailPeopleAlarmItem
                RemoveHandler _LiveEventResultModel.OnHandleGetDetailVehicleAlarmItem, AddressOf GetDetailVehicleAlarmItem
                RemoveHandler _LiveEventResultModel.OnHandleValidPermissionWatchlist, AddressOf ValidPermissionWatchlist
                RemoveHandler _LiveEventResultModel.OnHandleGetAlarmEventList, AddressOf GetAlarmEventList
                RemoveHandler _LiveEventResultModel.OnHandleGetFaceControlTabSelected, AddressOf GetFaceControlTabSelected
                RemoveHandler _LiveEventResultModel.OnHandleGetStatusCameraByCameraID, AddressOf GetStatusCameraByCameraID
                RemoveHandler _LiveEventResultModel.OnHandleGetCameraByCameraID, AddressOf GetCameraByCameraID
                RemoveHandler _LiveEventResultModel.OnHandleGetCameraID, AddressOf GetCameraID
                RemoveHandler _LiveEventResultModel.OnHandleValidSearchingAlarm, AddressOf ValidSearchingLatestAlarm
                RemoveHandler _LiveEventResultModel.OnHandleGetDetailFaceAlarmItem, AddressOf GetDetailFaceAlarmItem
                RemoveHandler _LiveEventResultModel.PluginMenuModel.OnHandleDisplayAlertWorkspace, AddressOf DisplayAlertWorkspace
                RemoveHandler _LiveEventResultModel.PluginMenuModel.OnHandleGetCameraPeopleWatchlist, AddressOf GetCameraPeopleWatchlist
                RemoveHandler _LiveEventResultModel.OnHandleGetMatchingID, AddressOf GetFaceMatchingId
                LiveEventResultModel.Dispose()
                LiveEventResultModel = Nothing
            End If
            ' The past result model also has its search triggers (search button, load more and
            ' scroll) detached, along with the detail, permission and menu handlers it shares with
            ' the live model.
            If _PastEventResultModel IsNot Nothing Then
                RemoveHandler _PastEventResultModel.OnHandleGetDetailPeopleAlarmItem, AddressOf GetDetailPeopleAlarmItem
                RemoveHandler _PastEventResultModel.OnHandleGetDetailVehicleAlarmItem, AddressOf GetDetailVehicleAlarmItem
                RemoveHandler _PastEventResultModel.OnHandleValidPermissionWatchlist, AddressOf ValidPermissionWatchlist
                RemoveHandler _PastEventResultModel.OnHandleSearchAlarmBySearchButton, AddressOf SearchAlarmPastEventTab
                RemoveHandler _PastEventResultModel.OnHandleSearchAlarmByLoadMoreButton, AddressOf SearchAlarmByLoadMoreButton
                RemoveHandler _PastEventResultModel.OnHandleSearchAlarmByScrollChanged, AddressOf SearchAlarmByScrollChanged
                RemoveHandler _PastEventResultModel.PluginMenuModel.OnHandleDisplayAlertWorkspace, AddressOf DisplayAlertWorkspace
                RemoveHandler _PastEventResultModel.PluginMenuModel.OnHandleGetCameraPeopleWatchlist, AddressOf GetCameraPeopleWatchlist
                PastEventResultModel.Dispose()
                PastEventResultModel = Nothing
            End If
            ' The filter search model only has its preset handlers removed; it is not disposed or
            ' set to Nothing here, so ResizeItemSearch can still reach it.
            If _PastEventFilterSearchModel IsNot Nothing Then
                RemoveHandler _PastEventFilterSearchModel.OnHandleSetPresetItem, AddressOf SetPresetForCurrentUser
                RemoveHandler _PastEventFilterSearchModel.OnHandleRestorePresetItem, AddressOf RestorePresetByItem
            End If

        Catch ex As Exception
            Call WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' The teardown order matters. Handlers are removed and models disposed first, so no model
    ''' event reaches this view model during the rest of the teardown. Running work and caches are
    ''' released next, and the base class is disposed after that. These steps run whatever the value
    ''' of disposing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandlerFilterControlModel()
        ReleaseMemoryProperties()
        MyBase.Dispose(disposing)
        ' With -1 for both the minimum and the maximum, the Win32 SetProcessWorkingSetSize call
        ' asks Windows to trim the process working set, removing as many pages as it can. This
        ' affects the whole process, not only this view model.
        SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, -1, -1)
    End Sub
End Class
