' Runs the recording search screen. It builds a RecordingSearchViewModel, binds the filter
' controls and the result control to it, and sends thumbnail searches to the AI server. A new
' search opens a server session, waits, polls for the first page of result entries, and downloads
' each thumbnail image on the thread pool in batches. The built thumbnails are grouped into the
' result list by relevance or by hour. After each page, a dedicated thread prefetches the next
' page into _LocalCacheThumbnails, so scrolling or Load More can display it from cache and then
' start the following prefetch. The UI thread, the search task, the prefetch thread and the pool
' work items share _CancelTokenSource, _SearchSessionID, _SearchResultIndex and the flags
' _IsGettingThumbnail and _IsGettingAdvancedThumbnail; cancelling the token or clearing those
' flags is how the running stages are told to stop.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Net
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel

Public Class RecordingSearchControl
    Implements IDisposable

    ''' <summary>
    ''' Raised once, from the first Unloaded event, so the host can free plugin resources. The
    ''' control does not call Dispose on itself when unloaded, so releasing it is left to whoever
    ''' handles this event.
    ''' </summary>
    Public Event ReleaseMemoryPlugin()
    ''' <summary>
    ''' The handle is passed ByRef. GetIntPtr relays the view model's request here, so a host
    ''' handler that assigns hwnd fills the variable the view model passed in.
    ''' </summary>
    Public Event OnHandleGetIntPtr(ByRef hwnd As IntPtr)

    ''' <summary>
    ''' Replaced by a new instance on each build: the Loaded worker, the face-search constructor,
    ''' InitializeScreen and the server change. Every replacement is followed by
    ''' AddHandlerRecordingSearchControl and LoadFilterControlModel, so events and control
    ''' DataContexts point at the new instance.
    ''' </summary>
    Private _ViewModel As RecordingSearchViewModel
    ''' <summary>
    ''' Created by SearchRecordingData for each new search. Its token goes to the search task, the
    ''' prefetch thread and the pool work items. OpenThreadGetThumbnail, GetThumbnailMultiThread and
    ''' CreateThumbnailItem also read the field directly, so scroll and Load More requests work only
    ''' after a search has created it.
    ''' </summary>
    Private _CancelTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Session id returned by GetThumbnailSearchSession. String.Empty, or Nothing after
    ''' ReleaseMemoryProperties, means no open session; in that case the server-side cancel requests
    ''' are skipped and no result polling starts.
    ''' </summary>
    Private _SearchSessionID As String = String.Empty
    ''' <summary>
    ''' Results of one batch of thumbnail downloads, keyed by each entry's position in the batch. It
    ''' is concurrent because pool work items add to it at the same time. GetThumbnailMultiThread
    ''' clears it before each batch and copies the values out afterwards.
    ''' </summary>
    Private _LocalMultiThreadThumbnails As New ConcurrentDictionary(Of Integer, BaseThumbnail)
    ''' <summary>
    ''' Thumbnails prefetched for the next page, one inner list per download batch.
    ''' GetThumbnailFromAnotherThread clears and refills it; FillThumbnailFromCache appends its
    ''' contents to the results when the user scrolls or presses Load More.
    ''' </summary>
    Private _LocalCacheThumbnails As New List(Of List(Of BaseThumbnail))
    ''' <summary>
    ''' True while the pool work items of the current batch are running. The last item to finish
    ''' sets it back to False, and GetThumbnailMultiThread polls it before collecting the batch.
    ''' </summary>
    Private _IsGettingThumbnail As Boolean
    ''' <summary>
    ''' True while a whole page is being turned into thumbnails, by the first search or by the
    ''' prefetch thread. FillThumbnailFromCache waits on it. Clearing it makes
    ''' OpenThreadGetThumbnail stop queuing and makes work items skip their download.
    ''' </summary>
    Private _IsGettingAdvancedThumbnail As Boolean
    ''' <summary>
    ''' Per-request log text filled by RequestAPI.GetThumbnailMultiThread. GetThumbnailMultiThread
    ''' writes each entry to the log file and clears the dictionary after every batch.
    ''' </summary>
    Private _LogGetThumbnailForMultiThread As New ConcurrentDictionary(Of String, StringBuilder)
    ''' <summary>
    ''' Set to People only by the constructor that receives attributes; each later view-model build
    ''' then calls ResearchPeople with _Attributes and _IsSetSimilarityToLow. Otherwise it stays
    ''' None. It is also passed to CreateCameraSupportedList.
    ''' </summary>
    Private _ResearchType As Constants.SystemType = Constants.SystemType.None
    Private _Attributes As List(Of HighScoreAttribute)
    ''' <summary>
    ''' Counts consecutive polls that came back with one of the retry codes in
    ''' SearchResultThumbnailRequest. Reaching 30 ends the polling, and SearchRecordingIsCompleted
    ''' resets it to 0.
    ''' </summary>
    Private _RetryTime As Integer = 0
    ''' <summary>
    ''' Number of result entries received in the current session. Each scroll-mode request asks for
    ''' entries starting at this value plus one, and SearchResultThumbnailRequest adds the size of
    ''' every returned page. After a first page of 50 entries, the next request starts at 51.
    ''' </summary>
    Private _SearchResultIndex As Integer = 0
    ''' <summary>
    ''' Set when a response detail carries code S0001 with the message 'Session upper limit'.
    ''' SearchRecordingIsCompleted shows SessionExceedLimitMessage while it is set. It is reset at
    ''' the start of each search task.
    ''' </summary>
    Private _SessionHasExceedLitmit As Boolean = False
    Private _IsSetSimilarityToLow As Boolean = False
    ''' <summary>
    ''' Set when a page fetch answers with detail code C0005. It prevents the next prefetch from
    ''' starting. If it is already set when a scroll or Load More load ends,
    ''' InitializeSearchRecordingTask shows the session time-out message.
    ''' </summary>
    Private _SessionExpiredTime As Boolean = False
    ''' <summary>
    ''' Distinct thumbnail times already turned into timeline headers. GetThumbnailInfor clears and
    ''' refills it on every timeline rebuild.
    ''' </summary>
    Private _ListTimeLive As New List(Of DateTime)
    ''' <summary>
    ''' Set when a similarity-sorted search returned nothing and the sort was switched back to the
    ''' first sort item. While it is set, SearchBySortItemSelected ignores sort changes, so the
    ''' forced switch does not start another search. ClearDataRecordingSearch resets it.
    ''' </summary>
    Private _IsNoFaceSimilarityResult As Boolean = False

    Private WithEvents _InitializeScreen As BackgroundWorker
    Private WithEvents _ChangeServerThread As BackgroundWorker
    ''' <summary>
    ''' Guard for ServerAIConnection_SelectionChanged. Selection changes are ignored from the moment
    ''' a switch starts until _ChangeServerThread_RunWorkerCompleted clears it on the UI thread.
    ''' </summary>
    Private _IsChangeServer As Boolean = False

    ''' <summary>
    ''' Maximum number of displayed thumbnails, read again from Utilities.GetMaxResultSearchConfig
    ''' each time UpdateListThumbnail adds a batch.
    ''' </summary>
    Private _NumberMaxResultConfig As Integer = 0
    ''' <summary>
    ''' Set by the Load... methods when the displayed count reaches _NumberMaxResultConfig. It stops
    ''' the fill loops through CheckResultDataExceedMaxConfig and prevents the next prefetch. Each
    ''' search task resets it.
    ''' </summary>
    Private _ExceedSearchMaxConfig As Boolean = False
    ''' <summary>
    ''' Dedicated thread that prefetches the next page. StopThreadGetThumbnailBackground aborts it
    ''' and sets the field to Nothing.
    ''' </summary>
    Private _ThreadGetThumbnail As Thread
    Private _CancellationTokenSource As CancellationTokenSource


    ''' <summary>
    ''' Parameterless constructor, also chained from the currentLoginUser constructor. When no
    ''' current user is set, it shows the administrator-changed message and returns at once, so the
    ''' loading overlay, popup placement and InitCODProcess are skipped for that instance.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If String.IsNullOrEmpty(ASM300Service.CurrentUser) Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ASM300AdministratorChangedError, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            Return
        End If
        ' The task only marshals back to the UI thread to make the loading overlay visible. The
        ' token source is never cancelled, so the Using block only scopes it. The initialization
        ' worker's RunWorkerCompleted hides the overlay again.
        Using source As CancellationTokenSource = New CancellationTokenSource()
            Task.Factory.StartNew(Sub()
                                      Me.Dispatcher.Invoke(Sub()
                                                               SploadingModel.Visibility = Visibility.Visible
                                                           End Sub)
                                  End Sub, source.Token, TaskCreationOptions.None, TaskScheduler.Current)
        End Using
        ' Status popups open above GridMain. Only this constructor and the workspace constructor
        ' set this placement.
        PopupMessage.Placement = Primitives.PlacementMode.Top
        PopupMessage.PlacementTarget = GridMain
        Utilities.InitCODProcess(True)
    End Sub

    ''' <summary>
    ''' Genetec page's view. The page has already set the shared Genetec fields (workspace, engine);
    ''' the view model is built by UserControl_Loaded, for each page opened.
    ''' </summary>
    Sub New(ByVal workspace As Genetec.Sdk.Workspace.Workspace)
        InitializeComponent()
        Plugin.IsPluginAlreadyLoaded = False
        ' The workspace constructor runs on the UI thread, so the overlay is shown directly
        ' instead of through a task as the other constructors do.
        SploadingModel.Visibility = Visibility.Visible
        PopupMessage.Placement = Primitives.PlacementMode.Top
        PopupMessage.PlacementTarget = GridMain
    End Sub

    ''' <summary>
    ''' Constructor for a people re-search. It only stores the attributes and the similarity flag.
    ''' The Loaded worker builds the view model later and then calls ResearchPeople with them.
    ''' currentLoginUser is not read here.
    ''' </summary>
    Sub New(ByVal attributes As List(Of HighScoreAttribute), currentLoginUser As String, isSetSimilarityToLow As Boolean)
        InitializeComponent()
        ' Clearing the shared flag makes UserControl_Loaded build a view model for this instance
        ' even if another control was loaded before.
        Plugin.IsPluginAlreadyLoaded = False
        Using source As CancellationTokenSource = New CancellationTokenSource()
            Task.Factory.StartNew(Sub()
                                      Me.Dispatcher.Invoke(Sub()
                                                               SploadingModel.Visibility = Visibility.Visible
                                                           End Sub)
                                  End Sub, source.Token, TaskCreationOptions.None, TaskScheduler.Current)
        End Using

        Me._Attributes = attributes
        Me._IsSetSimilarityToLow = isSetSimilarityToLow
        ' With People set, every later build of the view model reruns ResearchPeople with these
        ' values: the Loaded worker, InitializeScreen and the server-change path.
        Me._ResearchType = Constants.SystemType.People
    End Sub

    ''' <summary>
    ''' Constructor for a face search passed in from elsewhere. It builds the view model at once,
    ''' turns the face search panel on and restores up to two face images.
    ''' Plugin.IsPluginAlreadyLoaded is left unchanged, so whether UserControl_Loaded later replaces
    ''' this view model with a fresh one depends on the shared flag.
    ''' </summary>
    Sub New(ByVal faceSearchItem1 As FaceSearchItem, faceSearchItem2 As FaceSearchItem, currentLoginUser As String)

        ' This call is required by the designer.
        InitializeComponent()

        Using source As CancellationTokenSource = New CancellationTokenSource()
            Task.Factory.StartNew(Sub()
                                      Me.Dispatcher.Invoke(Sub()
                                                               SploadingModel.Visibility = Visibility.Visible
                                                           End Sub)
                                  End Sub, source.Token, TaskCreationOptions.None, TaskScheduler.Current)
        End Using
        ' The view model must exist before AddHandlerRecordingSearchControl runs, because that
        ' method attaches the view-model events only when _ViewModel is set.
        _ViewModel = New RecordingSearchViewModel()
        AddHandlerRecordingSearchControl()
        _ViewModel.IsShowFaceSearch = True
        ' Each image is restored only when its Base64 text is non-empty, into slot FaceImage1 or
        ' FaceImage2, with its own search-by-image flag. An item passed as Nothing throws on this
        ' line.
        If (Not String.IsNullOrEmpty(faceSearchItem1.Base64FaceImageItem)) Then
            _ViewModel.FaceSearchModel.RestoreFaceSearchFromEventMonitor(Constants.ImageFaceSearchIndex.FaceImage1, faceSearchItem1.Base64FaceImageItem, faceSearchItem1.IsSearchByImage)
        End If
        If (Not String.IsNullOrEmpty(faceSearchItem2.Base64FaceImageItem)) Then
            _ViewModel.FaceSearchModel.RestoreFaceSearchFromEventMonitor(Constants.ImageFaceSearchIndex.FaceImage2, faceSearchItem2.Base64FaceImageItem, faceSearchItem2.IsSearchByImage)
        End If
        ' Add any initialization after the InitializeComponent() call.

        LoadFilterControlModel()

    End Sub

    ''' <summary>
    ''' VI workspace (PluginRecordingWorkspace): the login user is the one New() checks.
    ''' </summary>
    Sub New(currentLoginUser As String)
        ' Chaining to New() runs the current-user check. The shared loaded flag is cleared
        ' afterwards even when that check returned early.
        Me.New()
        Plugin.IsPluginAlreadyLoaded = False
    End Sub

    ''' <summary>
    ''' Raised to the VI workspace when a face watchlist changes.
    ''' </summary>
    Public Event OnFaceWatchlistDataChanged(matchingListId As String, serverName As String)

    ''' <summary>
    ''' VI playback tab: plays the first camera's recorder from startTime in the container.
    ''' </summary>
    Public Sub GetVIPlaybackVideoPlayer(cameras As List(Of Integer), container As Panel, startTime As DateTime, endTime As DateTime, ByRef videoController As ElviVex.PluginSDK.IRecordedVideoController, ByRef videoStatus As ElviVex.PluginSDK.IRecordedVideoStatus, graphicsObjectID As Integer, isNewTab As Boolean)
        ' Only cameras(0) is used, so the list must not be empty. endTime, graphicsObjectID and
        ' isNewTab are not read, and the ByRef controller and status arguments come back
        ' unchanged. IsPlaybackFromPlugin is set before the player is created.
        VI_MultiAIPlugins.IsPlaybackFromPlugin = True
        ' The camera id is converted to text for ConvertToCameraInfo, which needs _ViewModel to be
        ' built. The player starts from startTime and is added to the container.
        container.Children.Add(VIPlayBackWindow.CreateRecorderPlayer(_ViewModel.ConvertToCameraInfo(CStr(cameras(0)), False), startTime))
    End Sub

    Public Sub ReleaseVIPlaybackVideoPlayer(container As Panel, videoController As ElviVex.PluginSDK.IRecordedVideoController, videoStatus As ElviVex.PluginSDK.IRecordedVideoStatus)
        ' Only the container is used; the controller and status arguments are not read.
        VIPlayBackWindow.ReleaseRecorderPlayer(container)
    End Sub

