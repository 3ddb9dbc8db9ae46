' Hosts the event monitor's live and past alarm tabs as a WPF user control. It binds each filter
' control (face, people, AIVMD, sound, vehicle, anomaly, other, occupancy, camera and server
' search) to a sub-model of an EventMonitorViewModel, and sizes the result grids and filter scroll
' areas from measured row heights. For the first instance, construction registers a Loaded handler
' that starts a BackgroundWorker; that worker builds a fresh view model on the UI thread, binds
' the controls and creates the event listener. Switching server in either tab runs two chained
' BackgroundWorkers: the first syncs the choice into the other tab, reconnects and rebuilds the
' screen, and its completion starts a second that refreshes the collection view and hides the
' loading overlay. Dispose releases the listener, the view model and every child control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.Windows.Threading

Public Class EventMonitorControl
    Implements IDisposable

    Public Event ReleaseMemoryPlugin()
    ''' <summary>
    ''' Current view model. LoadlFilterControlModel makes it Me.DataContext, so handlers that read
    ''' DataContext and handlers that read this field see the same object once binding has run. It
    ''' is replaced by the Loaded worker and by InitializeScreen.
    ''' </summary>
    Private _ViewModel As EventMonitorViewModel
    Private _CancelTokenSource As System.Threading.CancellationTokenSource
    Private timeRequestThumbnail As Integer = 1
    Public Shared featureUtils As PeopleFeatureUtils

    ''' <summary>
    ''' Created on the UI thread at the end of screen initialization. InitializeScreen disposes the
    ''' previous instance before replacing it, so one listener stays alive per control, and Dispose
    ''' releases it.
    ''' </summary>
    Private _EventListener As ASM300EventListenner

#Region "Private Member"

    ''' <summary>
    ''' When there is no current user, an error box is shown and the constructor returns before any
    ''' view model exists. The control then has no view model and no screen subscriptions, and
    ''' members that test _ViewModel for Nothing skip their work. The ByRef flag is only read here.
    ''' </summary>
    Public Sub New(ByRef isPortReceiveAlarmUsed As Boolean)

        InitializeComponent()
        If (String.IsNullOrEmpty(ASM300Service.CurrentUser)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ASM300AdministratorChangedError, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            Return
        End If

        ' Makes the SploadingModel overlay visible through a task that invokes back onto this
        ' control's dispatcher. The init worker's RunWorkerCompleted handler collapses the overlay
        ' again.
        Using cts As New System.Threading.CancellationTokenSource()
            Dim task = System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                        Me.Dispatcher.Invoke(Sub()
                                                                                                 SploadingModel.Visibility = Visibility.Visible
                                                                                             End Sub)
                                                                    End Sub, cts.Token, System.Threading.Tasks.TaskCreationOptions.None, System.Threading.Tasks.TaskScheduler.Current)
        End Using

        ' Provisional live-tab view model. For the first instance, the Loaded worker later
        ' replaces it with a new one and binds that one to the controls.
        _ViewModel = New EventMonitorViewModel(Constants.EventMonitorTabSelected.LiveEventTab)
        ' Registers the Loaded, Unloaded and child-control handlers, but only while the shared
        ' loaded flag is still clear.
        InitScreen()
        Utilities.InitCODProcess(True)

        ' Raised only after the view model and the screen subscriptions have been set up above.
        Plugin.IsReadyReceivedAlarm = True
        ' The caller reports through the ByRef argument that the alarm port is already in use. The
        ' dialog is shown through the application dispatcher so it opens on the UI thread.
        If isPortReceiveAlarmUsed Then
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Utilities.OpenSubWindowDialog(
                                                                 New MessageBoxUI(My.Resources.LivePortUnavailable, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
                                                  End Sub)
        End If
    End Sub

    ''' <summary>
    ''' VI workspace (PluginEventMonitorWorkspace): alarms come from the host, not the alarm port.
    ''' </summary>
    Public Sub New(currentLoginUser As String)
        ' Passes False, so the port-unavailable dialog in the main constructor is never shown on
        ' this path.
        Me.New(False)
    End Sub

    ''' <summary>
    ''' A face watchlist changed in the VI recording workspace: reload the registered faces.
    ''' </summary>
    Public Sub FaceWatchlistDataChanged(matchingListId As String, serverName As String)
        ' The null-conditional call makes a watchlist change that arrives before a view model
        ' exists do nothing.
        _ViewModel?.GetAllFaceRegisteredItem()
    End Sub

    ''' <summary>
    ''' VI playback tab: plays the first camera's recorder from startTime in the container.
    ''' </summary>
    Public Sub EventMonitor_GetVIPlaybackVideoPlayer(cameras As List(Of Integer), container As Panel, startTime As DateTime, endTime As DateTime, ByRef videoController As ElviVex.PluginSDK.IRecordedVideoController, ByRef videoStatus As ElviVex.PluginSDK.IRecordedVideoStatus, graphicsObjectID As Integer, isNewTab As Boolean)
        ' The shared flag is set before the recorder player is created. Only the first camera id
        ' is used, converted to a string for ConvertToCameraInfo. An empty list raises an
        ' out-of-range exception, which this method does not catch.
        VI_MultiAIPlugins.IsPlaybackFromPlugin = True
        container.Children.Add(VIPlayBackWindow.CreateRecorderPlayer(_ViewModel.ConvertToCameraInfo(CStr(cameras(0)), False), startTime))
    End Sub

    Public Sub EventMonitor_ReleaseVIPlaybackVideoPlayer(container As Panel, videoController As ElviVex.PluginSDK.IRecordedVideoController, videoStatus As ElviVex.PluginSDK.IRecordedVideoStatus)
        ' Removes the recorder player that EventMonitor_GetVIPlaybackVideoPlayer added to the same
        ' container.
        VIPlayBackWindow.ReleaseRecorderPlayer(container)
    End Sub

#End Region