#Region "Initialize screen"
    ''' <summary>
    ''' In ASM300 only the first control loaded in the process builds the view model through the
    ''' background worker; the VI and Genetec constructors clear the flag, so each of their controls
    ''' builds its own. The handler is removed after the first run, so re-adding the control to the
    ''' tree does not rebuild it.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If Not Plugin.IsPluginAlreadyLoaded Then
                _InitializeScreen = New BackgroundWorker
                _InitializeScreen.WorkerSupportsCancellation = True
                If (Not _InitializeScreen.IsBusy = True) Then
                    _InitializeScreen.RunWorkerAsync()
                End If
            End If
            Plugin.IsPluginAlreadyLoaded = True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        RemoveHandler Me.Loaded, AddressOf UserControl_Loaded
    End Sub


    ''' <summary>
    ''' Called from AddHandlerRecordingSearchControl only when the stored version string compares
    ''' lower than the literal there. It calls UpdateColorImageOnlySearch when both the view model
    ''' and its filter model exist.
    ''' </summary>
    Private Sub UpdateAllSaveFilter()
        If Me._ViewModel IsNot Nothing AndAlso Me._ViewModel.FilterSearchModel IsNot Nothing Then
            Me._ViewModel.FilterSearchModel.UpdateColorImageOnlySearch()
        End If
    End Sub
    ''' <summary>
    ''' Runs on a pool thread. After a 500 ms pause it does all the building inside
    ''' Dispatcher.Invoke, because the view model and the controls it binds belong to the UI thread.
    ''' The order is: build, attach handlers, bind controls, then ResearchPeople, so the people
    ''' search starts with the controls already bound. RunWorkerCompleted hides the overlay after
    ''' Invoke has returned, even when the body threw and the exception was logged.
    ''' </summary>
    Private Sub _InitializeScreen_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _InitializeScreen.DoWork
        Try
            If (CType(sender, BackgroundWorker).CancellationPending) Then
                e.Cancel = True
                Return
            End If
            Thread.Sleep(500)
            Me.Dispatcher.Invoke(Sub()
                                     _ViewModel = New RecordingSearchViewModel()
                                     AddHandlerRecordingSearchControl()
                                     LoadFilterControlModel()
                                     If Me._ResearchType.Equals(Constants.SystemType.People) Then
                                         If Me._ViewModel IsNot Nothing Then
                                             Me._ViewModel.ResearchPeople(Me._Attributes, Constants.SystemType.People, Me._IsSetSimilarityToLow, "")
                                         End If

                                     End If

                                 End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Private Sub _InitializeScreen_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _InitializeScreen.ProgressChanged

    End Sub

    ''' <summary>
    ''' Hides the overlay once DoWork has finished. DoWork catches and logs its own exceptions, so
    ''' this also runs after failures.
    ''' </summary>
    Private Sub _InitializeScreen_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _InitializeScreen.RunWorkerCompleted
        Me.Dispatcher.Invoke(Sub()
                                 SploadingModel.Visibility = Visibility.Collapsed
                             End Sub)
    End Sub
    ''' <summary>
    ''' Same build sequence as _InitializeScreen_DoWork, but on a task. Here the 500 ms sleep runs
    ''' inside Dispatcher.Invoke and so holds the UI thread. The continuation hides the overlay
    ''' whatever the task's outcome.
    ''' </summary>
    Private Sub InitializeScreen()
        Try
            Using token As CancellationTokenSource = New CancellationTokenSource()
                Task.Factory.StartNew(Sub()
                                          Me.Dispatcher.Invoke(Sub()
                                                                   Thread.Sleep(500)
                                                                   _ViewModel = New RecordingSearchViewModel()
                                                                   AddHandlerRecordingSearchControl()
                                                                   LoadFilterControlModel()
                                                                   If Me._ResearchType.Equals(Constants.SystemType.People) Then
                                                                       If Me._ViewModel IsNot Nothing Then
                                                                           Me._ViewModel.ResearchPeople(Me._Attributes, Constants.SystemType.People, Me._IsSetSimilarityToLow, "")
                                                                       End If

                                                                   End If

                                                               End Sub)
                                      End Sub, token.Token, TaskCreationOptions.None, TaskScheduler.Current).ContinueWith(Sub(t)
                                                                                                                              Me.Dispatcher.Invoke(Sub()
                                                                                                                                                       SploadingModel.Visibility = Visibility.Collapsed
                                                                                                                                                   End Sub)
                                                                                                                          End Sub)
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Binds each sub-model of the current _ViewModel to its control and attaches the control
    ''' events, each only when that sub-model exists. It then sets the control's own DataContext,
    ''' marks the model initialized and recomputes the filter panel height. It must run after
    ''' _ViewModel is assigned; with no view model it does nothing.
    ''' </summary>
    Private Sub LoadFilterControlModel()
        Try
            If _ViewModel IsNot Nothing Then
                If (_ViewModel.DateSearch IsNot Nothing) Then
                    RecordingSearchTime.DataContext = _ViewModel.DateSearch
                End If

                ' Handlers for the server selector are attached only when its DataContext is
                ' already a ServerSearchViewModel. A DataContext of another type makes CType
                ' throw; the Catch below logs it, and the rest of the binding is skipped.
                If CType(SearchServerSelect.DataContext, ServerSearchViewModel) IsNot Nothing Then
                    AddHandler SearchServerSelect.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                    AddHandler SearchServerSelect.OnHandleUpdateBorderBrushColor, AddressOf LoadBorderBrushFilterControl
                    ' Changing the selected AI server starts the server switch in
                    ' ServerAIConnection_SelectionChanged.
                    AddHandler SearchServerSelect.ServerAIConnection.SelectionChanged, AddressOf ServerAIConnection_SelectionChanged
                End If

                If (_ViewModel.CameraServerItem IsNot Nothing) Then
                    SearchCameraTree.DataContext = _ViewModel.CameraServerItem
                    AddHandler SearchCameraTree.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                    AddHandler SearchCameraTree.OnHandleUpdateBorderBrushColor, AddressOf LoadBorderBrushFilterControl
                End If

                If (_ViewModel.FilterSearchModel IsNot Nothing) Then
                    FilterSearch.DataContext = _ViewModel.FilterSearchModel
                End If

                If (_ViewModel.FaceSearchModel IsNot Nothing) Then
                    SearchFace.DataContext = _ViewModel.FaceSearchModel
                    AddHandler SearchFace.OnHandleGetRenderPositionScreen, AddressOf GetRenderPositionScreen
                    AddHandler SearchFace.OnHandleUpdateBorderBrushColor, AddressOf LoadBorderBrushFilterControl
                End If

                If (_ViewModel.PeopleSearchModel IsNot Nothing) Then
                    SearchPeople.DataContext = _ViewModel.PeopleSearchModel
                    ' The direction sub-control gets its own DataContext from the nested
                    ' DirectionSearchModel instead of inheriting the people model.
                    SearchPeople.DirectionSearch.DataContext = _ViewModel.PeopleSearchModel.DirectionSearchModel
                    AddHandler _ViewModel.PeopleSearchModel.OnHandleRefreshBorder, AddressOf RefreshPeopleBorder
                    AddHandler SearchPeople.OnHandleGetRenderPositionScreen, AddressOf GetRenderPositionScreen
                    AddHandler SearchPeople.OnHandleLoadBorderBrush, AddressOf LoadBorderBrushFilterControl
                End If
                If (_ViewModel.VehicleSearchModel IsNot Nothing) Then
                    SearchVehicle.DataContext = _ViewModel.VehicleSearchModel
                    SearchVehicle.DirectionSearch.DataContext = _ViewModel.VehicleSearchModel.DirectionSearchModel
                    AddHandler _ViewModel.VehicleSearchModel.OnHandleRefreshBorder, AddressOf RefreshVehicleBorder
                    AddHandler SearchVehicle.OnHandleLoadBorderBrush, AddressOf LoadBorderBrushFilterControl
                End If

                ' The plugin menu is bound only when both the result model and its menu model
                ' exist. The two notification flags are assigned from the shared AIPluginViewModel
                ' values at binding time.
                If _ViewModel.ResultSearch IsNot Nothing AndAlso _ViewModel.ResultSearch.PluginMenuModel IsNot Nothing Then
                    RecordingResultConntrol.PluginMenu.DataContext = _ViewModel.ResultSearch.PluginMenuModel
                    _ViewModel.ResultSearch.PluginMenuModel.HasNotificationNewerVersion = AIPluginViewModel.HasNotificationNewerVersion
                    _ViewModel.ResultSearch.PluginMenuModel.HasInternetConnection = AIPluginViewModel.HasInternetConnection
                End If

                ' Set after the child bindings. A control's explicitly assigned DataContext is a
                ' local value and is not replaced by the one inherited from here.
                Me.DataContext = _ViewModel
                _ViewModel.IsInitializeModel = True
                ' Recomputed here because IsShowMultiServerSelect and the bound controls' heights
                ' are only known once the model is attached.
                RecordingSearchSizeChanged()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try


    End Sub

    ''' <summary>
    ''' Recomputes the filter panel height whenever the control is resized.
    ''' </summary>
    Private Sub UserControl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        RecordingSearchSizeChanged()
    End Sub

    ''' <summary>
    ''' Fits ScrollFilterItem into the space left in BorderParent. It subtracts the measured heights
    ''' of the header, server selector, camera tree, filter and bottom grids, plus 30 px of spacing
    ''' for each visible section; the time section counts three times. Example: parent 900, header
    ''' 40, server selector shown but not yet measured (60), camera tree 100, filter 50, bottom 60,
    ''' all visible. The spacing is 7 × 30 = 210, so the height is 900 − 40 − 60 − 100 − 50 − 60 −
    ''' 210 + 5 = 385.
    ''' </summary>
    Private Sub RecordingSearchSizeChanged()
        Try
            ' Goes through Application.Current.Dispatcher because it is also called from the
            ' search task through SearchRecordingIsCompleted, which is not on the UI thread.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim TotalOfControlHeight = 0
                                                      If (GridHeader.ActualHeight > 0) Then
                                                          TotalOfControlHeight += 1
                                                      End If

                                                      If (SearchTimeBorder.ActualHeight > 0) Then
                                                          TotalOfControlHeight += 3
                                                      End If

                                                      If (SearchCameraTree.ActualHeight > 0) Then
                                                          TotalOfControlHeight += 1
                                                      End If

                                                      If (FilterSearch.ActualHeight > 0) Then
                                                          TotalOfControlHeight += 1
                                                      End If

                                                      If (GridBottom.ActualHeight > 0) Then
                                                          TotalOfControlHeight += 1
                                                      End If

                                                      ' The server selector's height counts only when the
                                                      ' view model shows it. Before it is measured, a
                                                      ' fallback of 60 px is used.
                                                      Dim SearchServerControl = 0
                                                      If (_ViewModel IsNot Nothing AndAlso _ViewModel.IsShowMultiServerSelect) Then
                                                          SearchServerControl = CInt(IIf(SearchServerSelect.ActualHeight > 0, SearchServerSelect.ActualHeight, 60))
                                                      End If
                                                      Dim FilterHeight = BorderParent.ActualHeight - GridHeader.ActualHeight - SearchServerControl - SearchCameraTree.ActualHeight - FilterSearch.ActualHeight - GridBottom.ActualHeight - TotalOfControlHeight * 30 + 5

                                                      ' A zero or negative result leaves the previous
                                                      ' height in place, so the panel is never given a
                                                      ' negative size.
                                                      If (FilterHeight > 0) Then
                                                          ScrollFilterItem.Height = FilterHeight
                                                      End If


                                                      ' Each layout change also re-evaluates whether the
                                                      ' search button is enabled.
                                                      If (_ViewModel IsNot Nothing) Then
                                                          _ViewModel.IsCheckEnableSearchButton()
                                                      End If
                                                  End Sub)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called after each new _ViewModel is assigned and before LoadFilterControlModel. It attaches
    ''' the view-model events to this control, asks the model to wire its filter handlers, builds
    ''' the supported-camera list, refreshes saved filters if the version check requires it, and
    ''' finally loads the preset. Exceptions are swallowed without logging, so a failure partway
    ''' through leaves the later steps undone.
    ''' </summary>
    Private Sub AddHandlerRecordingSearchControl()
        Try
            ' The result control outlives each view model, so a rebuild must not attach these twice.
            RemoveHandler RecordingResultConntrol.OnHandleSearchRecordingByScrollChanged, AddressOf SearchRecordingByScrollChanged
            RemoveHandler RecordingResultConntrol.OnHandleSearchRecordingByLoadMoreButton, AddressOf SearchRecordingByLoadMoreButton
            AddHandler RecordingResultConntrol.OnHandleSearchRecordingByScrollChanged, AddressOf SearchRecordingByScrollChanged
            AddHandler RecordingResultConntrol.OnHandleSearchRecordingByLoadMoreButton, AddressOf SearchRecordingByLoadMoreButton

            If Not _ViewModel Is Nothing Then
                AddHandler _ViewModel.OnHandleFilterItemSizeChanged, AddressOf RecordingSearchSizeChanged
                AddHandler _ViewModel.OnHandleRunSearchRecording, AddressOf RunSearchRecording
                AddHandler _ViewModel.OnHandleGetIntPtr, AddressOf GetIntPtr
                ' ResultSearch is used without a Nothing test, so the model must already have it.
                ' Otherwise the empty Catch skips the rest of this method, including LoadPreset.
                AddHandler _ViewModel.ResultSearch.OnHandleSearchRecordingBySortItem, AddressOf SearchBySortItemSelected
                _ViewModel.AddHandlerFilterSearch()
                If Not _ViewModel.CameraServerItem Is Nothing Then
                    ' The camera list is built for the recording-search workspace and for
                    ' _ResearchType, which is People only for the attributes constructor.
                    _ViewModel.CameraServerItem.CreateCameraSupportedList(Constants.PluginWorkspaceType.RecordingSearch, _ResearchType)
                End If

                ' The registry value is compared to the literal as a string, not as a version
                ' number. When it sorts lower, the saved filters are refreshed before the preset
                ' loads.
                If Utilities.VIGetRegistryValue("LatestVersionOfPlugin").CompareTo("1.5.1.0") < 0 Then
                    UpdateAllSaveFilter()
                End If
                ' LoadPreset runs last, after AddHandlerFilterSearch has attached the filter
                ' handlers.
                _ViewModel.LoadPreset()
            End If

        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Release memory"

    ''' <summary>
    ''' Relays the view model's handle request to the host. The ByRef argument passes through the
    ''' event, so a value the host assigns reaches the view model's variable.
    ''' </summary>
    Private Sub GetIntPtr(ByRef hwnd As IntPtr)
        RaiseEvent OnHandleGetIntPtr(hwnd)
    End Sub

    ''' <summary>
    ''' Handled only once: the handler removes itself before raising ReleaseMemoryPlugin, so later
    ''' unload events do not raise it again. A sender of another type makes CType throw, and the
    ''' exception is logged.
    ''' </summary>
    Private Sub UserControl_UnLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        Try
            Dim Control = CType(sender, RecordingSearchControl)
            If (Control IsNot Nothing) Then
                RemoveHandler Me.Unloaded, AddressOf UserControl_UnLoaded
                RaiseEvent ReleaseMemoryPlugin()

            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try


    End Sub

    ''' <summary>
    ''' Used before switching servers. It drops every cached and prefetched thumbnail, stops the
    ''' prefetch thread, closes the detail view, cancels the open server session and both token
    ''' sources, and hides the centred search button. Unlike CancelSearchThumbnailRequest, it always
    ''' sends the server-side cancel when a session exists. Unlike ClearDataRecordingSearch, it does
    ''' not reset the result values.
    ''' </summary>
    Private Sub ResetDataRecordingSearch()
        Try
            ClearAllDataCache()
            RecordingResultConntrol.CloseDetailThumbnailItem(False, True)
            RecordingResultConntrol.ResultViewer.ScrollToTop()
            ' The server session is cancelled only when one is open. The id is then cleared so
            ' later polls and cancels do not reuse it.
            If Not String.IsNullOrEmpty(_SearchSessionID) Then
                Dim cancelThumbnailSearchRqst As CancelSearchThumbnailRequest = New CancelSearchThumbnailRequest()
                cancelThumbnailSearchRqst.search_session_id = _SearchSessionID
                RequestAPI.GetInstance().CancelThumbnailSearchResult(cancelThumbnailSearchRqst)
                If Not cancelThumbnailSearchRqst Is Nothing Then
                    _SearchSessionID = String.Empty
                End If
            End If
            ' Cancelling the token stops OpenThreadGetThumbnail from queuing more downloads and
            ' makes queued work items skip theirs.
            If (_CancelTokenSource IsNot Nothing) Then
                _CancelTokenSource.Cancel()
            End If

            If (_CancellationTokenSource IsNot Nothing) Then
                _CancellationTokenSource.Cancel()
            End If
            RecordingResultConntrol.CloseDetailThumbnailItem(False, True)
            RecordingResultConntrol.ResultViewer.ScrollToTop()

            If _ViewModel IsNot Nothing Then
                _ViewModel.DisplaySearchButtonCenterScreen(False)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

#Region "Event Control"

    ''' <summary>
    ''' Starts a server switch unless one is already running. It refreshes the version-notification
    ''' settings, shows the overlay and runs _ChangeServerThread. The guard stays set until that
    ''' worker completes.
    ''' </summary>
    Private Sub ServerAIConnection_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _IsChangeServer Then
            Try
                _IsChangeServer = True
                AIPluginViewModel.VersionSettingItem = AIPluginViewModel.SettingNotificationUpgradeVersion()
                Using source As CancellationTokenSource = New CancellationTokenSource()
                    Task.Factory.StartNew(Sub()
                                              Me.Dispatcher.Invoke(Sub()
                                                                       SploadingModel.Visibility = Visibility.Visible
                                                                   End Sub)
                                          End Sub, source.Token, TaskCreationOptions.None, TaskScheduler.Current)
                End Using
                ' A fresh worker is created per switch. Because the field is declared WithEvents,
                ' assigning it moves the Handles-clause handlers below onto the new instance.
                _ChangeServerThread = New BackgroundWorker
                _ChangeServerThread.WorkerSupportsCancellation = True
                If (Not _ChangeServerThread.IsBusy = True) Then
                    _ChangeServerThread.RunWorkerAsync()
                End If
            Catch ex As Exception
                Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' After an 800 ms pause, it performs the switch on the UI thread: closes the server popup,
    ''' resets the search state, shows the selected server name and stores the server in
    ''' PluginCacheProvider. The connection itself is initialized in a callback queued at Loaded
    ''' priority. RunWorkerCompleted therefore hides the overlay and clears _IsChangeServer before
    ''' the new view model exists. The view model is rebuilt only if InitAIServerConnection returns
    ''' True.
    ''' </summary>
    Private Sub _ChangeServerThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _ChangeServerThread.DoWork
        Try
            If (CType(sender, BackgroundWorker).CancellationPending) Then
                e.Cancel = True
                Return
            End If
            Thread.Sleep(800)
            Me.Dispatcher.Invoke(Sub()
                                     SearchServerSelect.MultiServerPopup.IsOpen = False
                                     ResetDataRecordingSearch()
                                     ' _ViewModel is read without a Nothing test, so a view model
                                     ' must already have been built. The loading and centre-button
                                     ' flags are cleared directly because the old model stays
                                     ' bound until the rebuild.
                                     If _ViewModel.ResultSearch IsNot Nothing Then
                                         _ViewModel.ResultSearch.ShowSearchButtonCenter = False
                                         _ViewModel.ResultSearch.IsLoadingSearchData = False
                                     End If
                                     Dim serverViewModel As ServerSearchViewModel = CType(SearchServerSelect.DataContext, ServerSearchViewModel)
                                     If serverViewModel IsNot Nothing Then
                                         Dim ItemSelected As AIServerConnection = serverViewModel.ServerItemSelected
                                         If ItemSelected IsNot Nothing Then
                                             SearchServerSelect.txtAIServerName.Text = ItemSelected.AIServer.ServerName
                                             ' The selected AIServer object is cached under the
                                             ' key CurrentAIServerConnecting before the connection
                                             ' is initialized.
                                             PluginCacheProvider.[Set]("CurrentAIServerConnecting", ItemSelected.AIServer)
                                             ' serverItem is typed Object, so serverItem.AIServer
                                             ' is a late-bound member access. It is resolved at
                                             ' run time on the AIServerConnection passed as the
                                             ' last argument.
                                             Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, Async Sub(serverItem As Object)
                                                                                                                       If serverItem IsNot Nothing Then
                                                                                                                           ' On False, the old, already reset view model stays
                                                                                                                           ' in place and no message is shown from here.
                                                                                                                           Dim initResult As Boolean = Await ResponseWrapper.InitAIServerConnection(CType(serverItem.AIServer, AIConnectionSetting))
                                                                                                                           If initResult Then
                                                                                                                               _ViewModel = New RecordingSearchViewModel()
                                                                                                                               AddHandlerRecordingSearchControl()
                                                                                                                               LoadFilterControlModel()
                                                                                                                               If Me._ResearchType.Equals(Constants.SystemType.People) Then
                                                                                                                                   If Me._ViewModel IsNot Nothing Then
                                                                                                                                       Me._ViewModel.ResearchPeople(Me._Attributes, Constants.SystemType.People, Me._IsSetSimilarityToLow, "")
                                                                                                                                   End If
                                                                                                                               End If
                                                                                                                           End If
                                                                                                                       End If
                                                                                                                   End Sub, ItemSelected)

                                         End If
                                     End If
                                 End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try


    End Sub

    Private Sub _ChangeServerThread_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _ChangeServerThread.ProgressChanged

    End Sub

    ''' <summary>
    ''' Runs after DoWork returns, which is before the queued connection callback has finished.
    ''' Clearing the guard here allows the next selection change.
    ''' </summary>
    Private Sub _ChangeServerThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _ChangeServerThread.RunWorkerCompleted
        Me.Dispatcher.Invoke(Sub()
                                 SploadingModel.Visibility = Visibility.Collapsed
                                 _IsChangeServer = False
                             End Sub)
    End Sub

    ''' <summary>
    ''' The gallery width is the result grid's width minus this offset: a grid 1260 px wide gives
    ''' 1230.
    ''' </summary>
    Private Const ContainingControlOffset As Double = 30
    ''' <summary>
    ''' Result-grid resize handler. ResultSearch must exist whenever _ViewModel is set.
    ''' AutoResponsiveListView is called once the new width is in place.
    ''' </summary>
    Private Sub UpdateResponsive(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        If _ViewModel IsNot Nothing Then
            _ViewModel.ResultSearch.GallaryWidth = GridResult.ActualWidth - ContainingControlOffset
            _ViewModel.AutoResponsiveListView()
        End If
    End Sub

    ''' <summary>
    ''' Builds the result counter text. The loaded count is first clamped to the total: 60 loaded of
    ''' 40 shows 40 of 40. Totals above 5000 show the loaded count over a fixed 5000+ instead of the
    ''' real total; for example, 120 of 7000 becomes 120/5000+ followed by the Results text.
    ''' </summary>
    Private Sub UpdateResultSearchContent(resultCount As Integer, totalResultCount As Integer)
        If resultCount > totalResultCount Then
            resultCount = totalResultCount
        End If
        If (totalResultCount > 5000) Then
            _ViewModel.ResultSearch.ResultSearchContent = $"{resultCount}/{5000}+ {My.Resources.Resources.Results}"
        Else
            _ViewModel.ResultSearch.ResultSearchContent = $"{resultCount} {My.Resources.Resources.OfResult} {totalResultCount} {My.Resources.Resources.Results}"
        End If

    End Sub
    ''' <summary>
    ''' Prepares the result area for a new search. It clears the no-result flag, every thumbnail
    ''' cache and the prefetch thread, closes the detail view, scrolls to the top, shows the centred
    ''' search button and resets the counter to zero of zero. The server session is not cancelled
    ''' here.
    ''' </summary>
    Private Sub ClearDataRecordingSearch()
        Try
            _IsNoFaceSimilarityResult = False
            ClearAllDataCache()
            RecordingResultConntrol.CloseDetailThumbnailItem(False, True)
            RecordingResultConntrol.ResultViewer.ScrollToTop()
            If _ViewModel IsNot Nothing Then
                _ViewModel.DisplaySearchButtonCenterScreen(True)
                _ViewModel.ResultSearch.ResetValue()
                UpdateResultSearchContent(0, 0)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Gives the timeline new empty collections by assigning new instances instead of clearing the
    ''' old ones.
    ''' </summary>
    Private Sub ClearDataTimeline()
        Try
            If _ViewModel IsNot Nothing Then
                _ViewModel.ResultSearch.ListFinalThumbnailResult = New ObservableCollection(Of ThumbnailModel)
                _ViewModel.ResultSearch.ListCamera = New ObservableCollection(Of AICameraInfo)
                _ViewModel.ResultSearch.ListTimeHeader = New ObservableCollection(Of TimeHeader)
            End If


        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Search started from the view model's event. isResearch keeps its default True, so, unlike
    ''' the search button, the latest conditions are not saved.
    ''' </summary>
    Private Sub RunSearchRecording()
        SearchRecordingData()
    End Sub

    ''' <summary>
    ''' Reruns the search with the new sort and saves the conditions. IsChangeSortSearch makes
    ''' SearchRecordingData start a new search even while one is loading, instead of treating the
    ''' call as a cancel. The call is ignored while _IsNoFaceSimilarityResult is set, and only the
    ''' next ClearDataRecordingSearch clears that flag.
    ''' </summary>
    Private Sub SearchBySortItemSelected()
        If Not _IsNoFaceSimilarityResult Then
            ClearDataRecordingSearch()
            SearchRecordingData(False, True)
        End If


    End Sub

    ''' <summary>
    ''' Loads the next page when the result view is scrolled. Once the view model allows loading
    ''' more and the server is reachable, it runs the search task with the flag as scrollFlag: True
    ''' appends the prefetched page, False would open a new session. It uses the token source of the
    ''' last search, which must already exist. A connection error shows a message; in timeline mode,
    ''' the timeline is rebuilt from the enlarged result list.
    ''' </summary>
    Private Async Sub SearchRecordingByScrollChanged(IsScrollFlag As Boolean)
        Try
            If _ViewModel.ValidLoadMoreThumbnailItem() Then
                If Await CheckConnectionAsync() Then
                    Await InitializeSearchRecordingTask(_CancelTokenSource.Token, IsScrollFlag)
                    If BaseClientApi.HasExceptionErrorRequest Or Utilities.HasInternalServerError Then
                        Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                        Return
                    End If
                    If Not _ViewModel.FaceSearchModel.IsActiveTimeline AndAlso _ViewModel.ResultSearch.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.TimeLine Then
                        GetResultOfTimeline()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as SearchRecordingByScrollChanged, triggered by the Load More button.
    ''' </summary>
    Private Async Sub SearchRecordingByLoadMoreButton(IsLoadMoreFlag As Boolean)
        Try
            If _ViewModel.ValidLoadMoreThumbnailItem() Then
                If Await CheckConnectionAsync() Then
                    Await InitializeSearchRecordingTask(_CancelTokenSource.Token, IsLoadMoreFlag)
                    If BaseClientApi.HasExceptionErrorRequest Or Utilities.HasInternalServerError Then
                        Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                        Return
                    End If
                    If Not _ViewModel.FaceSearchModel.IsActiveTimeline AndAlso _ViewModel.ResultSearch.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.TimeLine Then
                        GetResultOfTimeline()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point of a search. When a search is loading and this call is not a sort change, it
    ''' acts as the cancel button: it restores the button caption and cancels the session. Otherwise
    ''' it validates the filters, saves them if required, clears results and timeline, creates a
    ''' fresh token source and result index, checks the server and the current user, and runs the
    ''' search task. Only OperationCanceledException is caught, so any other exception leaves this
    ''' Async Sub unhandled.
    ''' </summary>
    Private Async Sub SearchRecordingData(Optional isResearch As Boolean = True, Optional IsChangeSortSearch As Boolean = False)
        Try
            If _ViewModel Is Nothing Then
                Return
            End If
            If Not IsChangeSortSearch AndAlso _ViewModel.ResultSearch.IsLoadingSearchData Then
                _ViewModel.SearchButtonName = My.Resources.Resources.DisplayTextSearchButton
                ' isCancelClicked True also cancels the server session. Execution then falls
                ' through to hiding the centre button.
                CancelSearchThumbnailRequest(True)
            Else
                If Not ValidFilterSearchRequest() Then
                    Return
                End If
                ' Conditions are saved only for searches started by the search button or by a sort
                ' change, where isResearch is False.
                If Not isResearch AndAlso _ViewModel.FilterSearchModel IsNot Nothing Then
                    _ViewModel.FilterSearchModel.SaveLastestConditionSearch()
                End If
                ClearDataRecordingSearch()
                ClearDataTimeline()
                _ViewModel.OnActiveTimelistDisplayMode()
                ' The result index restarts at zero because each search opens a new server
                ' session.
                _SearchResultIndex = 0
                _CancelTokenSource = New CancellationTokenSource()
                _ViewModel.IsCancelSearchRequest = False
                If Not Await CheckConnectionAsync() Then
                    Return
                End If
                ' CheckConnectionAsync has already set the loading flag, so it is cleared here
                ' directly before the administrator-changed message is shown and the search
                ' buttons are restored.
                If ASM300Service.CurrentUser = String.Empty Then
                    _ViewModel.ResultSearch.IsLoadingSearchData = False
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ASM300AdministratorChangedError, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    _ViewModel.SearchButtonName = My.Resources.Resources.DisplayTextSearchButton
                    _ViewModel.ResultSearch.ShowSearchButtonCenter = True
                    Return
                End If
                ' Awaited so the checks below see the state the task left. scrollFlag False makes
                ' the task open a new session and fill the first page.
                Await InitializeSearchRecordingTask(_CancelTokenSource.Token, False)
                If BaseClientApi.HasExceptionErrorRequest Or Utilities.HasInternalServerError Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                ElseIf Not _ViewModel.IsCancelSearchRequest AndAlso (_ViewModel.ResultSearch.ListThumbnailResult Is Nothing OrElse _ViewModel.ResultSearch.ListThumbnailResult.Count = 0) Then
                    _ViewModel.ResultSearch.IsLoadingSearchData = False
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoResultMatchingSearchMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1)
                    _ViewModel.SearchButtonName = My.Resources.Resources.DisplayTextSearchButton
                    ' If the failed search was sorted by similarity, the flag is set before the
                    ' sort is switched to ListSortItems(0). The sort-change handler triggered by
                    ' that switch is then ignored.
                    If _ViewModel.ResultSearch.SortItemSelected IsNot Nothing AndAlso _ViewModel.ResultSearch.SortItemSelected.SortType.Equals(Constants.SortType.Similarity) Then
                        _IsNoFaceSimilarityResult = True
                        _ViewModel.ResultSearch.SortItemSelected = _ViewModel.ResultSearch.ListSortItems(0)
                    End If
                End If
            End If
            ' Reached on every path that did not return early, including the cancel path, so the
            ' centred search button is hidden after both a cancel and a finished search.
            _ViewModel.DisplaySearchButtonCenterScreen(False)
            If Not _ViewModel.FaceSearchModel.IsActiveTimeline AndAlso _ViewModel.ResultSearch.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.TimeLine Then
                GetResultOfTimeline()
            End If
        Catch ex As OperationCanceledException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the results as loading, then tests the AI server. Only a result equal to the numeric
    ''' value of WebExceptionStatus.ConnectFailure, as text, counts as unreachable: it clears the
    ''' loading flag, shows the server name with the connection error and returns False. A Nothing
    ''' or empty result, or any other value, returns True with the loading flag still set.
    ''' </summary>
    Private Async Function CheckConnectionAsync() As Task(Of Boolean)
        _ViewModel.ResultSearch.IsLoadingSearchData = True
        Dim testResult As TestServerResult = Await SysnFaceWatchlistViewModel.CheckSeverAIComunicate(PluginConfigUtils.AIConnectionSetting)
        If testResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(testResult.Result) Then
            If testResult.Result.Equals(WebExceptionStatus.ConnectFailure.GetHashCode().ToString()) Then
                _ViewModel.ResultSearch.IsLoadingSearchData = False
                Utilities.ShowMessageBox(New MessageBoxUI(PluginConfigUtils.AIConnectionSetting.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.ConnectToServerErrorMessage, True), False, True, 1)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the whole server round trip on a pool task, so SearchThumbnailRequest can block on its
    ''' waits and polling without holding the UI thread. The per-search flags, including the error
    ''' flag, are reset at the start, and nothing runs once the request was cancelled. The returned
    ''' Task is the already completed inner task, so awaiting the outer one is enough.
    ''' </summary>
    Private Async Function InitializeSearchRecordingTask(ByVal token As CancellationToken, Optional scrollFlag As Boolean = False) As Task(Of Task)
        Dim searchTask As Task = Task.Factory.StartNew(Sub()
                                                           If Not _ViewModel.IsCancelSearchRequest Then
                                                               _ExceedSearchMaxConfig = False
                                                               _SessionHasExceedLitmit = False
                                                               _SessionExpiredTime = False
                                                               BaseClientApi.HasExceptionErrorRequest = False
                                                               _ViewModel.ResultSearch.IsDisplayLoadMoreButtonBottom = False
                                                               _ViewModel.SearchButtonName = My.Resources.Resources.DisplayTextCancelButton
                                                               _ViewModel.FlagCheckedChangeFilterItem = False
                                                               _ViewModel.FlagSearching = True
                                                               _ViewModel.ResultSearch.GallaryWidth = GridResult.ActualWidth - ContainingControlOffset
                                                               _ViewModel.ResultSearch.IsLoadingSearchData = True
                                                               SearchThumbnailRequest(token, scrollFlag)
                                                           End If
                                                       End Sub)
        Await searchTask
        ' The time-out message is shown here only after a scroll or Load More request, and only
        ' when that request's page fetch had already marked the session as expired.
        If scrollFlag AndAlso _SessionExpiredTime Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SearchSessionTimeOut, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
        End If
        Return searchTask
    End Function

    ''' <summary>
    ''' Called on the search task's thread at the end of SearchThumbnailRequest. It restores the
    ''' search button and the loading flag, then decides on the Load More button. The button is
    ''' never shown in timeline mode; otherwise it appears only while fewer results are loaded than
    ''' the total and the search was not cancelled. For example, 100 of 340 shows it and 340 of 340
    ''' hides it.
    ''' </summary>
    Private Sub SearchRecordingIsCompleted()
        Try

            _ViewModel.SearchButtonName = My.Resources.Resources.DisplayTextSearchButton
            _ViewModel.ResultSearch.IsLoadingSearchData = False
            If _ViewModel.ResultSearch.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.TimeLine Then
                _ViewModel.ResultSearch.IsDisplayLoadMoreButtonBottom = False
            Else
                If _ViewModel.ResultSearch.ResultCount < _ViewModel.ResultSearch.TotalDataResult AndAlso Not _ViewModel.IsCancelSearchRequest Then
                    _ViewModel.ResultSearch.IsDisplayLoadMoreButtonBottom = True
                Else
                    _ViewModel.ResultSearch.IsDisplayLoadMoreButtonBottom = False
                End If
            End If
            RecordingSearchSizeChanged()

            ' The filter-changed flag is cleared only when no filter item changed while the search
            ' ran. FlagCheckedChangeFilterItem was reset when the task started.
            If Not _ViewModel.FlagCheckedChangeFilterItem Then
                _ViewModel.IsFilterDataChanged = False
            End If

            ' The retry counter restarts for the next session, and the session-limit message is
            ' shown once per completed request.
            _RetryTime = 0
            If (_SessionHasExceedLitmit) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SessionExceedLimitMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Stops the running search. It cancels the token and marks the request cancelled, so the loops
    ''' and work items stop. The server-side cancel is sent only when isCancelClicked is True, which
    ''' SearchRecordingData passes for the cancel button. The loading and Load More indicators are
    ''' cleared and all caches are emptied, which also stops the prefetch thread.
    ''' </summary>
    Private Sub CancelSearchThumbnailRequest(Optional ByVal isCancelClicked As Boolean = False)
        Try
            If _CancelTokenSource IsNot Nothing Then
                _CancelTokenSource.Cancel()
                _ViewModel.IsCancelSearchRequest = True
            End If
            If Not String.IsNullOrEmpty(_SearchSessionID) Then
                If isCancelClicked Then
                    Dim cancelThumbnailSearchRqst As CancelSearchThumbnailRequest = New CancelSearchThumbnailRequest()
                    cancelThumbnailSearchRqst.search_session_id = _SearchSessionID
                    RequestAPI.GetInstance().CancelThumbnailSearchResult(cancelThumbnailSearchRqst)
                    If Not cancelThumbnailSearchRqst Is Nothing Then
                        _SearchSessionID = String.Empty
                    End If
                End If
            End If
            _ViewModel.ResultSearch.IsLoadingSearchData = False
            _ViewModel.ResultSearch.IsDisplayLoadMoreButtonBottom = False
            ClearAllDataCache()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the log, batch and prefetch caches, then stops the prefetch thread.
    ''' StopThreadGetThumbnailBackground also clears both progress flags, which makes running
    ''' batches stop queuing and skip downloads.
    ''' </summary>
    Private Sub ClearAllDataCache()
        Try
            If _LogGetThumbnailForMultiThread IsNot Nothing Then
                _LogGetThumbnailForMultiThread.Clear()
            End If

            If _LocalMultiThreadThumbnails IsNot Nothing Then
                _LocalMultiThreadThumbnails.Clear()
            End If

            If _LocalCacheThumbnails IsNot Nothing Then
                _LocalCacheThumbnails.Clear()
            End If

            StopThreadGetThumbnailBackground()

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try


    End Sub

    ''' <summary>
    ''' Checks, in order: the sort item, face-similarity availability, the similarity time limit and
    ''' the custom date range. It shows the first failing message and returns False. A custom range
    ''' fails when it is reversed or longer than 31 days: exactly 31 days passes, 31 days and one
    ''' minute fails. Finally, it builds a request with the range in UTC and lets the view model
    ''' check its camera list; this method shows no message for that check.
    ''' </summary>
    Private Function ValidFilterSearchRequest() As Boolean
        Try
            If _ViewModel.ValidSortItemSelected(True) = False Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.DisplayMessageErrorRelevanceSortIItem, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                Return False
            End If

            If _ViewModel.ValidFaceSimilaritySelected(True) = False Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SearchByFaceSimilarityUnavailable, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                Return False
            End If

            If _ViewModel.IsFaceSimilaritySelected = True Then
                If _ViewModel.ValidLimitTimeOfFaceSimilarity() = False Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SearchByFaceSimilarityLimit24Hours, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                End If
            End If

            If (_ViewModel.DateSearch.IsQuickSearchDate = False) Then
                If (_ViewModel.DateSearch.DateFrom > _ViewModel.DateSearch.DateTo OrElse (_ViewModel.DateSearch.DateTo - _ViewModel.DateSearch.DateFrom).TotalDays > 31) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.InvalidTimeRange, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                End If
            End If
            ' This request is built only for the camera check. SearchThumbnailRequest builds its
            ' own request for the actual search.
            Dim searchRequest As ThumbnailSearchRequest = New ThumbnailSearchRequest With {.DateFrom = _ViewModel.DateSearch.DateFrom.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss"), .DateTo = _ViewModel.DateSearch.DateTo.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss")}

            _ViewModel.CreateThumbnailSearchRequest(searchRequest)
            If _ViewModel.ValidCameraSearchRequest(searchRequest) = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The search button passes isResearch False, so the current conditions are saved as the latest
    ''' ones.
    ''' </summary>
    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs)
        SearchRecordingData(False)
    End Sub

    ''' <summary>
    ''' Runs on the search task's thread. With scrollFlag False, it builds a new request, opens a
    ''' server session, waits two seconds, polls the first page and turns it into displayed
    ''' thumbnails. With scrollFlag True, it displays the page prefetched in _LocalCacheThumbnails,
    ''' fetching it first only if no prefetch is running and the cache is empty. Both paths then
    ''' complete the search and start prefetching the following page, unless an error, the result
    ''' limit or an expired session stopped it.
    ''' </summary>
    Public Sub SearchThumbnailRequest(ByVal token As CancellationToken, Optional scrollFlag As Boolean = False)
        Try
            If token.IsCancellationRequested Then
                Return
            End If
            If scrollFlag = False Then
                Dim saerchThumbnailsRqst As ThumbnailSearchRequest = New ThumbnailSearchRequest
                _ViewModel.CreateThumbnailSearchRequest(saerchThumbnailsRqst)
                _ViewModel.SearchRequest = saerchThumbnailsRqst
                _SearchSessionID = String.Empty

                Dim thumbnailSessionSearchResponse = RequestAPI.GetInstance().GetThumbnailSearchSession(saerchThumbnailsRqst)
                ' The session is accepted only when Status is the literal 'true' and a ResultBody
                ' is present. Otherwise the details are scanned for S0001 with 'Session upper
                ' limit', which is reported at completion.
                If thumbnailSessionSearchResponse IsNot Nothing AndAlso thumbnailSessionSearchResponse.StatusBody IsNot Nothing AndAlso "true".Equals(thumbnailSessionSearchResponse.StatusBody.Status) AndAlso thumbnailSessionSearchResponse.ResultBody IsNot Nothing Then
                    _SearchSessionID = thumbnailSessionSearchResponse.ResultBody.SessionId
                Else
                    If thumbnailSessionSearchResponse IsNot Nothing AndAlso thumbnailSessionSearchResponse.StatusBody IsNot Nothing AndAlso thumbnailSessionSearchResponse.StatusBody.Details IsNot Nothing Then
                        _SessionHasExceedLitmit = thumbnailSessionSearchResponse.StatusBody.Details.Where(Function(a) "S0001".Equals(a.Code) AndAlso "Session upper limit".Equals(a.Message)).Any
                    End If
                End If
                thumbnailSessionSearchResponse = Nothing

                If Not String.IsNullOrEmpty(_SearchSessionID) Then
                    ' If the token is cancelled during this two-second wait, Wait throws an
                    ' AggregateException. The Catch below logs it, so SearchRecordingIsCompleted
                    ' and the prefetch are skipped.
                    Task.Delay(2000, token).Wait()
                    Dim thumbnailResultSearchResponse = SearchResultThumbnailRequest(token, New SearchThumbnailResultRequest, scrollFlag)
                    If thumbnailResultSearchResponse IsNot Nothing AndAlso thumbnailResultSearchResponse.StatusBody IsNot Nothing AndAlso "true".Equals(thumbnailResultSearchResponse.StatusBody.Status) AndAlso thumbnailResultSearchResponse.ResultBody IsNot Nothing Then
                        ' Integer.Parse throws on a non-numeric count. The exception is logged and
                        ' the method ends before the page is displayed.
                        _ViewModel.ResultSearch.TotalDataResult = Integer.Parse(thumbnailResultSearchResponse.ResultBody.ResultCount)
                        ' Only the first page's entries are kept for export.
                        _ViewModel.ExportSearchResult = thumbnailResultSearchResponse.ResultBody.SearchResult
                        FillThumbnailFromSearchResult(token, thumbnailResultSearchResponse.ResultBody.SearchResult)
                    End If
                    thumbnailResultSearchResponse = Nothing
                End If
            Else
                ' When a prefetch is running, no second fetch starts here; FillThumbnailFromCache
                ' waits for the running one instead.
                If _IsGettingAdvancedThumbnail = False AndAlso _LocalCacheThumbnails.Count = 0 Then
                    GetThumbnailFromAnotherThread(token)
                End If
                If BaseClientApi.HasExceptionErrorRequest Then
                    _ViewModel.ResultSearch.IsLoadingSearchData = False
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                                                          End Sub)
                    Return
                End If
                ' Appends the cached page. Only the next prefetch refills the cache.
                FillThumbnailFromCache(token)
            End If
            ' Runs before the next prefetch starts, so the Load More decision uses counts that
            ' already include this page.
            SearchRecordingIsCompleted()
            If BaseClientApi.HasExceptionErrorRequest = False AndAlso _ExceedSearchMaxConfig = False AndAlso _SessionExpiredTime = False Then
                StartAnotherThreadGetThumbnail(token)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the next prefetch only while fewer thumbnails are shown than the server's total and
    ''' the search was not cancelled. For 50 shown of 50, it instead empties the caches so no stale
    ''' page remains.
    ''' </summary>
    Private Sub StartAnotherThreadGetThumbnail(token As CancellationToken)
        Try
            If _ViewModel Is Nothing OrElse _ViewModel.ResultSearch Is Nothing Then
                Return
            End If

            If _ViewModel IsNot Nothing AndAlso _ViewModel.ResultSearch IsNot Nothing AndAlso _ViewModel.ResultSearch.ResultCount < _ViewModel.ResultSearch.TotalDataResult AndAlso _ViewModel.IsCancelSearchRequest = False Then
                StartThreadGetThumbnailBackground(token)
            Else
                _LocalCacheThumbnails.Clear()
                _LocalMultiThreadThumbnails.Clear()
                _LogGetThumbnailForMultiThread.Clear()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Polls the server for one page of the open session; in scroll mode it asks for entries after
    ''' _SearchResultIndex. Details with ResponseCode00002 or ResponseCode00003 make it wait two
    ''' seconds and call itself again. On the thirtieth consecutive retry, after 29 waits or about
    ''' 58 seconds, it shows the time-out message, marks the search cancelled and returns the last
    ''' response. A cancelled token returns Nothing at the start of any attempt.
    ''' </summary>
    Public Function SearchResultThumbnailRequest(ByVal token As CancellationToken, searchResultRqst As SearchThumbnailResultRequest, Optional scrollFlag As Boolean = False) As ThumbnailSearchResultResponse
        Dim result As ThumbnailSearchResultResponse = New ThumbnailSearchResultResponse()
        Try
            If token.IsCancellationRequested Then
                Return Nothing
            End If
            If scrollFlag = False Then

                result = RequestAPI.GetInstance().GetThumbnailSearchResult(searchResultRqst, _SearchSessionID)
            Else
                searchResultRqst.ResultFrom = (Me._SearchResultIndex + 1).ToString()
                result = RequestAPI.GetInstance().GetThumbnailSearchResult(searchResultRqst, _SearchSessionID)
            End If
            Dim sessionUpperLimit As Boolean = False
            If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso result.StatusBody.Details IsNot Nothing Then

                ' Only the first detail with a recognized code is acted on, because each
                ' recognized case leaves the loop. S0001 records the session limit but does not
                ' cause a retry.
                For Each item As ItemDetails In result.StatusBody.Details
                    Select Case item.Code
                        Case AppConstant.ResponseCode00002
                            sessionUpperLimit = True
                            Exit For
                        Case AppConstant.ResponseCode00003
                            sessionUpperLimit = True
                            Exit For
                        Case "S0001"
                            If "Session upper limit".Equals(item.Message) Then _SessionHasExceedLitmit = True
                            Exit For
                        Case Else

                    End Select
                Next
            End If
            If sessionUpperLimit = False Then
                If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) AndAlso result.ResultBody IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(result.ResultBody.ResultCount) Then
                        If _ViewModel IsNot Nothing AndAlso _ViewModel.ResultSearch IsNot Nothing Then
                            ' The index advances by the size of the returned page, and the total
                            ' is replaced by the server's count, only when a count is present.
                            _SearchResultIndex += result.ResultBody.SearchResult.Count
                            _ViewModel.ResultSearch.TotalDataResult = CType(result.ResultBody.ResultCount, Integer)
                        End If

                    End If

                End If
                Return result
            End If

            _RetryTime += 1
            If _RetryTime = 30 Then
                _RetryTime = 0
                Application.Current.Dispatcher.Invoke(Sub()
                                                          Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SearchCommandTimeoutMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                                                      End Sub)
                _ViewModel.IsCancelSearchRequest = True
                Return result
            End If
            Thread.Sleep(2000)
            Return SearchResultThumbnailRequest(token, searchResultRqst, scrollFlag)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return result
    End Function


    ' This function use for normal search
    Public Sub FillThumbnailFromSearchResult(ByVal token As CancellationToken, searchResultData As List(Of ThumbnailItemResult))
        ' Set before the batches start. Besides letting OpenThreadGetThumbnail queue work, it
        ' makes a concurrent FillThumbnailFromCache wait until this page is done.
        Me._IsGettingAdvancedThumbnail = True
        Try
            ' Splits the page into batches of at most GetMaxDegreeOfParallelThread entries: 50
            ' entries with a maximum of 8 give six batches of 8 and one of 2.
            Dim listSearchResult As List(Of List(Of ThumbnailItemResult)) = SeparateListThumbnail(searchResultData)
            For Each thumbnailResultItems As List(Of ThumbnailItemResult) In listSearchResult
                ' Before each batch, the loop stops on cancellation or once the result limit was
                ' hit; in the limit case, CheckResultDataExceedMaxConfig also shows the limit
                ' message.
                If token.IsCancellationRequested OrElse CheckResultDataExceedMaxConfig() Then
                    Exit For
                End If

                ' Blocks until every download of the batch has finished. Only non-empty batches
                ' are displayed and counted.
                Dim thumbnailObjects As List(Of BaseThumbnail) = GetThumbnailMultiThread(thumbnailResultItems)
                If thumbnailObjects IsNot Nothing AndAlso thumbnailObjects.Count > 0 Then
                    UpdateListThumbnail(token, thumbnailObjects)
                    UpdateResultSearchContent(_ViewModel.ResultSearch.ResultCount, _ViewModel.ResultSearch.TotalDataResult)
                End If
            Next

            ' Numbers every displayed thumbnail 0, 1, 2, … in group order, across all groups.
            If _ViewModel.ResultSearch.ListThumbnailResult IsNot Nothing Then
                Dim Idx As Integer = 0
                For Each SearchItem As ThumbnailSearchItem In _ViewModel.ResultSearch.ListThumbnailResult
                    If SearchItem.ListThumbnail IsNot Nothing Then
                        For Each ThumbItem As BaseThumbnail In SearchItem.ListThumbnail
                            ThumbItem.ItemIndex = Idx
                            Idx = Idx + 1
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        ' Cleared after the Try block, so it is reset even when a batch failed.
        _IsGettingAdvancedThumbnail = False
    End Sub

    ' This function use for get LoadBackground Search 
    Public Sub FillThumbnailFromCache(ByVal token As CancellationToken)
        Try
            ' Polls every 500 ms until a running prefetch finishes. The wait has no time-out; it
            ' ends when GetThumbnailFromAnotherThread or StopThreadGetThumbnailBackground clears
            ' the flag.
            While _IsGettingAdvancedThumbnail
                Thread.Sleep(500)
            End While

            ' Each cached batch is appended in the order it was prefetched, with the same limit
            ' and cancellation checks as the first page.
            For Each thumbnailObjects As List(Of BaseThumbnail) In _LocalCacheThumbnails

                If token.IsCancellationRequested OrElse CheckResultDataExceedMaxConfig() Then
                    Exit For
                End If

                If thumbnailObjects.Count > 0 Then
                    UpdateListThumbnail(token, thumbnailObjects)
                    UpdateResultSearchContent(_ViewModel.ResultSearch.ResultCount, _ViewModel.ResultSearch.TotalDataResult)
                End If

            Next

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one batch on the UI thread. It reads the result limit again, places the thumbnails by
    ''' the selected sort and adds the number actually placed to ResultCount. A sort other than
    ''' Similarity, Newest or Oldest places nothing and adds 0.
    ''' </summary>
    Private Sub UpdateListThumbnail(ByVal token As CancellationToken, baseThumbnail As List(Of BaseThumbnail))
        Try
            Application.Current.Dispatcher.Invoke(Sub()
                                                      If _ViewModel.ResultSearch.ListThumbnailResult IsNot Nothing Then

                                                          Dim sort As Constants.SortType = _ViewModel.ResultSearch.SortItemSelected.SortType
                                                          _NumberMaxResultConfig = Utilities.GetMaxResultSearchConfig()
                                                          Dim loadedThumbnailCount = 0
                                                          Select Case sort
                                                              Case Constants.SortType.Similarity
                                                                  loadedThumbnailCount = LoadThumbnailByRelevanceSort(token, baseThumbnail)
                                                              Case Constants.SortType.Newest, Constants.SortType.Oldest
                                                                  loadedThumbnailCount = LoadThumbnailByDescendingOrAcendingSort(token, baseThumbnail)
                                                              Case Else
                                                          End Select

                                                          _ViewModel.ResultSearch.ResultCount += loadedThumbnailCount
                                                          _ViewModel.AutoResponsiveListView()
                                                      End If

                                                  End Sub)

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Both parts are queued with BeginInvoke at the same priority, so the headers are rebuilt
    ''' before the grid that reads them.
    ''' </summary>
    Private Sub GetResultOfTimeline()
        Try
            GetThumbnailInfor()
            GetThumbnailByTimeline()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the timeline headers on the UI thread. The camera list becomes the face-supported
    ''' cameras, and each distinct thumbnail time gets a header numbered from 1 in the order found.
    ''' The first header of each calendar day shows the date on one line and the long time on the
    ''' next; later headers of the same day show only the time. Example: times 10:00 and 11:00, then
    ''' 09:00 of the next day, give date plus 10:00, then 11:00, then date plus 09:00.
    ''' </summary>
    Private Sub GetThumbnailInfor()
        Try
            Application.Current.Dispatcher.BeginInvoke((Sub()
                                                            _ViewModel.ResultSearch.ListCamera.Clear()
                                                            _ListTimeLive.Clear()
                                                            _ViewModel.ResultSearch.ListTimeHeader.Clear()
                                                            _ViewModel.ResultSearch.ListCamera = _ViewModel.GetFaceSupportedCamera()
                                                            If _ViewModel.ResultSearch.ListThumbnailResult.Count > 0 Then

                                                                ' A far-future sentinel, so the first thumbnail
                                                                ' never falls on the same day and always gets a date
                                                                ' line.
                                                                Dim tempDate As New DateTime(2999, 12, 31)
                                                                Dim time As TimeHeader = Nothing
                                                                Dim i As Integer = 1
                                                                Dim items As New ObservableCollection(Of String)
                                                                For Each column As ThumbnailSearchItem In _ViewModel.ResultSearch.ListThumbnailResult
                                                                    For Each item As BaseThumbnail In column.ListThumbnail
                                                                        ' Times are distinct by exact DateTime value, so two
                                                                        ' thumbnails taken at the same instant share one
                                                                        ' header.
                                                                        If Not _ListTimeLive.Contains(item.DateThumbnailItem) Then
                                                                            _ListTimeLive.Add(item.DateThumbnailItem)
                                                                            time = New TimeHeader With {.Id = i, .DateItem = item.DateThumbnailItem}
                                                                            If Not CompareDate(tempDate, item.DateThumbnailItem) Then
                                                                                tempDate = item.DateThumbnailItem
                                                                                time.Header = item.DateThumbnailItem.ToString("yyyy/MM/dd") & vbLf & item.DateThumbnailItem.ToLongTimeString
                                                                            Else
                                                                                time.Header = item.DateThumbnailItem.ToLongTimeString()
                                                                            End If
                                                                            _ViewModel.ResultSearch.ListTimeHeader.Add(time)
                                                                            i += 1
                                                                        End If

                                                                    Next
                                                                Next
                                                            End If
                                                        End Sub))
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one timeline row per camera in ListCamera, with one cell per header. A cell holds the
    ''' camera's thumbnail taken exactly at that header's time, or an empty BaseThumbnail carrying
    ''' only camera, index and time. Each cell scans every thumbnail, so the cost grows with cameras
    ''' × headers × thumbnails.
    ''' </summary>
    Private Sub GetThumbnailByTimeline()
        Try
            Application.Current.Dispatcher.BeginInvoke((Sub()
                                                            _ViewModel.ResultSearch.ListFinalThumbnailResult.Clear()
                                                            Dim thumbnaiModel As ThumbnailModel = Nothing
                                                            Dim thumbItem As BaseThumbnail = Nothing
                                                            For Each cam As AICameraInfo In _ViewModel.ResultSearch.ListCamera
                                                                thumbnaiModel = New ThumbnailModel With {.Camera = cam}
                                                                For thumbIndex = 0 To _ViewModel.ResultSearch.ListTimeHeader.Count - 1
                                                                    Dim ExistItem As Boolean = False
                                                                    For Each column As ThumbnailSearchItem In _ViewModel.ResultSearch.ListThumbnailResult
                                                                        For Each item As BaseThumbnail In column.ListThumbnail
                                                                            ' On a match, the GoTo jumps past the rest of the
                                                                            ' current group's thumbnails and continues with the
                                                                            ' next group.
                                                                            If item.CameraInfo.CameraID.Equals(cam.CameraID) AndAlso DateTime.Compare(item.DateThumbnailItem, _ViewModel.ResultSearch.ListTimeHeader.Item(thumbIndex).DateItem) = 0 Then
                                                                                thumbItem = item
                                                                                thumbItem.ThumbIndex = thumbIndex
                                                                                thumbnaiModel.ListThumbnail.Add(thumbItem)
                                                                                ExistItem = True
                                                                                GoTo ContinueAddThumb
                                                                            End If
                                                                        Next
ContinueAddThumb:
                                                                    Next
                                                                    If Not ExistItem Then
                                                                        Dim bThumb As New BaseThumbnail With {.CameraInfo = cam,
                                                                                        .ThumbIndex = thumbIndex,
                                                                                        .DateThumbnailItem = _ViewModel.ResultSearch.ListTimeHeader.Item(thumbIndex).DateItem}
                                                                        thumbnaiModel.ListThumbnail.Add(bThumb)
                                                                    End If
                                                                Next
                                                                ' A row is added only when it has cells, which is
                                                                ' every row as long as at least one header exists.
                                                                If thumbnaiModel.ListThumbnail.Count > 0 Then
                                                                    _ViewModel.ResultSearch.ListFinalThumbnailResult.Add(thumbnaiModel)
                                                                End If
                                                            Next
                                                        End Sub))
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' True when ListCamera already holds a camera with the same CameraID. A failure is logged and
    ''' reported as False.
    ''' </summary>
    Private Function IsExistCamera(cam As AICameraInfo)
        Try
            For Each item As AICameraInfo In _ViewModel.ResultSearch.ListCamera
                If cam.CameraID = item.CameraID Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when both values fall on the same calendar day, ignoring the time of day.
    ''' </summary>
    Private Function CompareDate(date1 As DateTime, date2 As DateTime) As Boolean
        Dim result As Boolean = False
        If (date1.Year = date2.Year AndAlso date1.Month = date2.Month AndAlso date1.Day = date2.Day) Then
            result = True
        End If
        Return result
    End Function


    ''' <summary>
    ''' Similarity order keeps a single group. Every thumbnail goes into the first
    ''' ThumbnailSearchItem in the order received; that item is created with DateItem MinValue when
    ''' the list is empty. It stops at the result limit: with a limit of 1000, 995 shown and a batch
    ''' of 8, five are added, the limit flag is set and 5 is returned.
    ''' </summary>
    Private Function LoadThumbnailByRelevanceSort(ByVal token As CancellationToken, thumbnailObjects As List(Of BaseThumbnail)) As Integer

        Try
            Dim thumbnailSearchInstance As ThumbnailSearchItem = Nothing
            If _ViewModel.ResultSearch.ListThumbnailResult.Count > 0 Then
                thumbnailSearchInstance = _ViewModel.ResultSearch.ListThumbnailResult(0)
            End If

            Dim loadedThumbnailCount = 0
            Dim totalCount = _ViewModel.ResultSearch.ListThumbnailResult.Sum(Function(a) a.ListThumbnail.Count)

            For Each item As BaseThumbnail In thumbnailObjects
                If token.IsCancellationRequested Then
                    Exit For
                End If

                ' No need to check the case totalCount > _NumberMaxResultConfig because the thumbnail amount always lower than or equal _NumberMaxResultConfig
                If totalCount >= _NumberMaxResultConfig Then
                    ' Reaching the limit also clears both progress flags, so queued downloads are
                    ' skipped and the next fill loop stops through CheckResultDataExceedMaxConfig.
                    _ExceedSearchMaxConfig = True
                    _IsGettingAdvancedThumbnail = False
                    _IsGettingThumbnail = False
                    Exit For
                End If

                If Not thumbnailSearchInstance Is Nothing Then
                    thumbnailSearchInstance.ListThumbnail.Add(item)
                Else
                    thumbnailSearchInstance = New ThumbnailSearchItem()
                    thumbnailSearchInstance.DateItem = DateTime.MinValue
                    thumbnailSearchInstance.ListThumbnail.Add(item)
                    _ViewModel.ResultSearch.ListThumbnailResult.Add(thumbnailSearchInstance)
                End If

                totalCount += 1
                loadedThumbnailCount += 1

            Next
            ' ItemIndex is renumbered over the whole list after every batch, so the indices follow
            ' display order.
            If _ViewModel.ResultSearch.ListThumbnailResult IsNot Nothing Then
                Dim Idx As Integer = 0
                For Each SearchItem As ThumbnailSearchItem In _ViewModel.ResultSearch.ListThumbnailResult
                    If SearchItem.ListThumbnail IsNot Nothing Then
                        For Each ThumbItem As BaseThumbnail In SearchItem.ListThumbnail
                            ThumbItem.ItemIndex = Idx
                            Idx = Idx + 1
                        Next
                    End If
                Next
            End If
            Return loadedThumbnailCount
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Newest and Oldest order group thumbnails by the hour they were taken. Each thumbnail goes to
    ''' the group whose DateItem equals its hour, found through the last used group or a search of
    ''' the list. A new group is appended when none exists, so groups appear in the order their
    ''' first thumbnail arrives. The same result limit as the similarity case applies. The batch
    ''' must not be empty, since its first item seeds the lookup.
    ''' </summary>
    Private Function LoadThumbnailByDescendingOrAcendingSort(ByVal token As CancellationToken, thumbnailObjects As List(Of BaseThumbnail)) As Integer

        Try
            ' Formatting with HH:00 and parsing back truncates to the hour: a thumbnail at
            ' 14:37:12 maps to 14:00 of the same day.
            Dim currentDateTimeForSearch As DateTime = Date.ParseExact(thumbnailObjects(0).DateThumbnailItem.ToString("yyyy-MM-dd HH:00", CultureInfo.InvariantCulture), "yyyy-MM-dd HH:00", CultureInfo.InvariantCulture)
            Dim thumbnailSearchInstance As ThumbnailSearchItem = _ViewModel.ResultSearch.ListThumbnailResult.FirstOrDefault(Function(a) a.DateItem.Equals(currentDateTimeForSearch))

            Dim loadedThumbnailCount = 0
            Dim totalCount = _ViewModel.ResultSearch.ListThumbnailResult.Sum(Function(a) a.ListThumbnail.Count)


            For Each item As BaseThumbnail In thumbnailObjects
                If token.IsCancellationRequested Then
                    Exit For
                End If

                ' No need to check the case totalCount > _NumberMaxResultConfig because the thumbnail amount always lower than or equal _NumberMaxResultConfig  
                If totalCount >= _NumberMaxResultConfig Then
                    _ExceedSearchMaxConfig = True
                    _IsGettingAdvancedThumbnail = False
                    _IsGettingThumbnail = False
                    Exit For
                End If

                Dim currentDateTimeForComparing = Date.ParseExact(item.DateThumbnailItem.ToString("yyyy-MM-dd HH:00", CultureInfo.InvariantCulture), "yyyy-MM-dd HH:00", CultureInfo.InvariantCulture)
                If thumbnailSearchInstance IsNot Nothing AndAlso currentDateTimeForSearch.Equals(currentDateTimeForComparing) Then
                    thumbnailSearchInstance.ListThumbnail.Add(item)
                Else
                    Dim ExistThumbnailSearchInstance = _ViewModel.ResultSearch.ListThumbnailResult.Where(Function(x) x.DateItem.Equals(currentDateTimeForComparing)).FirstOrDefault()
                    If ExistThumbnailSearchInstance IsNot Nothing Then
                        ExistThumbnailSearchInstance.ListThumbnail.Add(item)
                    Else
                        currentDateTimeForSearch = currentDateTimeForComparing
                        thumbnailSearchInstance = New ThumbnailSearchItem()
                        thumbnailSearchInstance.DateItem = currentDateTimeForSearch
                        thumbnailSearchInstance.ListThumbnail.Add(item)
                        _ViewModel.ResultSearch.ListThumbnailResult.Add(thumbnailSearchInstance)
                    End If
                End If

                totalCount += 1
                loadedThumbnailCount += 1
            Next

            If _ViewModel.ResultSearch.ListThumbnailResult IsNot Nothing Then
                Dim Idx As Integer = 0
                For Each SearchItem As ThumbnailSearchItem In _ViewModel.ResultSearch.ListThumbnailResult
                    If SearchItem.ListThumbnail IsNot Nothing Then
                        For Each ThumbItem As BaseThumbnail In SearchItem.ListThumbnail
                            ThumbItem.ItemIndex = Idx
                            Idx = Idx + 1
                        Next
                    End If
                Next
            End If

            Return loadedThumbnailCount
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Splits a result page into consecutive batches of at most the parallel-thread maximum,
    ''' keeping the input order. Nothing gives an empty list. A page no larger than the maximum is
    ''' returned as a single batch, which is the input list itself.
    ''' </summary>
    Private Function SeparateListThumbnail(inputList As List(Of ThumbnailItemResult)) As List(Of List(Of ThumbnailItemResult))
        Try
            Dim listList As New List(Of List(Of ThumbnailItemResult))()

            If inputList Is Nothing Then
                Return listList
            End If

            Dim maxThreadCount As Integer = Utilities.GetMaxDegreeOfParallelThread()

            If (inputList.Count <= maxThreadCount) Then
                listList.Add(inputList)
                Return listList
            End If

            Dim currentList As New List(Of ThumbnailItemResult)()
            Dim currentThreadCount = 0

            For Each item As Object In inputList
                ' When the current batch is full, it is stored and a new one starts with this
                ' item, so the counter restarts at 1.
                If (currentThreadCount < maxThreadCount) Then
                    currentList.Add(CType(item, ThumbnailItemResult))
                    currentThreadCount += 1
                Else
                    listList.Add(currentList)
                    currentList = New List(Of ThumbnailItemResult)() _
                    From {
                         CType(item, ThumbnailItemResult)
                     }
                    currentThreadCount = 1
                End If
            Next

            If (currentList.Count > 0) Then
                listList.Add(currentList)
            End If
            Return listList
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True once the result limit was hit, and in that case clears the loading flag and
    ''' shows the limit message with the configured maximum on the UI thread. The fill loops call it
    ''' on worker threads and stop on True, so each loop shows the message at most once.
    ''' </summary>
    Private Function CheckResultDataExceedMaxConfig() As Boolean
        Try
            If _ExceedSearchMaxConfig Then
                Application.Current.Dispatcher.Invoke(Sub()
                                                          _ViewModel.ResultSearch.IsLoadingSearchData = False
                                                          Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.Resources.MaximumSearchResult, _NumberMaxResultConfig), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                                                      End Sub)
                Return True
            End If
            Return False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End Try

    End Function

#End Region

#Region "Get Thumbnail From Cache Background"

    ''' <summary>
    ''' The prefetch runs on a dedicated thread with the search token as its start argument.
    ''' IsBackground keeps its default of False.
    ''' </summary>
    Private Sub StartThreadGetThumbnailBackground(token As CancellationToken)
        Try

            _ThreadGetThumbnail = New Thread(AddressOf GetThumbnailFromAnotherThread)
            _ThreadGetThumbnail.Start(token)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Both progress flags are cleared before the abort. FillThumbnailFromCache and the batch wait
    ''' in GetThumbnailMultiThread then stop waiting, even though the aborted thread does not reach
    ''' its own reset.
    ''' </summary>
    Private Sub StopThreadGetThumbnailBackground()
        Try
            _IsGettingAdvancedThumbnail = False
            _IsGettingThumbnail = False
            If (_ThreadGetThumbnail IsNot Nothing) Then
                _ThreadGetThumbnail.Abort()
                _ThreadGetThumbnail = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ' This method use for get thumbnail in background and cache that thumbnail.
    Private Sub GetThumbnailFromAnotherThread(ByVal token As CancellationToken)
        ' Set first, so FillThumbnailFromCache waits for this prefetch and the download batches
        ' are allowed to queue.
        Me._IsGettingAdvancedThumbnail = True
        Try
            ' The cache holds only the next page, so it is emptied before that page is requested.
            _LocalCacheThumbnails.Clear()
            ' A scroll-mode request: it asks for entries after _SearchResultIndex and advances the
            ' index, so each prefetch reads the page that follows the last one.
            Dim searchResponse = SearchResultThumbnailRequest(token, New SearchThumbnailResultRequest, True)
            If Not searchResponse Is Nothing AndAlso Not searchResponse.StatusBody Is Nothing Then
                Select Case searchResponse.StatusBody.Status
                    ' A refused request stops the prefetch. Only detail code C0005 marks the
                    ' session as expired and shows the time-out message.
                    Case "false"
                        If searchResponse.StatusBody.Details IsNot Nothing AndAlso searchResponse.StatusBody.Details.Where(Function(a) "C0005".Equals(a.Code)).Any Then
                            _SessionExpiredTime = True
                            Me.Dispatcher.Invoke(Sub()
                                                     Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SearchSessionTimeOut, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                                                 End Sub)
                        End If
                        _IsGettingThumbnail = False
                        Me._IsGettingAdvancedThumbnail = False
                    Case "true".ToLower()
                        If searchResponse.ResultBody IsNot Nothing Then
                            Dim listSearchResult As List(Of List(Of ThumbnailItemResult)) = SeparateListThumbnail(searchResponse.ResultBody.SearchResult)
                            For Each thumbnailResultItems As List(Of ThumbnailItemResult) In listSearchResult
                                ' On cancellation, it returns with the batches fetched so far left
                                ' in the cache; both flags are cleared first.
                                If token.IsCancellationRequested Then
                                    Me._IsGettingAdvancedThumbnail = False
                                    _IsGettingThumbnail = False
                                    Return
                                End If

                                Dim thumbnailObjects As List(Of BaseThumbnail) = GetThumbnailMultiThread(thumbnailResultItems)
                                ' Each batch is stored as fetched, without being displayed;
                                ' FillThumbnailFromCache displays it later.
                                _LocalCacheThumbnails.Add(thumbnailObjects)
                            Next
                        End If
                End Select
            End If
            searchResponse = Nothing
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Me._IsGettingAdvancedThumbnail = False
    End Sub