#Region "Initialize Screen"

    ''' <summary>
    ''' Subscribes this control to its own Loaded/Unloaded events, to the past result report
    ''' request, and to every filter control's margin-reset event. Exceptions are only logged, so a
    ''' failure leaves the control without its Loaded-driven initialization.
    ''' </summary>
    Private Sub InitScreen()
        Try
            ' Plugin.IsPluginAlreadyLoaded is shared state. Once it is set, later instances skip
            ' every subscription below, including the Loaded handler that starts
            ' _InitializeScreen, so only the first instance builds its screen this way (the VI
            ' workspace clears the flag before it builds its control).
            If Not Plugin.IsPluginAlreadyLoaded Then
                ' Invoking on the application dispatcher lets the subscriptions run on the UI
                ' thread even when the control is constructed elsewhere.
                Application.Current.Dispatcher.Invoke(New Action(Sub()

                                                                     ' UserControl_Loaded starts the worker that builds
                                                                     ' the real view model and binds all filter controls,
                                                                     ' so without this subscription the screen stays
                                                                     ' unbound.
                                                                     AddHandler Loaded, AddressOf UserControl_Loaded
                                                                     AddHandler Unloaded, AddressOf UserControl_UnLoaded
                                                                     ' Export requests from the past result grid go
                                                                     ' through HandlePastEventMonitorReport, which checks
                                                                     ' the user's export permission first.
                                                                     AddHandler PastEventResultControl.OnHandleEventMonitorReport, AddressOf HandlePastEventMonitorReport
                                                                     ' Every live and past filter control raises the same
                                                                     ' margin-reset request. Each one resets
                                                                     ' ScrollViewerMargin to a top offset of -1, which
                                                                     ' the mouse-wheel handler sets to zero.
                                                                     AddHandler FacePastEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler PeoplePastEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler SoundPastEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler AIVMDPastEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler OtherPastEvent.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer

                                                                     AddHandler VehiclePastEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler FaceLiveEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler PeopleLiveEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler SoundLiveEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler AIVMDLiveEventControl.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer
                                                                     AddHandler OtherLiveEvent.OnHandleUpdateMaginScrollViewer, AddressOf UpdateMaginScrollViewer

                                                                 End Sub))
            End If
            Plugin.IsPluginAlreadyLoaded = True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' A new BackgroundWorker is created on every call, so IsBusy is always False here and the
    ''' worker always starts.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            _InitializeScreen = New BackgroundWorker()
            _InitializeScreen.WorkerSupportsCancellation = True
            If Not _InitializeScreen.IsBusy Then
                _InitializeScreen.RunWorkerAsync()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        ' Detached after the Try so it runs even when starting the worker fails. A later Loaded
        ' event, such as after the control is re-parented, therefore does not rebuild the screen
        ' again.
        RemoveHandler Loaded, AddressOf UserControl_Loaded
    End Sub

    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses below follow whichever worker instance is
    ''' assigned to the field.
    ''' </summary>
    Private WithEvents _InitializeScreen As BackgroundWorker

    ''' <summary>
    ''' BackgroundWorker raises DoWork with two arguments, so eventMonitor always takes its default
    ''' LiveEventTab here. Runs on a pool thread, waits 500 ms, then does all UI work inside one
    ''' dispatcher Invoke. Unlike InitializeScreen, it does not dispose the view model created by
    ''' the constructor.
    ''' </summary>
    Private Sub _InitializeScreen_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs, Optional eventMonitor As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.LiveEventTab) Handles _InitializeScreen.DoWork
        Try
            ' The cancellation check happens once, before the sleep. A cancel requested during the
            ' sleep is not seen.
            If (CType(sender, BackgroundWorker).CancellationPending) Then
                e.Cancel = True
            Else
                System.Threading.Thread.Sleep(500)
                ' Everything in this block runs on the UI thread. The nested Invoke calls are made
                ' from that same thread, so the dispatcher runs them at once, in order.
                Me.Dispatcher.Invoke(New Action(Sub()
                                                    ' Sizes are computed before the new view model
                                                    ' exists. EventMonitorSizeChanged tests _ViewModel,
                                                    ' so on this pass it reads the constructor's model.
                                                    Me.EventMonitorSizeChanged()
                                                    _ViewModel = New EventMonitorViewModel(eventMonitor)
                                                    ' Negative top margin -1, the same value used by
                                                    ' UpdateMaginScrollViewer and InitializeScreen.
                                                    _ViewModel.ScrollViewerMargin = New Thickness(0, -1, 0, 0)
                                                    Me.Dispatcher.Invoke(New Action(Sub()
                                                                                        ' Binds every filter and result control to the new
                                                                                        ' view model and sets Me.DataContext. The status
                                                                                        ' reset below depends on LiveEventResultModel being
                                                                                        ' bound first.
                                                                                        LoadlFilterControlModel()
                                                                                    End Sub))
                                                    Me.Dispatcher.Invoke(New Action(Sub()
                                                                                        _ViewModel.LiveEventResultModel.ResetFilterByStatus()
                                                                                    End Sub))

                                                    ' Created last, after the controls are bound, so
                                                    ' alarms it delivers find the new view model in
                                                    ' place.
                                                    _EventListener = New ASM300EventListenner()

                                                End Sub))
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub _InitializeScreen_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _InitializeScreen.ProgressChanged
    End Sub

    ''' <summary>
    ''' RunWorkerCompleted is raised after DoWork returns. It recalculates the live filter area and
    ''' hides the overlay that the constructor showed.
    ''' </summary>
    Private Sub _InitializeScreen_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _InitializeScreen.RunWorkerCompleted
        Me.Dispatcher.Invoke(New Action(Sub()
                                            LiveEventTabSizeChanged()
                                            SploadingModel.Visibility = Visibility.Collapsed
                                        End Sub))
    End Sub

    ''' <summary>
    ''' Called by any filter control. It assumes _ViewModel is set, which holds once construction
    ''' has passed the user check.
    ''' </summary>
    Private Sub UpdateMaginScrollViewer()
        _ViewModel.ScrollViewerMargin = New Thickness(0, -1, 0, 0)
    End Sub

    ''' <summary>
    ''' Rebuilds the screen for the given tab after a server switch. It detaches and disposes the
    ''' old view model, creates and binds a new one, then replaces the event listener.
    ''' RemoveHandlerElementModel must run before the old model is disposed or replaced, because it
    ''' reads _ViewModel to detach from its events.
    ''' </summary>
    Private Sub InitializeScreen(Optional eventMonitor As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.LiveEventTab)
        Try
            ' Sizing runs first, while the old model and its SelectedTab are still in place.
            Me.Dispatcher.Invoke(New Action(Sub()
                                                Me.EventMonitorSizeChanged()
                                            End Sub))

            If _ViewModel IsNot Nothing Then
                RemoveHandlerElementModel()
                _ViewModel.Dispose()
            End If
            ' The tab argument is given to the new model's constructor, so the rebuilt screen
            ' opens on the requested tab.
            _ViewModel = New EventMonitorViewModel(eventMonitor)
            _ViewModel.ScrollViewerMargin = New Thickness(0, -1, 0, 0)
            Me.Dispatcher.Invoke(New Action(Sub()
                                                LoadlFilterControlModel()
                                            End Sub))
            Me.Dispatcher.Invoke(New Action(Sub()
                                                _ViewModel.LiveEventResultModel.ResetFilterByStatus()
                                            End Sub))

            ' The old listener is disposed before the new one is created, so two listeners never
            ' run at once for this control.
            If _EventListener IsNot Nothing Then
                _EventListener.Dispose()
            End If
            _EventListener = New ASM300EventListenner()

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Binds each filter control's DataContext to the matching sub-model and subscribes this
    ''' control to their events. Sub-models that are Nothing are skipped, and their controls keep
    ''' whatever DataContext they had. Called on every rebuild, so it removes its earlier
    ''' subscriptions first.
    ''' </summary>
    Private Sub LoadlFilterControlModel()
        Try
            If (_ViewModel Is Nothing) Then
                Return
            End If
            ' AddHandler adds another delegate each time it runs. Removing first keeps each
            ' handler subscribed once across repeated rebuilds.
            RemoveFilterControlHandlers()
            ' The view model asks for the rows currently shown through this event, and
            ' HandleGetCurrentViewData fills its ByRef list.
            AddHandler _ViewModel.OnHandleGetCurrentViewData, AddressOf HandleGetCurrentViewData
            If _ViewModel.SearchTimePastEventModel IsNot Nothing Then
                SearchTimePastEvent.DataContext = _ViewModel.SearchTimePastEventModel
            End If
            If _ViewModel.CameraServerItemLiveModel IsNot Nothing Then
                CameraSearchLiveEventControl.DataContext = _ViewModel.CameraServerItemLiveModel
                ' Removing before adding keeps exactly one preference subscription on the camera
                ' search control across rebuilds.
                CameraSearchLiveEventControl.RemovePreferenceHandler()
                CameraSearchLiveEventControl.AddPreferenceHandler()
            End If
            If _ViewModel.CameraServerItem IsNot Nothing Then
                CameraSearchPastEventControl.DataContext = _ViewModel.CameraServerItem
            End If
            If _ViewModel.FaceLiveEventModel IsNot Nothing Then
                FaceLiveEventControl.DataContext = _ViewModel.FaceLiveEventModel
                AddHandler FaceLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.PeopleLiveEventModel IsNot Nothing Then
                PeopleLiveEventControl.DataContext = _ViewModel.PeopleLiveEventModel
                AddHandler PeopleLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.AIVMDLiveEventModel IsNot Nothing Then
                AIVMDLiveEventControl.DataContext = _ViewModel.AIVMDLiveEventModel
                AddHandler AIVMDLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.SoundLiveEventModel IsNot Nothing Then
                SoundLiveEventControl.DataContext = _ViewModel.SoundLiveEventModel
                AddHandler SoundLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            ' The occupancy controls get a data context but no border-brush handler, unlike the
            ' other filter kinds.
            If _ViewModel.OccupancyLiveEventModel IsNot Nothing Then
                OccupancyLiveEventControl.DataContext = _ViewModel.OccupancyLiveEventModel
            End If
            If _ViewModel.OtherLiveEventModel IsNot Nothing Then
                OtherLiveEvent.DataContext = _ViewModel.OtherLiveEventModel
                AddHandler OtherLiveEvent.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.VehicleLiveEventModel IsNot Nothing Then
                VehicleLiveEventControl.DataContext = _ViewModel.VehicleLiveEventModel
                AddHandler VehicleLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If (_ViewModel.AnomalyLiveEventModel IsNot Nothing) Then
                AnomalyLiveEventControl.DataContext = _ViewModel.AnomalyLiveEventModel
                AddHandler AnomalyLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If

            ' The result controls and their menus are bound without a Nothing check, so
            ' LiveEventResultModel, PastEventResultModel and their PluginMenuModel must exist. A
            ' NullReferenceException here is logged by the catch, and all the steps after it are
            ' skipped.
            LiveEventResultControl.DataContext = _ViewModel.LiveEventResultModel
            LiveEventResultControl.LiveEventMenuSetting.DataContext = _ViewModel.LiveEventResultModel.PluginMenuModel
            ' The shared version and connection flags are copied into both menus once per bind.
            ' Nothing in this code pushes later changes to them.
            _ViewModel.LiveEventResultModel.PluginMenuModel.HasNotificationNewerVersion = AIPluginViewModel.HasNotificationNewerVersion
            _ViewModel.LiveEventResultModel.PluginMenuModel.HasInternetConnection = AIPluginViewModel.HasInternetConnection
            PastEventResultControl.DataContext = _ViewModel.PastEventResultModel
            PastEventResultControl.PastEventMenuReportControl.DataContext = _ViewModel.PastEventResultModel
            PastEventResultControl.PastEventMenuSetting.DataContext = _ViewModel.PastEventResultModel.PluginMenuModel
            _ViewModel.PastEventResultModel.PluginMenuModel.HasNotificationNewerVersion = AIPluginViewModel.HasNotificationNewerVersion
            _ViewModel.PastEventResultModel.PluginMenuModel.HasInternetConnection = AIPluginViewModel.HasInternetConnection
            If (_ViewModel.PastEventFilterSearchModel IsNot Nothing) Then
                PastEventFilterSearch.DataContext = _ViewModel.PastEventFilterSearchModel
            End If
            If _ViewModel.FacePastEventModel IsNot Nothing Then
                FacePastEventControl.DataContext = _ViewModel.FacePastEventModel
                AddHandler FacePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If

            If _ViewModel.PeoplePastEventModel IsNot Nothing Then
                PeoplePastEventControl.DataContext = _ViewModel.PeoplePastEventModel
                AddHandler PeoplePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.AIVMDPastEventModel IsNot Nothing Then
                AIVMDPastEventControl.DataContext = _ViewModel.AIVMDPastEventModel
                AddHandler AIVMDPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.SoundPastEventModel IsNot Nothing Then
                SoundPastEventControl.DataContext = _ViewModel.SoundPastEventModel
                AddHandler SoundPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.OccupancyPastEventModel IsNot Nothing Then
                OccupancyPastEventControl.DataContext = _ViewModel.OccupancyPastEventModel
            End If

            If _ViewModel.OtherPastEventModel IsNot Nothing Then
                OtherPastEvent.DataContext = _ViewModel.OtherPastEventModel
                AddHandler OtherPastEvent.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If
            If _ViewModel.VehiclePastEventModel IsNot Nothing Then
                VehiclePastEventControl.DataContext = _ViewModel.VehiclePastEventModel
                AddHandler VehiclePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If

            If (_ViewModel.AnomalyPastEventModel IsNot Nothing) Then
                AnomalyPastEventControl.DataContext = _ViewModel.AnomalyPastEventModel
                AddHandler AnomalyPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            End If


            ' The camera search controls are subscribed unconditionally, unlike the server search
            ' controls below.
            AddHandler CameraSearchLiveEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
            AddHandler CameraSearchLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor

            AddHandler CameraSearchPastEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
            AddHandler CameraSearchPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor


            ' CType returns Nothing when DataContext is Nothing, so the server search controls are
            ' wired only once they carry a ServerSearchViewModel. A DataContext of any other type
            ' raises an InvalidCastException, which the catch logs.
            If CType(ServerSearchPastEventControl.DataContext, ServerSearchViewModel) IsNot Nothing Then
                AddHandler ServerSearchPastEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
                AddHandler ServerSearchPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor

                ' A server picked in the past tab starts the past-tab switch chain.
                AddHandler ServerSearchPastEventControl.OnHandleServerSelectionChanged, AddressOf PastEventSelectServerSearchActivedTab

            End If

            If CType(ServerSearchLiveEventControl.DataContext, ServerSearchViewModel) IsNot Nothing Then
                AddHandler ServerSearchLiveEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
                AddHandler ServerSearchLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor

                ' A server picked in the live tab starts the live-tab switch chain.
                AddHandler ServerSearchLiveEventControl.OnHandleServerSelectionChanged, AddressOf LiveEventSelectServerSearchActivedTab

            End If

            AddHandler LiveEventResultControl.OnHandleGetStatus, AddressOf FilterControl_GetStatus
            AddHandler _ViewModel.OnHandleEventMonitorSizeChanged, AddressOf EventMonitorSizeChanged
            AddHandler _ViewModel.OnHandleScrollToTop, AddressOf ListAlarmResult_ScrollTop
            AddHandler _ViewModel.OnHandleRefreshBorderBrushColor, AddressOf FilterControl_RefreshBorderBrushColor
            ' DataContext is set only here. Handlers that check the DataContext type, such as the
            ' buttons and FilterControl_GetStatus, do nothing until binding has reached this
            ' point.
            Me.DataContext = _ViewModel
            ' Sizes are recalculated now that SelectedTab comes from the new model.
            EventMonitorSizeChanged()
            EnableControl()
            ' The latest alarms and saved presets load only after all controls are bound. The
            ' initialized flag is set last.
            _ViewModel.SearchLatestAlamByConfig()
            _ViewModel.LoadPreset()
            _ViewModel.IsInitializeModel = True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try
    End Sub


    ''' <summary>
    ''' Mirrors the control subscriptions made in LoadlFilterControlModel. A subscription added
    ''' there without its removal here would be duplicated on every rebuild. The view model
    ''' subscriptions are detached separately, in RemoveHandlerElementModel.
    ''' </summary>
    Private Sub RemoveFilterControlHandlers()
        RemoveHandler FaceLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler PeopleLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler AIVMDLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler SoundLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler OtherLiveEvent.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler VehicleLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler AnomalyLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler FacePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler PeoplePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler AIVMDPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler SoundPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler OtherPastEvent.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler VehiclePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler AnomalyPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler CameraSearchLiveEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
        RemoveHandler CameraSearchLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler CameraSearchPastEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
        RemoveHandler CameraSearchPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler ServerSearchPastEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
        RemoveHandler ServerSearchPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler ServerSearchPastEventControl.OnHandleServerSelectionChanged, AddressOf PastEventSelectServerSearchActivedTab
        RemoveHandler ServerSearchLiveEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
        RemoveHandler ServerSearchLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
        RemoveHandler ServerSearchLiveEventControl.OnHandleServerSelectionChanged, AddressOf LiveEventSelectServerSearchActivedTab
        RemoveHandler LiveEventResultControl.OnHandleGetStatus, AddressOf FilterControl_GetStatus
    End Sub

    ''' <summary>
    ''' When the multi-server live alarm mode is on, the live tab's toggles, alarm popups, category
    ''' and watchlist buttons, apply/clear buttons and the expand button are disabled or collapsed.
    ''' The past tab is untouched. The method only disables, so a call with the mode off restores
    ''' nothing.
    ''' </summary>
    Private Sub EnableControl()
        If Utilities.GetShowMultiServerLiveAlarm Then
            OccupancyLiveEventControl.BtnOccupancyToggle.IsEnabled = False

            SoundLiveEventControl.SoundAlarmButtonPopup.Visibility = Visibility.Collapsed
            SoundLiveEventControl.BtnSoundToggle.IsEnabled = False

            AIVMDLiveEventControl.AIVMDAlarmButtonPopup.Visibility = Visibility.Collapsed
            AIVMDLiveEventControl.BtnAIVMDToggle.IsEnabled = False
            PeopleLiveEventControl.BtnPeopleToggle.IsEnabled = False
            PeopleLiveEventControl.PeopleAlarmButtonPopup.Visibility = Visibility.Collapsed
            AIVMDLiveEventControl.AIVMDAlarmButtonPopup.Visibility = Visibility.Collapsed
            FaceLiveEventControl.FaceAlarmButtonPopup.Visibility = Visibility.Collapsed
            FaceLiveEventControl.BtnFaceToggle.IsEnabled = False
            FaceLiveEventControl.btnFaceCategory.IsEnabled = False
            FaceLiveEventControl.btnFaceWatchlist.IsEnabled = False

            CameraSearchLiveEventControl.BtnIconCameraServer.Visibility = Visibility.Collapsed
            ServerSearchLiveEventControl.BtnIconCameraServer.Visibility = Visibility.Collapsed
            BtnApply.Visibility = Visibility.Collapsed
            BtnClear.Visibility = Visibility.Collapsed
            WatclistSetupButtonLive.IsEnabled = False
            BtnLiveExpandLive.IsEnabled = False

            VehicleLiveEventControl.BtnVehicleToggle.IsEnabled = False
            VehicleLiveEventControl.VehicleAlarmButtonPopup.Visibility = Visibility.Collapsed
            AnomalyLiveEventControl.btnSwitch.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Replaces the caller's ByRef list with the rows from whichever result control matches the
    ''' requested tab.
    ''' </summary>
    Private Sub HandleGetCurrentViewData(liveTab As Boolean, ByRef data As List(Of AlarmItemViewModel))
        If liveTab Then
            data = LiveEventResultControl.GetCurrentViewData()
        Else
            data = PastEventResultControl.GetCurrentViewData()
        End If
    End Sub

    Private Sub ListAlarmResult_ScrollTop()
        ' Looks for the first ScrollViewer under the past result grid. Before the grid is in the
        ' visual tree none is found, and the call does nothing.
        Dim scrollBar = Utilities.FindVisualChild(Of ScrollViewer)(PastEventResultControl.gridAlarmResult)
        If scrollBar IsNot Nothing Then
            scrollBar.ScrollToTop()
        End If
    End Sub
    Private Sub FilterControl_GetStatus(ByRef dictionaryStatusList As Dictionary(Of Constants.SystemType, Boolean))
        ' The exact-type test means the ByRef dictionary is left unchanged unless DataContext is
        ' an EventMonitorViewModel itself. A subclass would not match.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) Then
            dictionaryStatusList = CType(Me.DataContext, EventMonitorViewModel).GetFilterControlStatus()
        End If
    End Sub
    ''' <summary>
    ''' Asks the view model which control sits next to the sender on the selected tab. When that
    ''' target is _None, nothing changes. Otherwise the target always gets a bottom border, and the
    ''' sender gets a right border while its popup is open and a bottom border once it closes.
    ''' </summary>
    Private Sub FilterControl_UpdateBorderBrushColor(IsOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
        If _ViewModel IsNot Nothing Then
            Dim targetFilterControl = _ViewModel.FindFilterControlTarget(filterControl, _ViewModel.SelectedTab)
            If (targetFilterControl <> Constants.FilterSearchItemType._None) Then
                If IsOpenPopup Then
                    _ViewModel.UpdateFilterControlBorderBrush(targetFilterControl, Constants.FilterBorderThicknessStyle.Bottom, _ViewModel.SelectedTab)
                    _ViewModel.UpdateFilterControlBorderBrush(filterControl, Constants.FilterBorderThicknessStyle.Right, _ViewModel.SelectedTab)
                Else
                    _ViewModel.UpdateFilterControlBorderBrush(targetFilterControl, Constants.FilterBorderThicknessStyle.Bottom, _ViewModel.SelectedTab)
                    _ViewModel.UpdateFilterControlBorderBrush(filterControl, Constants.FilterBorderThicknessStyle.Bottom, _ViewModel.SelectedTab)
                End If


            End If
        End If
    End Sub
    ''' <summary>
    ''' Reports the on-screen placement of the active tab's result control so filter popups can
    ''' position themselves. For any other tab value, rect is left as the caller passed it.
    ''' </summary>
    Private Sub EventMonitorControl_RenderPositionLayout(ByRef rect As Rect)
        Select Case _ViewModel.SelectedTab
            Case Constants.EventMonitorTabSelected.LiveEventTab
                rect = Utilities.GetAbsolutePlacement(LiveEventResultControl, True)
            Case Constants.EventMonitorTabSelected.PastEventTab
                rect = Utilities.GetAbsolutePlacement(PastEventResultControl, True)
        End Select
    End Sub
    ''' <summary>
    ''' Detaches, disposes and clears each child filter and result control, in the order live
    ''' filters, past filters, past result, live result. One Try wraps all of it, so an exception
    ''' stops the remaining steps and is only logged.
    ''' </summary>
    Private Sub RemoveHandlerElementControl()
        Try
            RemoveHandler CameraSearchLiveEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
            RemoveHandler CameraSearchLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            CameraSearchLiveEventControl.RemovePreferenceHandler()
            CameraSearchLiveEventControl.Dispose()
            ' Once the generated field is Nothing, code that still touches it would fail. Removing
            ' the handlers first keeps child events from calling back into this control.
            CameraSearchLiveEventControl = Nothing
            RemoveHandler FaceLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            FaceLiveEventControl.Dispose()
            FaceLiveEventControl = Nothing
            RemoveHandler PeopleLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            PeopleLiveEventControl.Dispose()
            PeopleLiveEventControl = Nothing
            RemoveHandler AIVMDLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            AIVMDLiveEventControl.Dispose()
            AIVMDLiveEventControl = Nothing
            RemoveHandler SoundLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            SoundLiveEventControl.Dispose()
            SoundLiveEventControl = Nothing

            RemoveHandler OtherLiveEvent.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            OtherLiveEvent.Dispose()
            OtherLiveEvent = Nothing
            RemoveHandler VehicleLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            VehicleLiveEventControl.Dispose()
            VehicleLiveEventControl = Nothing
            RemoveHandler AnomalyLiveEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            AnomalyLiveEventControl.Dispose()
            AnomalyLiveEventControl = Nothing

            SearchTimePastEvent.Dispose()
            SearchTimePastEvent = Nothing
            RemoveHandler CameraSearchPastEventControl.OnHandleRenderPositionLayout, AddressOf EventMonitorControl_RenderPositionLayout
            RemoveHandler CameraSearchPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            CameraSearchPastEventControl.Dispose()
            CameraSearchPastEventControl = Nothing
            RemoveHandler FacePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            FacePastEventControl.Dispose()
            FacePastEventControl = Nothing
            RemoveHandler PeoplePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            PeoplePastEventControl.Dispose()
            PeoplePastEventControl = Nothing
            RemoveHandler AIVMDPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            AIVMDPastEventControl.Dispose()
            AIVMDPastEventControl = Nothing
            RemoveHandler SoundPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            SoundPastEventControl.Dispose()
            SoundPastEventControl = Nothing
            RemoveHandler OtherPastEvent.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            OtherPastEvent.Dispose()
            OtherPastEvent = Nothing
            RemoveHandler VehiclePastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            VehiclePastEventControl.Dispose()
            VehiclePastEventControl = Nothing
            RemoveHandler AnomalyPastEventControl.OnHandleUpdateBorderBrushColor, AddressOf FilterControl_UpdateBorderBrushColor
            AnomalyPastEventControl.Dispose()
            AnomalyPastEventControl = Nothing
            RemoveHandler PastEventResultControl.OnHandleEventMonitorReport, AddressOf HandlePastEventMonitorReport
            PastEventResultControl.Dispose()
            PastEventResultControl = Nothing
            RemoveHandler LiveEventResultControl.OnHandleGetStatus, AddressOf FilterControl_GetStatus
            LiveEventResultControl.Dispose()
            LiveEventResultControl = Nothing
            ' Only the selection-changed handlers are removed from the server search controls.
            ' Those two controls are not disposed here.
            RemoveHandler ServerSearchPastEventControl.OnHandleServerSelectionChanged, AddressOf PastEventSelectServerSearchActivedTab
            RemoveHandler ServerSearchLiveEventControl.OnHandleServerSelectionChanged, AddressOf LiveEventSelectServerSearchActivedTab
        Catch ex As Exception

            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Detaches this control from the four events of the current _ViewModel. It must run while the
    ''' field still holds that model, before it is replaced or set to Nothing.
    ''' </summary>
    Private Sub RemoveHandlerElementModel()
        RemoveHandler _ViewModel.OnHandleEventMonitorSizeChanged, AddressOf EventMonitorSizeChanged
        RemoveHandler _ViewModel.OnHandleRefreshBorderBrushColor, AddressOf FilterControl_RefreshBorderBrushColor
        RemoveHandler _ViewModel.OnHandleScrollToTop, AddressOf ListAlarmResult_ScrollTop
        RemoveHandler _ViewModel.OnHandleGetCurrentViewData, AddressOf HandleGetCurrentViewData
    End Sub
    ''' <summary>
    ''' Routes a border refresh to the filter control of the given system type on the active tab.
    ''' System types without a case here fall through with no action.
    ''' </summary>
    Private Sub FilterControl_RefreshBorderBrushColor(systemType As Constants.SystemType)
        If _ViewModel IsNot Nothing Then
            Select Case _ViewModel.SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab
                    Select Case systemType
                        Case Constants.SystemType.Face
                            FaceLiveEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.People
                            PeopleLiveEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.Aivmd
                            AIVMDLiveEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.Sound
                            SoundLiveEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.Vehicle
                            VehicleLiveEventControl.RefreshFilterBorder()
                    End Select
                Case Constants.EventMonitorTabSelected.PastEventTab
                    Select Case systemType
                        Case Constants.SystemType.Face
                            FacePastEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.People
                            PeoplePastEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.Aivmd
                            AIVMDPastEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.Sound
                            SoundPastEventControl.RefreshFilterBorder()
                        Case Constants.SystemType.Vehicle
                            VehiclePastEventControl.RefreshFilterBorder()
                    End Select

            End Select
        End If
    End Sub
    Private Sub UserControl_UnLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    End Sub

    ''' <summary>
    ''' Any size change of the control recomputes all result and filter heights.
    ''' </summary>
    Private Sub UserControl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Me.EventMonitorSizeChanged()
    End Sub

    ''' <summary>
    ''' The past result grid height is GridResult height minus the menu row, the bottom row and 15.
    ''' It is applied only on the past tab. The live grid height is GridResult height minus the menu
    ''' row and 35, applied only when positive. Example: GridResult 800, menu row unmeasured so 50,
    ''' bottom row 40: past = 800-50-40-15 = 695 and live = 800-50-35 = 715.
    ''' </summary>
    Private Sub EventMonitorSizeChanged()
        Try
            ' Invoked on the application dispatcher so the method also works when a view model
            ' event raises it off the UI thread.
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                 Dim gridResultPastEventHeight As Double

                                                                 gridResultPastEventHeight = GridResult.ActualHeight
                                                                 Dim menuRowHeight = PastEventResultControl.GridResult.RowDefinitions(0).ActualHeight
                                                                 Dim bottomResultRowHeight = PastEventResultControl.GridResult.RowDefinitions(2).ActualHeight
                                                                 ' Before layout measures the menu row its height is
                                                                 ' 0, so 50 is used in its place.
                                                                 If menuRowHeight = 0 Then
                                                                     menuRowHeight = 50
                                                                 End If
                                                                 Dim newGridPatstEventHeight = gridResultPastEventHeight - menuRowHeight - bottomResultRowHeight - 15
                                                                 If _ViewModel IsNot Nothing AndAlso _ViewModel.SelectedTab = Constants.EventMonitorTabSelected.PastEventTab Then
                                                                     PastEventResultControl.gridAlarmResult.Height = newGridPatstEventHeight
                                                                 End If

                                                                 Dim newGridLiveEventHeight = gridResultPastEventHeight - menuRowHeight - 35
                                                                 If newGridLiveEventHeight > 0 Then
                                                                     LiveEventResultControl.gridLiveResult.Height = gridResultPastEventHeight - menuRowHeight - 35
                                                                 End If
                                                                 ' Both tab filter areas are resized on every call,
                                                                 ' whichever tab is selected.
                                                                 LiveEventTabSizeChanged()
                                                                 PastEventTabSizeChanged()

                                                             End Sub))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Filter scroll height for the live tab: tab height minus the header, optional multi-server
    ''' row, server search row and multi-search row, minus 14 per counted row, minus 7. Zero heights
    ''' are replaced by 84, 61 and 80, so all three checks below pass and the count is always 4.
    ''' Example: tab 900, nothing measured, multi-server off: 900-84-0-61-80-4*14-7 = 612.
    ''' </summary>
    Public Sub LiveEventTabSizeChanged()
        Dim gridMainHeight = ControlTabName.ActualHeight

        Dim gridHeaderLiveEvent As Double = GridLiveEvent.RowDefinitions(0).ActualHeight
        If gridHeaderLiveEvent = 0 Then
            gridHeaderLiveEvent = 84
        End If

        Dim gridSearchServerLiveEvent As Double = GridLiveEvent.RowDefinitions(2).ActualHeight
        If gridSearchServerLiveEvent = 0 Then
            gridSearchServerLiveEvent = 61
        End If

        Dim gridSearchServerMultiLiveEvent As Double = GridLiveEvent.RowDefinitions(4).ActualHeight

        If gridSearchServerMultiLiveEvent = 0 Then
            gridSearchServerMultiLiveEvent = 80
        End If

        Dim countVisibleRowDefinition As Integer = 0
        If gridHeaderLiveEvent > 0 Then
            countVisibleRowDefinition += 1
        End If
        If gridSearchServerLiveEvent > 0 Then
            countVisibleRowDefinition += 1
        End If
        If gridSearchServerMultiLiveEvent > 0 Then
            countVisibleRowDefinition += 1
        End If

        Dim isShowMultiServerSelect As Integer = 0
        If PluginConfigUtils.IsShowMultiServerSelect Then
            ' The multi-server row is read from the plugin config here, while the past tab reads
            ' the view model's flag. The height is stored in an Integer, so a fractional row
            ' height is rounded. Unlike on the past tab, this row does not add to the row count.
            isShowMultiServerSelect = IIf(GridLiveEvent.RowDefinitions(1).ActualHeight > 0, GridLiveEvent.RowDefinitions(1).ActualHeight, 61)
        End If
        ' One extra row is always counted, for 14 more pixels of spacing.
        countVisibleRowDefinition += 1
        Dim newSCrollFilterHeight = gridMainHeight - gridHeaderLiveEvent - isShowMultiServerSelect - gridSearchServerLiveEvent - gridSearchServerMultiLiveEvent - countVisibleRowDefinition * 14 - 7
        ' Only a positive result is applied. Otherwise the scroll area keeps its previous height.
        If newSCrollFilterHeight > 0 Then
            ScrollFilterLiveEvent.Height = newSCrollFilterHeight
        End If
    End Sub

    ''' <summary>
    ''' True while a live-tab switch chain is running; the refresh worker's completion clears it. It
    ''' is also set briefly while the past-tab chain sets the live selection, so the selection
    ''' change that causes returns early here instead of starting a second switch.
    ''' </summary>
    Private _IsChangeServerLiveEvent As Boolean = False

    ''' <summary>
    ''' Starts a live-tab server switch unless one is already running. It refreshes the version
    ''' notification setting, shows the overlay and starts the change worker. The flag stays True
    ''' until _RefreshLiveEventDataThread completes.
    ''' </summary>
    Private Sub LiveEventSelectServerSearchActivedTab()
        If (_IsChangeServerLiveEvent = True) Then
            Return
        End If
        _IsChangeServerLiveEvent = True
        Try
            AIPluginViewModel.VersionSettingItem = AIPluginViewModel.SettingNotificationUpgradeVersion()
            Using cts As New System.Threading.CancellationTokenSource()
                Dim task = System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                            Me.Dispatcher.Invoke(Sub()
                                                                                                     SploadingModel.Visibility = Visibility.Visible
                                                                                                 End Sub)
                                                                        End Sub, cts.Token, System.Threading.Tasks.TaskCreationOptions.None, System.Threading.Tasks.TaskScheduler.Current)
            End Using

            ' A new worker is created for each switch, so IsBusy is always False at this point.
            _ChangeServerLiveEventTabThread = New BackgroundWorker()
            _ChangeServerLiveEventTabThread.WorkerSupportsCancellation = True
            If Not _ChangeServerLiveEventTabThread.IsBusy Then
                _ChangeServerLiveEventTabThread.RunWorkerAsync()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the "LiveAlarmsSource" view so its sorting and filtering are applied again to the
    ''' rebuilt data. If the resource is missing, CType yields Nothing and the resulting exception
    ''' is logged.
    ''' </summary>
    Private Sub RefreshLiveEventData()
        Try
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                 Dim view = CType(LiveEventResultControl.Resources("LiveAlarmsSource"), CollectionViewSource)
                                                                 view.View.Refresh()
                                                             End Sub))
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private WithEvents _ChangeServerLiveEventTabThread As BackgroundWorker

    ''' <summary>
    ''' Waits 800 ms, then queues the switch on the UI thread. BeginInvoke returns at once, so
    ''' DoWork ends right after the sleep. RunWorkerCompleted, and the refresh worker it starts, can
    ''' therefore run before the queued block or the reconnect inside it.
    ''' </summary>
    Private Sub _ChangeServerLiveEventTabThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _ChangeServerLiveEventTabThread.DoWork
        Try
            If (CType(sender, BackgroundWorker).CancellationPending) Then
                e.Cancel = True
            Else
                System.Threading.Thread.Sleep(800)
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               ServerSearchLiveEventControl.MultiServerPopup.IsOpen = False
                                                               Dim serverSearchVM = CType(ServerSearchLiveEventControl.DataContext, ServerSearchViewModel)
                                                               If serverSearchVM IsNot Nothing Then
                                                                   ' With no server selected, nothing further happens.
                                                                   ' The overlay is still hidden later by the refresh
                                                                   ' chain.
                                                                   Dim serverLiveEventItem = serverSearchVM.ServerItemSelected
                                                                   If serverLiveEventItem IsNot Nothing Then
                                                                       serverSearchVM.CurrentServerName = serverLiveEventItem.AIServer.ServerName
                                                                       If _ViewModel IsNot Nothing Then
                                                                           ' The old model's latest-alarm polling stops before
                                                                           ' the screen is reset and rebuilt for the new
                                                                           ' server.
                                                                           _ViewModel.PastEventResultModel.ShowSearchButtonCenter = False
                                                                           _ViewModel.StopThreadGetLatestAlarm()
                                                                       End If
                                                                       ' ResetMonitorEvent works on DataContext, which is
                                                                       ' the same model as _ViewModel once binding has run.
                                                                       ResetMonitorEvent()
                                                                       Dim serverPastEventVM = CType(ServerSearchPastEventControl.DataContext, ServerSearchViewModel)
                                                                       serverPastEventVM.CurrentServerName = serverLiveEventItem.AIServer.ServerName
                                                                       ' The flag makes
                                                                       ' PastEventSelectServerSearchActivedTab return early
                                                                       ' if setting the past selection raises its change
                                                                       ' event, so the live switch does not trigger a past
                                                                       ' switch.
                                                                       _IsChangeServerPastEvent = True
                                                                       ' Matches by ServerName with String.Equals, which is
                                                                       ' case-sensitive. If the past list has no such
                                                                       ' server, FirstOrDefault leaves the past selection
                                                                       ' as Nothing.
                                                                       serverPastEventVM.ServerItemSelected = serverPastEventVM.ServerConnections.Where(Function(s) s.AIServer.ServerName.Equals(serverLiveEventItem.AIServer.ServerName)).FirstOrDefault()
                                                                       _IsChangeServerPastEvent = False


                                                                       ' Queued at Loaded priority, so it runs after
                                                                       ' pending normal, data-binding and render work,
                                                                       ' including the blocks queued above. The selected
                                                                       ' item is passed as the argument. The screen is
                                                                       ' rebuilt for the live tab only when the connection
                                                                       ' succeeds; otherwise the current screen stays.
                                                                       Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, Async Sub(serverItem)
                                                                                                                                                 If serverItem IsNot Nothing Then
                                                                                                                                                     Dim loadCameraResult = Await ResponseWrapper.InitAIServerConnection(serverItem.AIServer)
                                                                                                                                                     If loadCameraResult Then
                                                                                                                                                         Me.InitializeScreen(Constants.EventMonitorTabSelected.LiveEventTab)
                                                                                                                                                     End If
                                                                                                                                                 End If
                                                                                                                                             End Sub, serverLiveEventItem)


                                                                       ' Runs right away on the current model, before the
                                                                       ' queued rebuild replaces it. The rebuilt model gets
                                                                       ' the live tab through its constructor.
                                                                       _ViewModel.SelectedTab = Constants.EventMonitorTabSelected.LiveEventTab
                                                                   End If
                                                               End If
                                                           End Sub)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub _ChangeServerLiveEventTabThread_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _ChangeServerLiveEventTabThread.ProgressChanged
    End Sub

    ''' <summary>
    ''' Starts the second stage, which refreshes the live view and finally hides the overlay and
    ''' clears the switch flag.
    ''' </summary>
    Private Sub _ChangeServerLiveEventTabThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _ChangeServerLiveEventTabThread.RunWorkerCompleted
        Me.Dispatcher.Invoke(New Action(Sub()
                                            _RefreshLiveEventDataThread = New BackgroundWorker()
                                            _RefreshLiveEventDataThread.WorkerSupportsCancellation = True
                                            If Not _RefreshLiveEventDataThread.IsBusy Then
                                                _RefreshLiveEventDataThread.RunWorkerAsync()
                                            End If
                                        End Sub))
    End Sub

    Private WithEvents _RefreshLiveEventDataThread As BackgroundWorker

    ''' <summary>
    ''' eventMonitor keeps its default because DoWork is raised with two arguments. After 500 ms,
    ''' the live filter area is resized and the live collection view refreshed on the UI thread.
    ''' </summary>
    Private Sub _RefreshLiveEventDataThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs, Optional eventMonitor As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.LiveEventTab) Handles _RefreshLiveEventDataThread.DoWork
        Try
            If (CType(sender, BackgroundWorker).CancellationPending) Then
                e.Cancel = True
            Else
                System.Threading.Thread.Sleep(500)
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               Me.LiveEventTabSizeChanged()

                                                               Me.RefreshLiveEventData()
                                                           End Sub)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub _RefreshLiveEventDataThread_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _RefreshLiveEventDataThread.ProgressChanged
    End Sub

    ''' <summary>
    ''' Ends the live switch. The overlay is hidden and new live server selections are accepted
    ''' again.
    ''' </summary>
    Private Sub _RefreshLiveEventDataThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _RefreshLiveEventDataThread.RunWorkerCompleted
        Me.Dispatcher.Invoke(New Action(Sub()
                                            SploadingModel.Visibility = Visibility.Collapsed
                                            _IsChangeServerLiveEvent = False
                                        End Sub))
    End Sub

    Private WithEvents _ChangeServerPastEventTabThread As BackgroundWorker

    ''' <summary>
    ''' Same flow as the live switch, but it stops the background alarm thread and mirrors the
    ''' chosen server into the live tab. The rebuild then targets the past tab.
    ''' </summary>
    Private Sub _ChangeServerPastEventTabThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _ChangeServerPastEventTabThread.DoWork
        Try
            If (CType(sender, BackgroundWorker).CancellationPending) Then
                e.Cancel = True
            Else
                System.Threading.Thread.Sleep(800)
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               ServerSearchPastEventControl.MultiServerPopup.IsOpen = False
                                                               Dim serverSearchVM = CType(ServerSearchPastEventControl.DataContext, ServerSearchViewModel)
                                                               If serverSearchVM IsNot Nothing Then
                                                                   Dim serverPastEventItem = serverSearchVM.ServerItemSelected
                                                                   If serverPastEventItem IsNot Nothing Then
                                                                       serverSearchVM.CurrentServerName = serverPastEventItem.AIServer.ServerName
                                                                       If _ViewModel IsNot Nothing Then
                                                                           _ViewModel.PastEventResultModel.ShowSearchButtonCenter = False
                                                                           _ViewModel.StopThreadGetAlarmBackground()
                                                                       End If
                                                                       ResetMonitorEvent()
                                                                       Dim serverLiveEventVM = CType(ServerSearchLiveEventControl.DataContext, ServerSearchViewModel)
                                                                       serverLiveEventVM.CurrentServerName = serverPastEventItem.AIServer.ServerName
                                                                       ' The live selection is set in its own block at
                                                                       ' normal priority, so it runs before the reconnect
                                                                       ' queued next at Loaded priority. The flag around
                                                                       ' the assignment makes the live selection handler
                                                                       ' return early.
                                                                       Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                                                                      _IsChangeServerLiveEvent = True
                                                                                                                      serverLiveEventVM.ServerItemSelected = serverLiveEventVM.ServerConnections.Where(Function(s) s.AIServer.ServerName.Equals(serverPastEventItem.AIServer.ServerName)).FirstOrDefault()
                                                                                                                      _IsChangeServerLiveEvent = False
                                                                                                                  End Sub)

                                                                       Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, Async Sub(serverItem)
                                                                                                                                                 If serverItem IsNot Nothing Then
                                                                                                                                                     Dim loadCameraResult = Await ResponseWrapper.InitAIServerConnection(serverItem.AIServer)
                                                                                                                                                     If loadCameraResult Then

                                                                                                                                                         ' Rebuilds for the past tab, then clears the loading
                                                                                                                                                         ' flag on the newly created model.
                                                                                                                                                         Me.InitializeScreen(Constants.EventMonitorTabSelected.PastEventTab)
                                                                                                                                                         _ViewModel.IsLoadingDataPastEventTab = False
                                                                                                                                                     End If
                                                                                                                                                 End If
                                                                                                                                             End Sub, serverPastEventItem)
                                                                       ' Set on the current model immediately, before the
                                                                       ' queued rebuild replaces it.
                                                                       _ViewModel.SelectedTab = Constants.EventMonitorTabSelected.PastEventTab
                                                                   End If
                                                               End If
                                                           End Sub)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub _ChangeServerPastEventTabThread_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _ChangeServerPastEventTabThread.ProgressChanged
    End Sub

    ''' <summary>
    ''' Starts the second stage, which refreshes the past view and then hides the overlay and clears
    ''' the switch flag.
    ''' </summary>
    Private Sub _ChangeServerPastEventTabThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _ChangeServerPastEventTabThread.RunWorkerCompleted
        Me.Dispatcher.Invoke(New Action(Sub()
                                            _RefreshPastEventDataThread = New BackgroundWorker()
                                            _RefreshPastEventDataThread.WorkerSupportsCancellation = True
                                            If Not _RefreshPastEventDataThread.IsBusy Then
                                                _RefreshPastEventDataThread.RunWorkerAsync()
                                            End If
                                        End Sub))
    End Sub

    Private WithEvents _RefreshPastEventDataThread As BackgroundWorker

    ''' <summary>
    ''' After 500 ms, the past collection view is refreshed on the UI thread. The eventMonitor
    ''' parameter keeps its default.
    ''' </summary>
    Private Sub _RefreshPastEventDataThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs, Optional eventMonitor As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.LiveEventTab) Handles _RefreshPastEventDataThread.DoWork
        Try
            If (CType(sender, BackgroundWorker).CancellationPending) Then
                e.Cancel = True
            Else
                System.Threading.Thread.Sleep(500)
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               Me.RefreshPastEventData()
                                                           End Sub)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub _RefreshPastEventDataThread_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _RefreshPastEventDataThread.ProgressChanged
    End Sub

    ''' <summary>
    ''' Ends the past switch. The overlay is hidden and new past server selections are accepted
    ''' again.
    ''' </summary>
    Private Sub _RefreshPastEventDataThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _RefreshPastEventDataThread.RunWorkerCompleted
        Me.Dispatcher.Invoke(New Action(Sub()
                                            SploadingModel.Visibility = Visibility.Collapsed
                                            _IsChangeServerPastEvent = False
                                        End Sub))
    End Sub
    ''' <summary>
    ''' True while a past-tab switch chain is running, and briefly while the live chain sets the
    ''' past selection, so that echo returns early.
    ''' </summary>
    Private _IsChangeServerPastEvent As Boolean = False
    ''' <summary>
    ''' Starts a past-tab server switch unless one is already running. The flag stays True until
    ''' _RefreshPastEventDataThread completes.
    ''' </summary>
    Private Sub PastEventSelectServerSearchActivedTab()
        If (_IsChangeServerPastEvent = True) Then
            Return
        End If
        _IsChangeServerPastEvent = True
        Try
            AIPluginViewModel.VersionSettingItem = AIPluginViewModel.SettingNotificationUpgradeVersion()
            Using cts As New System.Threading.CancellationTokenSource()
                Dim task = System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                            Me.Dispatcher.Invoke(Sub()
                                                                                                     SploadingModel.Visibility = Visibility.Visible
                                                                                                 End Sub)
                                                                        End Sub, cts.Token, System.Threading.Tasks.TaskCreationOptions.None, System.Threading.Tasks.TaskScheduler.Current)
            End Using
            _ChangeServerPastEventTabThread = New BackgroundWorker()
            _ChangeServerPastEventTabThread.WorkerSupportsCancellation = True
            If Not _ChangeServerPastEventTabThread.IsBusy Then
                _ChangeServerPastEventTabThread.RunWorkerAsync()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The "PastAlarmsSource" view lives in the past result grid's resources, not in the control's
    ''' own resources as on the live side.
    ''' </summary>
    Private Sub RefreshPastEventData()
        Try
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                 Dim view = CType(PastEventResultControl.GridResult.Resources("PastAlarmsSource"), CollectionViewSource)
                                                                 view.View.Refresh()

                                                             End Sub))
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Clears loading and filter-changed flags, filter data, past result counts and the open detail
    ''' items of both tabs on the bound model. This runs before the screen is rebuilt for another
    ''' server. It does nothing unless DataContext is exactly an EventMonitorViewModel.
    ''' </summary>
    Private Sub ResetMonitorEvent()
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) Then
                Dim viewModel = CType(Me.DataContext, EventMonitorViewModel)
                If viewModel IsNot Nothing Then
                    viewModel.IsLoadingDataPastEventTab = False
                    viewModel.IsFilterDataSearchChanged = False
                    viewModel.ResetFilterControlData()

                    If viewModel.PastEventResultModel IsNot Nothing Then
                        viewModel.PastEventResultModel.IsShowFaceEnable = False
                        viewModel.PastEventResultModel.ShowSearchButtonCenter = False
                        viewModel.PastEventResultModel.ResultCount = 0
                        viewModel.PastEventResultModel.TotalResultCount = 0
                        viewModel.PastEventResultModel.CloseDetailAlarmItem(True)
                    End If


                    If viewModel.LiveEventResultModel IsNot Nothing Then
                        viewModel.LiveEventResultModel.CloseDetailAlarmItem(True)
                    End If

                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the past results only when the current user exists and has export permission. A
    ''' missing user gets the same permission message as a user without the right.
    ''' </summary>
    Private Sub HandlePastEventMonitorReport(reportType As Constants.ReportType)

        Dim currentUser = ASM300Service.GetCurrentUser()
        If currentUser IsNot Nothing AndAlso currentUser.AllowExport Then
            _ViewModel.HandlePastEventMonitorReport(reportType)
        Else
            Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))

        End If

    End Sub


    ''' <summary>
    ''' Filter scroll height for the past tab: tab height minus the header, search time, optional
    ''' multi-server row, server search row and filter search panel, minus 13 per counted row. Zero
    ''' heights fall back to 84, 192, 61 and 80, so the count is 4, or 5 with multi-server. Example:
    ''' tab 900, nothing measured, multi-server on: 900-84-192-61-61-80-5*13 = 357.
    ''' </summary>
    Public Sub PastEventTabSizeChanged()
        Dim gridMainHeight = ControlTabName.ActualHeight

        Dim gridHeaderPastEvent As Double = GridPastEvent.RowDefinitions(0).ActualHeight
        If gridHeaderPastEvent = 0 Then
            gridHeaderPastEvent = 84
        End If

        Dim searchTimeHeight As Double = GridPastEvent.RowDefinitions(1).ActualHeight
        If searchTimeHeight = 0 Then
            searchTimeHeight = 192
        End If

        Dim gridSearchServerPastEvent As Double = GridPastEvent.RowDefinitions(3).ActualHeight
        If gridSearchServerPastEvent = 0 Then
            gridSearchServerPastEvent = 61
        End If

        Dim pastEventFilterSearchHeight As Double = gridSearch.ActualHeight
        If pastEventFilterSearchHeight = 0 Then
            pastEventFilterSearchHeight = 80
        End If

        Dim countVisibleRowDefinition As Integer = 0
        If gridHeaderPastEvent > 0 Then
            countVisibleRowDefinition += 1
        End If
        If searchTimeHeight > 0 Then
            countVisibleRowDefinition += 1
        End If
        If gridSearchServerPastEvent > 0 Then
            countVisibleRowDefinition += 1
        End If
        If pastEventFilterSearchHeight > 0 Then
            countVisibleRowDefinition += 1
        End If

        Dim isShowMultiServerSelect As Integer = 0
        ' Reads the flag from _ViewModel, unlike the live tab, and here the multi-server row also
        ' adds to the row count.
        If _ViewModel.IsShowMultiServerSelect Then
            isShowMultiServerSelect = IIf(GridPastEvent.RowDefinitions(2).ActualHeight > 0, GridPastEvent.RowDefinitions(2).ActualHeight, 61)
            countVisibleRowDefinition += 1
        End If
        Dim newSCrollFilterHeight = gridMainHeight - gridHeaderPastEvent - searchTimeHeight - isShowMultiServerSelect - gridSearchServerPastEvent - pastEventFilterSearchHeight - countVisibleRowDefinition * 13
        If newSCrollFilterHeight > 0 Then
            ScrollFilterPastEvent.Height = newSCrollFilterHeight
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Toggles the expanded filter search and moves focus to the expand button of the active tab,
    ''' or to btnCollapsed when the panel collapses.
    ''' </summary>
    Private Sub ExpandPanelButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) Then
            CType(Me.DataContext, EventMonitorViewModel).IsExpandFilterSearch = Not CType(Me.DataContext, EventMonitorViewModel).IsExpandFilterSearch
            If CType(Me.DataContext, EventMonitorViewModel).IsExpandFilterSearch Then
                Select Case CType(Me.DataContext, EventMonitorViewModel).SelectedTab
                    Case Constants.EventMonitorTabSelected.LiveEventTab
                        BtnLiveExpandLive.Focus()
                    Case Constants.EventMonitorTabSelected.PastEventTab
                        btnSearchExpand.Focus()
                End Select
            Else
                btnCollapsed.Focus()
            End If
        End If
    End Sub

    Private Sub WatclistSetupButton_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the watchlist window only when none is already active. It passes the screen
        ' placement of the tab control so the window can be positioned relative to it.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) AndAlso Not Utilities.IsWindowActivated(Of ElviVex.Plugins.MultiAIPlugins.WatchlistSetupWindow)() Then
            Dim rect = Utilities.GetAbsolutePlacement(ControlTabName, True)
            CType(Me.DataContext, EventMonitorViewModel).OpenWatchlistSetupWindow(rect)
        End If
    End Sub

    ''' <summary>
    ''' Runs a past-tab search. The last search condition is saved only while the past results are
    ''' not yet loaded. The result control is flagged as searched by filter, and the load-more strip
    ''' is shown in list display mode or when the face filter is off.
    ''' </summary>
    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) Then
            If (Not _ViewModel.PastEventResultModel.IsLoaded) Then
                If _ViewModel.PastEventFilterSearchModel IsNot Nothing Then
                    _ViewModel.PastEventFilterSearchModel.SaveLastesConditionSearch()
                End If
            End If
            CType(Me.DataContext, EventMonitorViewModel).ActivePastEventTimelineDisplayMode()
            CType(Me.DataContext, EventMonitorViewModel).SearchAlarmBySearchButton()
            Me.PastEventResultControl.FlagSearchByFilter = True
            Me.PastEventResultControl.SearchPastFilterClicked()
            If _ViewModel.PastEventResultModel.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.List OrElse Not _ViewModel.FacePastEventModel.IsOnFilter Then
                PastEventResultControl.gridLoadMore.Visibility = Visibility.Visible
            End If

        End If
    End Sub

    ''' <summary>
    ''' Resets the filter data through the view model. The live result list is not re-filtered until
    ''' ApplyFilter runs.
    ''' </summary>
    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) Then
            CType(Me.DataContext, EventMonitorViewModel).ResetFilterControlData()
        End If
    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As RoutedEventArgs)
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Applies the live filter only when the view model accepts it. The filter is marked applied
    ''' before the result control re-filters, and the changed flag is cleared and the status filter
    ''' reset afterwards.
    ''' </summary>
    Private Sub ApplyFilter()
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) AndAlso CType(Me.DataContext, EventMonitorViewModel).ValidApplyFilterAlarm() Then
            CType(Me.DataContext, EventMonitorViewModel).SetAppliedForCurrentFilter()
            Me.LiveEventResultControl.FlagApplyByFilter = True
            Me.LiveEventResultControl.DetailAlarmIsOpenning()
            Me.LiveEventResultControl.ApplyFilterClicked()
            CType(Me.DataContext, EventMonitorViewModel).IsFilterDataApplyChanged = False
            CType(Me.DataContext, EventMonitorViewModel).LiveEventResultModel.ResetFilterByStatus()
        End If
    End Sub

    ''' <summary>
    ''' A wheel event not yet handled by a child sets the margin to zero. Filter controls restore
    ''' the -1 top margin through UpdateMaginScrollViewer.
    ''' </summary>
    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Try
            If (Not e.Handled) Then
                CType(Me.DataContext, EventMonitorViewModel).ScrollViewerMargin = New Thickness(0, 0, 0, 0)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps ScrollPastEvent at its end or start when the sender reaches either bound. It then
    ''' recalculates the filter margin from whether the active tab's filter area can scroll, and
    ''' refreshes the border of the first open filter popup in a fixed order.
    ''' </summary>
    Private Sub ScrollFilter_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)

        Dim scrollViewer As ScrollViewer = CType(sender, ScrollViewer)
        ' The comparison is exact. With nothing to scroll, VerticalOffset and ScrollableHeight are
        ' both 0, so ScrollToEnd and then ScrollToHome both run.
        If scrollViewer.VerticalOffset = scrollViewer.ScrollableHeight Then
            ScrollPastEvent.ScrollToEnd()
        End If
        If scrollViewer.VerticalOffset = 0 Then
            ScrollPastEvent.ScrollToHome()
        End If


        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) Then
            Select Case CType(Me.DataContext, EventMonitorViewModel).SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab
                    If ScrollFilterLiveEvent.ScrollableHeight > 0 Then
                        ReCaculateMarginFilter(True)
                    Else
                        ReCaculateMarginFilter(False)
                    End If
                    ' Only the first open popup in this order gets its border refreshed. The live
                    ' list checks face, people, AIVMD, sound and other; the past list also checks
                    ' vehicle.
                    If FaceLiveEventControl.FaceDetectionPopup.IsOpen Then
                        FaceLiveEventControl.RefreshFilterBorder()
                    ElseIf PeopleLiveEventControl.PeopleDetectionPopup.IsOpen Then
                        PeopleLiveEventControl.RefreshFilterBorder()
                    ElseIf AIVMDLiveEventControl.AIVMDAlaramEventPopup.IsOpen Then
                        AIVMDLiveEventControl.RefreshFilterBorder()
                    ElseIf SoundLiveEventControl.SoundAlarmEventPopup.IsOpen Then
                        SoundLiveEventControl.RefreshFilterBorder()
                    ElseIf OtherLiveEvent.OtherAlarmEventPopup.IsOpen Then
                        OtherLiveEvent.RefreshFilterBorder()
                    End If

                Case Constants.EventMonitorTabSelected.PastEventTab
                    If ScrollFilterPastEvent.ScrollableHeight > 0 Then
                        ReCaculateMarginFilter(True)
                    Else
                        ReCaculateMarginFilter(False)
                    End If


                    If FacePastEventControl.FaceDetectionPopup.IsOpen Then
                        FacePastEventControl.RefreshFilterBorder()
                    ElseIf PeoplePastEventControl.PeopleDetectionPopup.IsOpen Then
                        PeoplePastEventControl.RefreshFilterBorder()
                    ElseIf VehiclePastEventControl.VehicleDetectionPopup.IsOpen Then
                        VehiclePastEventControl.RefreshFilterBorder()
                    ElseIf AIVMDPastEventControl.AIVMDAlaramEventPopup.IsOpen Then
                        AIVMDPastEventControl.RefreshFilterBorder()
                    ElseIf SoundPastEventControl.SoundAlarmEventPopup.IsOpen Then
                        SoundPastEventControl.RefreshFilterBorder()
                    ElseIf OtherPastEvent.OtherAlarmEventPopup.IsOpen Then
                        OtherPastEvent.RefreshFilterBorder()
                    End If


            End Select
        End If
    End Sub
    ''' <summary>
    ''' Passes whether the filter area currently has anything to scroll, which decides the margin
    ''' the view model computes.
    ''' </summary>
    Private Sub ReCaculateMarginFilter(isVisibleScroll As Boolean)
        _ViewModel.CaculateMarginFilterEventMonitor(isVisibleScroll)
    End Sub
#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' Để phát hiện các lệnh gọi dư thừa

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Releases resources in order: the listener first, then the bound view model through
        ' DataContext, then this control's subscriptions on _ViewModel, then all child controls.
        ' DataContext and _ViewModel are normally the same model, so it is disposed once and
        ' afterwards only detached.
        If Not _DisposedValue Then
            If disposing Then
                If _EventListener IsNot Nothing Then
                    _EventListener.Dispose()
                    _EventListener = Nothing
                End If
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(EventMonitorViewModel) Then
                    CType(Me.DataContext, EventMonitorViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
                If _ViewModel IsNot Nothing Then
                    RemoveHandlerElementModel()
                    _ViewModel = Nothing
                End If
                RemoveHandlerElementControl()

            End If

        End If
        ' Set whether or not disposing is True, so any later call to Dispose does nothing.
        _DisposedValue = True
    End Sub

    ' Mã này được thêm vào bởi Visual Basic để triển khai hóa mẫu Disposable chính xác.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Không thay đổi mã này. Đặt mã dọn dẹp vào Dispose(disposing As Boolean) ở trên.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