#End Region

    ''' <summary>
    ''' Downloads one batch in parallel and returns the thumbnails that were built. It clears the
    ''' shared batch dictionary, waits in OpenThreadGetThumbnail until every work item has finished,
    ''' waits on the progress flag, then copies the values and writes the collected request logs.
    ''' Because the dictionary is shared, batches must not overlap.
    ''' </summary>
    Private Function GetThumbnailMultiThread(searchResult As List(Of ThumbnailItemResult)) As List(Of BaseThumbnail)
        Dim thumbnailObjects As New List(Of BaseThumbnail)

        _LocalMultiThreadThumbnails.Clear()

        OpenThreadGetThumbnail(searchResult)

        While Me._IsGettingThumbnail
            Thread.Sleep(500)
        End While
        thumbnailObjects.AddRange(_LocalMultiThreadThumbnails.Values)

        If _LogGetThumbnailForMultiThread IsNot Nothing Then
            For Each value As StringBuilder In _LogGetThumbnailForMultiThread.Values
                WriteLogFile.LogInfo(value.ToString())
            Next
            _LogGetThumbnailForMultiThread.Clear()
        End If

        Return thumbnailObjects
    End Function

    Private Sub OpenThreadGetThumbnail(searchResult As List(Of ThumbnailItemResult))
        ' Countdown of outstanding work items; each one decrements it with Interlocked. The item
        ' that brings it to zero clears _IsGettingThumbnail and signals the event. An empty batch
        ' returns at once with the flag cleared.
        Dim totalErr As Integer = searchResult.Count()
        If totalErr <= 0 Then
            Me._IsGettingThumbnail = False
            Return
        End If

        Me._IsGettingThumbnail = True
        ' Not in a Using: when the prefetch thread is aborted in WaitOne, its items still run and the
        ' last one still sets the event, which must not have been disposed by then.
        Dim endEvent As ManualResetEvent = New ManualResetEvent(False)
        For i As Integer = 0 To totalErr - 1
            ' Queuing stops as soon as the search is cancelled or _IsGettingAdvancedThumbnail
            ' is cleared. Callers must therefore set _IsGettingAdvancedThumbnail to True
            ' before calling, as FillThumbnailFromSearchResult and
            ' GetThumbnailFromAnotherThread do. The items queued so far never bring the count
            ' to zero, so none of them touches endEvent.
            If (_CancelTokenSource.IsCancellationRequested OrElse Not Me._IsGettingAdvancedThumbnail) Then
                Me._IsGettingThumbnail = False
                endEvent.Dispose()
                Return
            End If
            Dim searchItem As ThumbnailItemResult = searchResult(i)
            ' Declared inside the loop, so each queued lambda captures its own entry holding the
            ' item and its batch index.
            Dim dictionaryEntry As DictionaryEntry = New DictionaryEntry()
            dictionaryEntry.Key = i
            dictionaryEntry.Value = searchItem
            ' The token is passed as the work item's state and unboxed inside the lambda.
            ThreadPool.QueueUserWorkItem(Sub(x)
                                             Dim token As CancellationToken = CType(x, CancellationToken)
                                             ' A work item that finds the token cancelled or the
                                             ' flag cleared skips the fetch but still counts down,
                                             ' so a cancelled batch also releases the waiter.
                                             If Not token.IsCancellationRequested AndAlso Me._IsGettingAdvancedThumbnail Then
                                                 GetThumbnailMultiThread(dictionaryEntry)
                                             End If
                                             If Interlocked.Decrement(totalErr) = 0 Then
                                                 Me._IsGettingThumbnail = False
                                                 endEvent.Set()
                                             End If
                                         End Sub, _CancelTokenSource.Token)
        Next
        ' Blocks the calling thread, either the search task or the prefetch thread, until the last
        ' work item signals.
        endEvent.WaitOne()
        endEvent.Dispose()

    End Sub

    ''' <summary>
    ''' Builds one thumbnail. It parses the shot time, requests the image and info for the entry's
    ''' key, and stores the result under the entry's batch index. It does nothing once
    ''' _IsGettingAdvancedThumbnail is cleared.
    ''' </summary>
    Private Sub GetThumbnailMultiThread(ByVal dictionaryEntry As DictionaryEntry)
        Try
            If Not _IsGettingAdvancedThumbnail Then
                Return
            End If
            Dim thumbnailItem = CType(dictionaryEntry.Value, ThumbnailItemResult)
            Dim convertedTime As DateTime
            Dim shotTime As DateTime
            ' The shot time must match yyyy-MM-dd HH:mm:ss.fff in en-US. It is converted from
            ' server time to local time, and an unparsable value is replaced by the current local
            ' time.
            If DateTime.TryParseExact(thumbnailItem.ShotDatetime, "yyyy-MM-dd HH:mm:ss.fff", New CultureInfo("en-US"), DateTimeStyles.None, convertedTime) Then
                shotTime = Utilities.ConvertServerTimeToLocalTime(convertedTime)
            Else
                shotTime = DateTime.Now
            End If



            Dim thumbnailKey As String = String.Empty
            ' A key that already contains a doubled backslash is sent as it is. Otherwise every
            ' single backslash is doubled, so a\b becomes a\\b.
            If (thumbnailItem.ThumbnailKey.Contains("\\")) Then
                thumbnailKey = thumbnailItem.ThumbnailKey
            Else
                thumbnailKey = thumbnailItem.ThumbnailKey.ToString().Replace("\", "\\")
            End If

            Dim thumbnailObject As BaseThumbnail = Nothing
            Dim thumbnailInfoResponse As ThumbnailResponse
            thumbnailInfoResponse = RequestAPI.GetInstance().GetThumbnailMultiThread(New GetThumbnailRequest With {.ThumbnailKey = thumbnailKey, .ThumbnailInfo = "on"}, _LogGetThumbnailForMultiThread)
            ' AndAlso binds tighter than OrElse. The result is dropped when the token source
            ' exists and is cancelled, or when any request of the search failed.
            If _CancelTokenSource IsNot Nothing AndAlso _CancelTokenSource.IsCancellationRequested OrElse BaseClientApi.HasExceptionErrorRequest Then
                Return
            End If
            ' Without an image, the second call always returns Nothing because CreateThumbnailItem
            ' needs the image text, so such entries are not added.
            If thumbnailInfoResponse IsNot Nothing AndAlso thumbnailInfoResponse.ResultBody IsNot Nothing AndAlso Not String.IsNullOrEmpty(thumbnailInfoResponse.ResultBody.ThumbnailImage) Then
                thumbnailObject = CreateThumbnailItem(thumbnailItem, shotTime, thumbnailInfoResponse)
            Else
                thumbnailObject = CreateThumbnailItem(thumbnailItem, shotTime)
            End If
            If thumbnailObject IsNot Nothing Then
                ' TryAdd keys by batch index, which is unique within a batch.
                _LocalMultiThreadThumbnails.TryAdd(CInt(dictionaryEntry.Key), thumbnailObject)
            End If
            thumbnailInfoResponse = Nothing
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a result entry and its image into the thumbnail type named by SourceType, compared
    ''' case-insensitively against the Face, People and Vehicle names. It returns Nothing when no
    ''' search token source exists or it is cancelled, when no image text was received, when no view
    ''' model exists, or when the source type matches none of them.
    ''' </summary>
    Private Function CreateThumbnailItem(thumbnailItem As ThumbnailItemResult, shotDate As DateTime, Optional ByVal thumbnailInfo As ThumbnailResponse = Nothing) As BaseThumbnail
        Try
            If _CancelTokenSource Is Nothing OrElse _CancelTokenSource.IsCancellationRequested Then
                Return Nothing
            End If
            Dim imageBase64 As String = String.Empty


            If (thumbnailInfo IsNot Nothing AndAlso thumbnailInfo.ResultBody IsNot Nothing AndAlso Not String.IsNullOrEmpty(thumbnailInfo.ResultBody.ThumbnailImage)) Then
                imageBase64 = thumbnailInfo.ResultBody.ThumbnailImage
            End If

            If (String.IsNullOrEmpty(imageBase64)) Then
                Return Nothing
            End If

            If _ViewModel IsNot Nothing Then
                Select Case thumbnailItem.SourceType.ToLower()
                    Case Constants.SystemType.Face.ToString().ToLower()
                        Dim faceThumbnail As FaceThumbnail = New FaceThumbnail()
                        faceThumbnail.ConvertObjectToModel(thumbnailItem, imageBase64)
                        faceThumbnail.CameraInfo = _ViewModel.ConvertToCameraInfo(thumbnailItem.CameraID)
                        faceThumbnail.DateThumbnailItem = shotDate
                        faceThumbnail.ThumbnailResponseData = thumbnailInfo
                        Return faceThumbnail
                    Case Constants.SystemType.People.ToString().ToLower()
                        Dim peopleThumbnail As PeopleThumbnail = New PeopleThumbnail()
                        peopleThumbnail.ConvertObjectToModel(thumbnailItem, imageBase64)
                        peopleThumbnail.CameraInfo = _ViewModel.ConvertToCameraInfo(thumbnailItem.CameraID)
                        peopleThumbnail.DateThumbnailItem = shotDate
                        peopleThumbnail.ThumbnailResponseData = thumbnailInfo
                        Return peopleThumbnail
                    Case Constants.SystemType.Vehicle.ToString().ToLower()
                        Dim vehicleThumbnail As VehicleThumbnail = New VehicleThumbnail()
                        vehicleThumbnail.ConvertObjectToModel(thumbnailItem, imageBase64)
                        vehicleThumbnail.CameraInfo = _ViewModel.ConvertToCameraInfo(thumbnailItem.CameraID)
                        vehicleThumbnail.DateThumbnailItem = shotDate
                        vehicleThumbnail.ThumbnailResponseData = thumbnailInfo
                        Return vehicleThumbnail
                    Case Else
                End Select
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the watchlist setup window unless one is already active. The window is positioned from
    ''' BorderParent's absolute placement and given the three watchlist permissions. The DataContext
    ''' must be exactly a RecordingSearchViewModel; the GetType Is test does not accept a derived
    ''' type.
    ''' </summary>
    Private Sub WatchlistSetUpButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(RecordingSearchViewModel) Then
            If Not Utilities.IsWindowActivated(Of WatchlistSetupWindow)() Then
                Dim searchViewModel = CType(Me.DataContext, RecordingSearchViewModel)
                Dim cameraList = searchViewModel.CameraServerItem.CameraInfoList.ToList()
                Dim d As Rect = Utilities.GetAbsolutePlacement(BorderParent, True)
                Dim window As New WatchlistSetupWindow(searchViewModel.HasFacewatchlistPermission, searchViewModel.HasPeoplewatchlistPermission, searchViewModel.HasVehiclewatchlistPermission, d, Constants.PluginWorkspaceType.RecordingSearch)
                window.CreateTabItemControl(searchViewModel.CameraServerItem)
                Utilities.OpenWindowDialog(window)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Resets the filter items and recomputes the filter panel height, since clearing filters can
    ''' change the heights of the filter controls. Unlike the other handlers, it reads
    ''' DataContext.GetType without a Nothing test.
    ''' </summary>
    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext.GetType Is GetType(RecordingSearchViewModel) Then
            CType(Me.DataContext, RecordingSearchViewModel).ResetFilterItem()
            RecordingSearchSizeChanged()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the filter expansion and moves keyboard focus to btnCollapse after expanding, or to
    ''' btnExpand after collapsing.
    ''' </summary>
    Private Sub ExpandButton_Click(sender As Object, e As RoutedEventArgs)
        If (_ViewModel IsNot Nothing) Then
            _ViewModel.IsExpandFilterSearch = Not _ViewModel.IsExpandFilterSearch
            If _ViewModel.IsExpandFilterSearch Then
                btnCollapse.Focus()
            Else
                btnExpand.Focus()
            End If

        End If
    End Sub

#Region "Handle Conttrol Event"
    ''' <summary>
    ''' Detaches the handlers this control added to its child controls. Removing a handler that is
    ''' not attached does nothing.
    ''' </summary>
    Private Sub RemoveHandleElementControl()
        RemoveHandler RecordingResultConntrol.OnHandleSearchRecordingByScrollChanged, AddressOf SearchRecordingByScrollChanged
        RemoveHandler RecordingResultConntrol.OnHandleSearchRecordingByLoadMoreButton, AddressOf SearchRecordingByLoadMoreButton

        RemoveHandler SearchFace.OnHandleGetRenderPositionScreen, AddressOf GetRenderPositionScreen
        RemoveHandler SearchFace.OnHandleUpdateBorderBrushColor, AddressOf LoadBorderBrushFilterControl

        RemoveHandler SearchPeople.OnHandleGetRenderPositionScreen, AddressOf GetRenderPositionScreen
        RemoveHandler SearchPeople.OnHandleLoadBorderBrush, AddressOf LoadBorderBrushFilterControl

        RemoveHandler SearchVehicle.OnHandleLoadBorderBrush, AddressOf LoadBorderBrushFilterControl

        RemoveHandler SearchCameraTree.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
        RemoveHandler SearchCameraTree.OnHandleUpdateBorderBrushColor, AddressOf LoadBorderBrushFilterControl
    End Sub

    ''' <summary>
    ''' Detaches this control from the current view model's events. It must run while _ViewModel is
    ''' still set, which is why Dispose calls it before clearing the field.
    ''' </summary>
    Private Sub RemoveHandleElementModel()
        If _ViewModel IsNot Nothing Then
            RemoveHandler _ViewModel.OnHandleRunSearchRecording, AddressOf RunSearchRecording
            RemoveHandler _ViewModel.OnHandleFilterItemSizeChanged, AddressOf RecordingSearchSizeChanged
            RemoveHandler _ViewModel.OnHandleGetIntPtr, AddressOf GetIntPtr
            If _ViewModel.PeopleSearchModel IsNot Nothing Then
                RemoveHandler _ViewModel.PeopleSearchModel.OnHandleRefreshBorder, AddressOf RefreshPeopleBorder
            End If
            If _ViewModel.VehicleSearchModel IsNot Nothing Then
                RemoveHandler _ViewModel.VehicleSearchModel.OnHandleRefreshBorder, AddressOf RefreshVehicleBorder
            End If
            If _ViewModel.ResultSearch IsNot Nothing Then
                RemoveHandler _ViewModel.ResultSearch.OnHandleSearchRecordingBySortItem, AddressOf SearchBySortItemSelected
            End If
        End If
    End Sub
#End Region

#Region "Filter Search Item Control"

    ''' <summary>
    ''' When the filter list scrolls, only the one open popup has its border redrawn, checked in the
    ''' order people, face, vehicle.
    ''' </summary>
    Private Sub ScrollFilterItem_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(RecordingSearchViewModel)) Then
            If SearchPeople.PeoplePopup.IsOpen Then
                SearchPeople.DrawingRectangleBorder()
            ElseIf SearchFace.SearchFacePopup.IsOpen Then
                SearchFace.UpdateBorderBushColor()
            ElseIf SearchVehicle.VehiclePopup.IsOpen Then
                SearchVehicle.DrawingRectangleBorder()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Updates the border styles of two filter controls: the one the view model reports as the
    ''' previous target and the one raising the event. When a popup opens, the previous target gets
    ''' style None and this control gets Right; when it closes, both get Bottom. Nothing happens
    ''' when the view model reports no previous target.
    ''' </summary>
    Private Sub LoadBorderBrushFilterControl(IsOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
        Try
            If (_ViewModel IsNot Nothing) Then
                Dim beforeTarget As Constants.FilterSearchItemType = _ViewModel.FindFilterControlTarget(filterControl)
                If (beforeTarget.Equals(Constants.FilterSearchItemType.None)) Then
                    Return
                End If

                If (IsOpenPopup) Then
                    _ViewModel.UpdateFilterBorderBrush(beforeTarget, Constants.FilterBorderThicknessStyle.None)
                    _ViewModel.UpdateFilterBorderBrush(filterControl, Constants.FilterBorderThicknessStyle.Right)
                Else
                    _ViewModel.UpdateFilterBorderBrush(beforeTarget, Constants.FilterBorderThicknessStyle.Bottom)
                    _ViewModel.UpdateFilterBorderBrush(filterControl, Constants.FilterBorderThicknessStyle.Bottom)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Private Sub RefreshVehicleBorder()
        SearchVehicle.DrawingRectangleBorder()
    End Sub

    Private Sub RefreshPeopleBorder()
        SearchPeople.DrawingRectangleBorder()
    End Sub

    ''' <summary>
    ''' Answers the child controls' ByRef request with the absolute placement of the result control.
    ''' </summary>
    Private Sub GetRenderPositionScreen(ByRef rect As Rect)
        rect = Utilities.GetAbsolutePlacement(RecordingResultConntrol, True)
    End Sub


#End Region

#Region "Release Memory"

    ''' <summary>
    ''' Disposes the child controls that hold their own resources.
    ''' </summary>
    Private Sub ReleaseMemoryControl()
        SearchCameraTree.Dispose()
        SearchFace.Dispose()
        SearchPeople.Dispose()
        SearchVehicle.Dispose()
        RecordingResultConntrol.Dispose()
    End Sub

    ''' <summary>
    ''' Stops the prefetch thread first, then cancels both token sources so any running batch stops
    ''' queuing, and empties the caches. The session id is dropped without sending a server-side
    ''' cancel.
    ''' </summary>
    Private Sub ReleaseMemoryProperties()
        StopThreadGetThumbnailBackground()
        _SearchSessionID = Nothing
        If (_CancelTokenSource IsNot Nothing) Then
            _CancelTokenSource.Cancel()
        End If

        If (_CancellationTokenSource IsNot Nothing) Then
            _CancellationTokenSource.Cancel()
        End If

        If _LocalMultiThreadThumbnails IsNot Nothing Then
            _LocalMultiThreadThumbnails.Clear()
        End If
        If _LocalCacheThumbnails IsNot Nothing Then
            _LocalCacheThumbnails.Clear()
        End If
        If _LogGetThumbnailForMultiThread IsNot Nothing Then
            _LogGetThumbnailForMultiThread.Clear()
        End If
        If _Attributes IsNot Nothing Then
            _Attributes = Nothing
        End If

    End Sub

    ' To detect redundant calls
    Private _DisposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The order matters: the view-model handlers are removed before _ViewModel and DataContext
        ' are cleared. The view model is disposed only when it is exactly a
        ' RecordingSearchViewModel.
        If Not Me._DisposedValue Then
            If (disposing) Then
                ReleaseMemoryControl()
                RemoveHandleElementModel()
                If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(RecordingSearchViewModel)) Then
                    CType(Me.DataContext, RecordingSearchViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
                _ViewModel = Nothing
                ReleaseMemoryProperties()
                RemoveHandleElementControl()

            End If

        End If
        ' Set on every call, so later calls do nothing, whichever value of disposing was passed.
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime that no finalization is needed once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
