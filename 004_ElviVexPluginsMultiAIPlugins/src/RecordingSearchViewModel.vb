' Drives a recording-search workspace: it holds the date, camera, face, people and vehicle filter
' models, turns their state into a ThumbnailSearchRequest, checks that request, and feeds results,
' presets and alerts back to the view. Initialize builds the sub-models and
' AddHandlerForFilterControl routes their change events into FilterItemDataChanged;
' AddHandlerFilterSearch then builds FilterSearchModel and wires the preset events. A search runs
' CreateThumbnailSearchRequest and then ValidCameraSearchRequest. The Research methods preload one
' filter from a result's attributes and start a new search through ResizeItemSearch. Dispose must
' remove the handlers before the sub-models are released.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Threading
Imports ASM300PluginSDK
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports Newtonsoft.Json
Imports ElviVex.Plugins.FaceMatching.Common

''' <summary>
''' Most properties raise OnPropertyChanged so the view can bind to them. RecoderInfo,
''' IsCancelSearchRequest, IsInitializeModel, FlagCheckedChangeFilterItem and FlagSearching do not,
''' so a binding on them will not refresh when they change.
''' </summary>
Public Class RecordingSearchViewModel
    Inherits AIPluginViewModel

    ''' <summary>
    ''' Raised by ResizeItemSearch only when it is called with isAutomaticSearch set, which is how
    ''' the Research methods start a new search.
    ''' </summary>
    Public Event OnHandleRunSearchRecording()
    ''' <summary>
    ''' Raised at the start of every ResizeItemSearch call, before the save-button state is
    ''' recomputed.
    ''' </summary>
    Public Event OnHandleFilterItemSizeChanged()
    Public Event OnHandleGetIntPtr(ByRef hwnd As IntPtr)
    ''' <summary>
    ''' Shared by every instance and reassigned from GetInstance each time Initialize runs.
    ''' </summary>
    Public Shared FeatureUtils As PeopleFeatureUtils
    ''' <summary>
    ''' Holds at most one live timer. StartAlertWorkspaceTimer replaces it, and the tick handler
    ''' stops it and sets it back to Nothing.
    ''' </summary>
    Dim _AlertWorkspaceTimer As DispatcherTimer
#Region "Property"
    Dim _DateSearch As DateTimeViewModel
    Public Property DateSearch As DateTimeViewModel
        Get
            Return Me._DateSearch
        End Get
        Set(value As DateTimeViewModel)
            Me._DateSearch = value
            OnPropertyChanged("DateSearch")
        End Set
    End Property
    Dim _ResultSearch As PluginResultViewModel
    Public Property ResultSearch As PluginResultViewModel
        Get
            Return Me._ResultSearch
        End Get
        Set(value As PluginResultViewModel)
            Me._ResultSearch = value
            OnPropertyChanged("ResultSearch")
        End Set
    End Property
    Dim _FaceSearchModel As FaceSearchViewModel
    Public Property FaceSearchModel As FaceSearchViewModel
        Get
            Return Me._FaceSearchModel
        End Get
        Set(value As FaceSearchViewModel)
            Me._FaceSearchModel = value
            OnPropertyChanged("FaceSearchModel")
        End Set
    End Property

    Dim _PeopleSearchModel As PeopleSearchViewModel
    Public Property PeopleSearchModel As PeopleSearchViewModel
        Get
            Return Me._PeopleSearchModel
        End Get
        Set(value As PeopleSearchViewModel)
            Me._PeopleSearchModel = value
            OnPropertyChanged("PeopleSearchModel")
        End Set
    End Property

    Dim _VehicleSearchModel As VehicleSearchViewModel
    Public Property VehicleSearchModel As VehicleSearchViewModel
        Get
            Return Me._VehicleSearchModel
        End Get
        Set(value As VehicleSearchViewModel)
            Me._VehicleSearchModel = value
            OnPropertyChanged("VehicleSearchModel")
        End Set
    End Property

    Dim _FilterSearchModel As FilterSearchViewModel
    Public Property FilterSearchModel As FilterSearchViewModel
        Get
            Return Me._FilterSearchModel
        End Get
        Set(value As FilterSearchViewModel)
            Me._FilterSearchModel = value
            OnPropertyChanged("FilterSearchModel")
        End Set
    End Property

    Dim _IsShowFaceSearch As Boolean
    Public Property IsShowFaceSearch As Boolean
        Get
            Return Me._IsShowFaceSearch
        End Get
        Set(value As Boolean)
            Me._IsShowFaceSearch = value
            OnPropertyChanged("IsShowFaceSearch")
        End Set
    End Property

    Dim _IsShowPeopleSearch As Boolean
    Public Property IsShowPeopleSearch As Boolean
        Get
            Return Me._IsShowPeopleSearch
        End Get
        Set(value As Boolean)
            Me._IsShowPeopleSearch = value
            OnPropertyChanged("IsShowPeopleSearch")
        End Set
    End Property
    Dim _IsShowVehicleSearch As Boolean
    Public Property IsShowVehicleSearch As Boolean
        Get
            Return Me._IsShowVehicleSearch
        End Get
        Set(value As Boolean)
            Me._IsShowVehicleSearch = value
            OnPropertyChanged("IsShowVehicleSearch")
        End Set
    End Property

    ''' <summary>
    ''' Marks the filter state as edited. FilterItemDataChanged sets it, and then only after
    ''' IsInitializeModel is True.
    ''' </summary>
    Dim _IsFilterDataChanged As Boolean
    Public Property IsFilterDataChanged As Boolean
        Get
            Return Me._IsFilterDataChanged
        End Get
        Set(value As Boolean)
            Me._IsFilterDataChanged = value
            OnPropertyChanged("IsFilterDataChanged")
            ' A write made while a search is running, with either value, also raises
            ' FlagCheckedChangeFilterItem. That records that the filters moved under a search that
            ' is already running.
            If FlagSearching Then
                FlagCheckedChangeFilterItem = True
            End If
        End Set
    End Property

    Dim _SearchButtonName As String
    Public Property SearchButtonName As String
        Get
            Return Me._SearchButtonName
        End Get
        Set(value As String)
            Me._SearchButtonName = value
            OnPropertyChanged("SearchButtonName")
        End Set
    End Property

    ''' <summary>
    ''' Starts False. IsCheckEnableSearchButton turns it on once at least one camera is known.
    ''' </summary>
    Dim _IsEnableSearchButton As Boolean = False
    Public Property IsEnableSearchButton As Boolean
        Get
            Return Me._IsEnableSearchButton
        End Get
        Set(value As Boolean)
            Me._IsEnableSearchButton = value
            OnPropertyChanged("IsEnableSearchButton")
        End Set
    End Property

    Dim _IsExpandFilterSearch As Boolean = True
    Public Property IsExpandFilterSearch As Boolean
        Get
            Return Me._IsExpandFilterSearch
        End Get
        Set(value As Boolean)
            Me._IsExpandFilterSearch = value
            OnPropertyChanged("IsExpandFilterSearch")
        End Set
    End Property
    Dim _IsShowPopupMessage As Boolean
    Public Property IsShowPopupMessage As Boolean
        Get
            Return Me._IsShowPopupMessage
        End Get
        Set(value As Boolean)
            Me._IsShowPopupMessage = value
            OnPropertyChanged("IsShowPopupMessage")
        End Set
    End Property

    Dim _TextMessage As String
    Public Property TextMessage As String
        Get
            Return Me._TextMessage
        End Get
        Set(value As String)
            Me._TextMessage = value
            OnPropertyChanged("TextMessage")
        End Set
    End Property

    Dim _IsAlertSuccessfully As Boolean
    Public Property IsAlertSuccessfully As Boolean
        Get
            Return Me._IsAlertSuccessfully
        End Get
        Set(value As Boolean)
            Me._IsAlertSuccessfully = value
            OnPropertyChanged("IsAlertSuccessfully")
        End Set
    End Property

    ''' <summary>
    ''' The date filter starts with the Bottom border style. UpdateFilterBorderBrush changes it when
    ''' the date filter is the target item.
    ''' </summary>
    Dim _SearchTimeBorderThickness As Constants.FilterBorderThicknessStyle = Constants.FilterBorderThicknessStyle.Bottom
    Public Property SearchTimeBorderThickness As Constants.FilterBorderThicknessStyle
        Get
            Return Me._SearchTimeBorderThickness
        End Get
        Set(value As Constants.FilterBorderThicknessStyle)
            Me._SearchTimeBorderThickness = value
            OnPropertyChanged("SearchTimeBorderThickness")
        End Set
    End Property

    Dim _IsShowMultiServerSelect As Boolean = False
    Public Property IsShowMultiServerSelect As Boolean
        Get
            Return Me._IsShowMultiServerSelect
        End Get
        Set(value As Boolean)
            Me._IsShowMultiServerSelect = value
            Me.OnPropertyChanged("IsShowMultiServerSelect")
        End Set
    End Property
    Dim _RecoderInfo As RecoderInfo
    Public Property RecoderInfo As RecoderInfo
        Get
            Return Me._RecoderInfo
        End Get
        Set(value As RecoderInfo)
            Me._RecoderInfo = value
        End Set
    End Property

    Dim _VehicleRecordingSearchMargin As Thickness
    Public Property VehicleRecordingSearchMargin As Thickness
        Get
            Return Me._VehicleRecordingSearchMargin
        End Get
        Set(value As Thickness)
            Me._VehicleRecordingSearchMargin = value
            OnPropertyChanged("VehicleRecordingSearchMargin")
        End Set
    End Property

    Dim _PeopleRecordingSearchMargin As Thickness
    Public Property PeopleRecordingSearchMargin As Thickness
        Get
            Return Me._PeopleRecordingSearchMargin
        End Get
        Set(value As Thickness)
            Me._PeopleRecordingSearchMargin = value
            OnPropertyChanged("PeopleRecordingSearchMargin")
        End Set
    End Property
    Dim _IsCancelSearchRequest As Boolean
    Public Property IsCancelSearchRequest As Boolean
        Get
            Return Me._IsCancelSearchRequest
        End Get
        Set(value As Boolean)
            Me._IsCancelSearchRequest = value
        End Set
    End Property

    ''' <summary>
    ''' Gate for FilterItemDataChanged. The constructor sets it False before any handler is wired,
    ''' so events raised while the models are being built do not mark the filters as edited.
    ''' </summary>
    Dim _IsInitializeModel As Boolean
    Public Property IsInitializeModel As Boolean
        Get
            Return Me._IsInitializeModel
        End Get
        Set(value As Boolean)
            Me._IsInitializeModel = value
        End Set
    End Property

    Dim _FlagCheckedChangeFilterItem As Boolean
    Public Property FlagCheckedChangeFilterItem As Boolean
        Get
            Return Me._FlagCheckedChangeFilterItem
        End Get
        Set(value As Boolean)
            Me._FlagCheckedChangeFilterItem = value
        End Set
    End Property

    Dim _FlagSearching As Boolean
    Public Property FlagSearching As Boolean
        Get
            Return Me._FlagSearching
        End Get
        Set(value As Boolean)
            Me._FlagSearching = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The order of steps matters. The init flag is cleared first, Initialize builds the models and
    ''' wires the handlers, and then the centre search button is evaluated. With no results loaded
    ''' and nothing loading, that button is shown.
    ''' </summary>
    Public Sub New()
        IsInitializeModel = False
        Initialize()
        DisplaySearchButtonCenterScreen(False)

        CurrentLoginUser = ResponseWrapper.GetCurrentLoginUser()
    End Sub
    ''' <summary>
    ''' Fills the backing fields directly, so no change notifications fire during construction. The
    ''' face, people and vehicle models are created only when the server request returns at least
    ''' one camera. Otherwise they stay Nothing: AddHandlerForFilterControl skips them, and the
    ''' methods that use them need them to be set.
    ''' </summary>
    Public Sub Initialize()

        IsShowMultiServerSelect = PluginConfigUtils.IsShowMultiServerSelect
        FeatureUtils = PeopleFeatureUtils.GetInstance()
        Me.CameraServerItem = New CameraSearchViewModel()
        _SearchButtonName = My.Resources.Resources.DisplayTextSearchButton
        _DateSearch = New DateTimeViewModel()
        ' The camera count check that follows reads the list right after this request, so the
        ' server request has to come first.
        MyBase.OnRequestGetServers(Constants.PluginWorkspaceType.RecordingSearch)
        If CameraServerItem.CameraInfoList.Count > 0 Then
            _PeopleSearchModel = New PeopleSearchViewModel()
            _VehicleSearchModel = New VehicleSearchViewModel()
            _FaceSearchModel = New FaceSearchViewModel()
        End If

        ' ResultSearch is always created, even with no cameras, because the centre-button logic
        ' and the menu event wiring read it.
        _ResultSearch = New PluginResultViewModel(CurrentLoginUser)
        AddHandlerForFilterControl()
    End Sub
    ''' <summary>
    ''' Sends every filter-change event into FilterItemDataChanged, sends the people and vehicle
    ''' apply-to-all threshold events into ApplyToAllThreshold, and lets the result menu open alerts
    ''' and read the camera selection. Each model is checked for Nothing, so models Initialize did
    ''' not create are skipped. RemoveHandlerForFilterControl undoes exactly this set and must run
    ''' while the same model instances are still referenced.
    ''' </summary>
    Public Sub AddHandlerForFilterControl()
        If DateSearch IsNot Nothing Then
            AddHandler DateSearch.OnHandleFilterItemSelectionChanged, AddressOf FilterItemDataChanged
        End If
        If CameraServerItem IsNot Nothing Then
            AddHandler CameraServerItem.OnHandleCameraItemCheckedChanged, AddressOf FilterItemDataChanged
        End If
        If FaceSearchModel IsNot Nothing Then
            AddHandler FaceSearchModel.OnHandleFilterItemChanged, AddressOf FilterItemDataChanged
        End If
        If PeopleSearchModel IsNot Nothing Then
            AddHandler PeopleSearchModel.OnHandleApplyToAllThreshold, AddressOf ApplyToAllThreshold
            AddHandler PeopleSearchModel.OnHandleFilterItemChanged, AddressOf FilterItemDataChanged
        End If
        If VehicleSearchModel IsNot Nothing Then
            AddHandler VehicleSearchModel.OnHandleApplyToAllThreshold, AddressOf ApplyToAllThreshold
            AddHandler VehicleSearchModel.OnHandleFilterItemChanged, AddressOf FilterItemDataChanged
        End If
        If ResultSearch IsNot Nothing AndAlso ResultSearch.PluginMenuModel IsNot Nothing Then
            AddHandler ResultSearch.PluginMenuModel.OnHandleDisplayAlertWorkspace, AddressOf DisplayAlertWorkspace
            AddHandler ResultSearch.PluginMenuModel.OnHandleGetCameraPeopleWatchlist, AddressOf GetCameraPeopleWatchlist
        End If

    End Sub

    ''' <summary>
    ''' When face, people and vehicle are all shown, both margins are (0,-1,0,0). Otherwise the
    ''' people margin is always (0,-1,0,0) and the vehicle margin depends on which filters are above
    ''' it. With people shown it is (0,0,0,0). With people hidden but face shown it is (0,-1,0,0).
    ''' With neither shown it is left unchanged.
    ''' </summary>
    Public Sub CaculateMarginFilterRecordingSearch()
        If IsShowFaceSearch AndAlso IsShowPeopleSearch AndAlso IsShowVehicleSearch Then
            InitDefautlMarginFilter()
        Else
            CaculateMarginPeopleFilter()
            CaculateMarginVehicleFilter()
        End If
    End Sub

    Public Sub InitDefautlMarginFilter()
        Me.PeopleRecordingSearchMargin = New Thickness(0, -1, 0, 0)
        Me.VehicleRecordingSearchMargin = New Thickness(0, -1, 0, 0)
    End Sub

    Private Sub CaculateMarginPeopleFilter()
        Dim newThickness = New Thickness(0, -1, 0, 0)
        Me.PeopleRecordingSearchMargin = newThickness
    End Sub

    Private Sub CaculateMarginVehicleFilter()
        Dim newThickness = New Thickness(0, 0, 0, 0)
        If IsShowPeopleSearch Then
            Me.VehicleRecordingSearchMargin = newThickness
        ElseIf IsShowFaceSearch Then
            ' Thickness is a structure, so only the local copy changes until it is assigned back
            ' to the property in the next step.
            newThickness.Top -= 1
            Me.VehicleRecordingSearchMargin = newThickness
        End If
    End Sub
    ''' <summary>
    ''' Event handler that works as an out parameter. It writes the shared camera selection model
    ''' into the caller's variable, so the result menu can read the current camera selection.
    ''' </summary>
    Private Sub GetCameraPeopleWatchlist(ByRef cameraPeopleWatchlist As CameraSearchViewModel)
        cameraPeopleWatchlist = CameraServerItem
    End Sub
    Public Sub RemoveHandlerForFilterControl()
        If DateSearch IsNot Nothing Then
            RemoveHandler DateSearch.OnHandleFilterItemSelectionChanged, AddressOf FilterItemDataChanged
        End If
        If CameraServerItem IsNot Nothing Then
            RemoveHandler CameraServerItem.OnHandleCameraItemCheckedChanged, AddressOf FilterItemDataChanged
        End If
        If FaceSearchModel IsNot Nothing Then
            RemoveHandler FaceSearchModel.OnHandleFilterItemChanged, AddressOf FilterItemDataChanged
        End If

        If PeopleSearchModel IsNot Nothing Then
            RemoveHandler PeopleSearchModel.OnHandleApplyToAllThreshold, AddressOf ApplyToAllThreshold
            RemoveHandler PeopleSearchModel.OnHandleFilterItemChanged, AddressOf FilterItemDataChanged
        End If
        If VehicleSearchModel IsNot Nothing Then
            RemoveHandler VehicleSearchModel.OnHandleApplyToAllThreshold, AddressOf ApplyToAllThreshold
            RemoveHandler VehicleSearchModel.OnHandleFilterItemChanged, AddressOf FilterItemDataChanged
        End If
        If ResultSearch IsNot Nothing AndAlso ResultSearch.PluginMenuModel IsNot Nothing Then
            RemoveHandler ResultSearch.PluginMenuModel.OnHandleDisplayAlertWorkspace, AddressOf DisplayAlertWorkspace
            RemoveHandler ResultSearch.PluginMenuModel.OnHandleGetCameraPeopleWatchlist, AddressOf GetCameraPeopleWatchlist
        End If
    End Sub

    ''' <summary>
    ''' Only the People and Vehicle types are routed. Any other filterType, Face included, is
    ''' ignored. Each branch checks for a Nothing model because those models may not have been
    ''' created.
    ''' </summary>
    Private Sub ApplyToAllThreshold(value As Double, filterType As Constants.SystemType)
        Select Case filterType
            Case Constants.SystemType.People
                If PeopleSearchModel IsNot Nothing Then
                    PeopleSearchModel.ApplyToAllThresholdFilters(value)
                End If
            Case Constants.SystemType.Vehicle
                If VehicleSearchModel IsNot Nothing Then
                    VehicleSearchModel.ApplyToAllThresholdFilters(value)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Ignores every change until IsInitializeModel is True. After that it only ever raises the
    ''' flag and never clears it.
    ''' </summary>
    Public Sub FilterItemDataChanged()
        If IsInitializeModel Then
            IsFilterDataChanged = True
        End If

    End Sub


    ''' <summary>
    ''' The timeline is shown only when the face filter is on and both the people and vehicle
    ''' filters are off. In every other case it is collapsed and the face model's selection goes
    ''' back to index 0. All three models must exist.
    ''' </summary>
    Public Sub OnActiveTimelistDisplayMode()
        If FaceSearchModel.IsOnFilterItem AndAlso Not VehicleSearchModel.IsOnFilterItem AndAlso Not PeopleSearchModel.IsOnFilterItem Then
            FaceSearchModel.IsActiveTimeline = Visibility.Visible
        Else
            FaceSearchModel.IsActiveTimeline = Visibility.Collapsed
            FaceSearchModel.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Handler for the result menu's alert request. It opens the popup with the given outcome and
    ''' message, which starts the five-second auto-hide timer.
    ''' </summary>
    Private Sub DisplayAlertWorkspace(isSuccessfully As Boolean, message As String)
        SettingAlertWorkspace(isAlertSuccess:=isSuccessfully, isOpenAlert:=True, message:=message)

    End Sub

    ''' <summary>
    ''' A section is matched against the lowercase enum name, so a BestShotType whose Section is
    ''' "people" matches SystemType.People. These flags are only ever set True here and never
    ''' cleared, and they stay False when there are no cameras. FilterSearchModel is built from
    ''' BestShotTypes either way, and the margins are computed last because they read the flags just
    ''' set.
    ''' </summary>
    Public Sub AddHandlerFilterSearch()
        If CameraServerItem.CameraInfoList.Count > 0 AndAlso BestShotTypes IsNot Nothing Then
            For Each bestShotType As BestShotType In BestShotTypes
                Select Case bestShotType.Section
                    Case Constants.SystemType.Face.ToString.ToLower
                        IsShowFaceSearch = True
                    Case Constants.SystemType.People.ToString.ToLower
                        IsShowPeopleSearch = True
                    Case Constants.SystemType.Vehicle.ToString.ToLower
                        IsShowVehicleSearch = True
                End Select
            Next
        End If

        _FilterSearchModel = New FilterSearchViewModel(BestShotTypes)
        AddHandler _FilterSearchModel.OnHandleRestorePresetItem, AddressOf RestorePresetByItem
        AddHandler _FilterSearchModel.OnHandleGetStatusFilterControl, AddressOf GetStatusFilterControl
        AddHandler _FilterSearchModel.OnHandleGetTooltipCameraPresetItem, AddressOf GetCameraTooltipOfPresetItem
        AddHandler _FilterSearchModel.OnHandleSetPresetItem, AddressOf SetPresetForCurrentUser
        CaculateMarginFilterRecordingSearch()
    End Sub

    ''' <summary>
    ''' Clears the feature values of all three filter models. All three must be non-Nothing.
    ''' </summary>
    Public Sub ResetSearchCondition()
        FaceSearchModel.ResetFaceFeatureValue()
        PeopleSearchModel.ResetPeopleFeatureValue()
        VehicleSearchModel.ResetVehicleValue()
    End Sub

    ''' <summary>
    ''' Rescales every thumbnail to a height derived from the zoom slider and keeps its aspect
    ''' ratio. ZoomImage is ZoomValue/10, and any value other than 0 or 0.5 scales the 100 base by
    ''' ZoomImage/0.5. For example, ZoomValue 10 gives ZoomImage 1, a factor of 2 and a height of
    ''' 200, so a 160x90 child becomes about 355.6x200. ZoomValue 0 or 5 keeps the height at 100, so
    ''' the same child becomes about 177.8x100. ZoomValue 3 gives a factor of 0.6 and a height of
    ''' 60.
    ''' </summary>
    Public Sub AutoResponsiveListView()

        If ResultSearch IsNot Nothing AndAlso ResultSearch.ListThumbnailResult IsNot Nothing Then
            For Each thumbnailSearchItem In ResultSearch.ListThumbnailResult
                Dim itemBound As Int32 = 100
                ResultSearch.ZoomImage = ResultSearch.ZoomValue / 10
                Dim temp = ResultSearch.ZoomImage
                Dim itemWidth As Double
                Dim itemHeight As Double = itemBound
                Dim scrollSize As Double = ResultSearch.GallaryWidth - 20
                For Each child In thumbnailSearchItem.ListThumbnail
                    Dim childWidth As Double = child.ActualWidth
                    Dim childHeight As Double = child.ActualHeight
                    If temp <> 0 AndAlso temp <> 0.5 Then
                        itemWidth = itemBound * childWidth / childHeight * (temp / 0.5)
                        itemHeight = itemBound * (temp / 0.5)
                        child.Width = itemWidth
                        child.Height = itemHeight
                    ElseIf temp = 0 Or temp = 0.5 Then
                        itemWidth = itemBound * childWidth / childHeight
                        child.Width = itemWidth
                        child.Height = 100
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' The button is enabled exactly when the camera model and its list exist and the list has at
    ''' least one camera. Any exception is logged and leaves the previous state.
    ''' </summary>
    Public Sub IsCheckEnableSearchButton()
        Try
            If CameraServerItem IsNot Nothing AndAlso CameraServerItem.CameraInfoList IsNot Nothing AndAlso CameraServerItem.CameraInfoList.Count > 0 Then
                IsEnableSearchButton = True
            Else
                IsEnableSearchButton = False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The size-changed event is raised first so the view can measure the filter items. Then the
    ''' save button's state is recomputed, and only then is the automatic search raised if one was
    ''' requested.
    ''' </summary>
    Public Sub ResizeItemSearch(Optional isAutomaticSearch As Boolean = False)
        Try
            RaiseEvent OnHandleFilterItemSizeChanged()
            If FilterSearchModel IsNot Nothing Then
                FilterSearchModel.ChangeStatusSaveButton()
            End If
            If isAutomaticSearch Then
                RaiseEvent OnHandleRunSearchRecording()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses another page in any of these cases: a load is already running, the search was
    ''' cancelled, every result is loaded (for example ResultCount 200 of TotalDataResult 200), the
    ''' start is after the end, or the range is longer than 31 days (a 32-day span fails, exactly 31
    ''' passes). If any of these reads throws, the exception is logged and the method falls through
    ''' to True.
    ''' </summary>
    Public Function ValidLoadMoreThumbnailItem() As Boolean
        Try
            If ResultSearch.IsLoadingSearchData OrElse IsCancelSearchRequest OrElse ResultSearch.ResultCount >= ResultSearch.TotalDataResult OrElse (DateSearch.DateFrom > DateSearch.DateTo) OrElse ((DateSearch.DateTo - DateSearch.DateFrom).TotalDays > 31) Then
                Return False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return True
    End Function

#Region "Preset method"
    ''' <summary>
    ''' Applies a saved preset to the live filters. The date and camera parts apply only when their
    ''' stored flag is the exact string "yes". Each camera's checkbox is set from whether its
    ''' CameraId appears in the preset, compared by camera ID only. Face, people and vehicle get
    ''' their visible and on state from the preset, and their detailed values are restored only when
    ''' visible. The resize and the success alert run even when presetData is Nothing.
    ''' </summary>
    Private Sub RestorePresetByItem(presetData As UserPresetData)
        Try
            Dim Version As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            If presetData IsNot Nothing Then
                If "yes".Equals(presetData.IncludeDatetime) Then
                    DateSearch.DateFrom = presetData.DatetimePreset.DateFrom
                    DateSearch.DateTo = presetData.DatetimePreset.DateTo
                End If
                If "yes".Equals(presetData.IncludeCamera) Then
                    For Each camera In CameraServerItem.CameraInfoList
                        Dim cameraPreset = presetData.CameraSelectPreset.FirstOrDefault(Function(a) a.CameraID.Equals(camera.CameraId))
                        If cameraPreset IsNot Nothing Then
                            camera.IsChecked = True
                        Else
                            camera.IsChecked = False
                        End If
                    Next
                End If
                IsShowFaceSearch = presetData.FacePreset.IsFilterControlVisible
                FaceSearchModel.IsOnFilterItem = presetData.FacePreset.IsFilterControlTurnOn
                If IsShowFaceSearch Then
                    FaceSearchModel.RestorePresetFaceSearch(presetData)
                End If
                IsShowPeopleSearch = presetData.PeoplePreset.IsFilterControlVisible
                PeopleSearchModel.IsOnFilterItem = presetData.PeoplePreset.IsFilterControlTurnOn
                If IsShowPeopleSearch Then
                    PeopleSearchModel.RestorePresetPeopleSearch(presetData)
                End If

                IsShowVehicleSearch = presetData.VehiclePreset.IsFilterControlVisible
                VehicleSearchModel.IsOnFilterItem = presetData.VehiclePreset.IsFilterControlTurnOn
                If IsShowVehicleSearch Then
                    ' The vehicle restore receives only its own preset section, whereas the face
                    ' and people restores receive the whole preset.
                    VehicleSearchModel.RestorePresetVehicleSearch(presetData.VehiclePreset)
                End If
            End If
            ResizeItemSearch()
            SettingAlertWorkspace(isAlertSuccess:=True, isOpenAlert:=True, message:=My.Resources.DisplayTextApplyFilterSuccess)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Shows or hides the popup through its bound properties. A stop request that finds a timer
    ''' detaches and stops it. Every other call, including a stop when no timer exists, goes on to
    ''' start a fresh five-second timer.
    ''' </summary>
    Private Sub SettingAlertWorkspace(isAlertSuccess As Boolean, isOpenAlert As Boolean, message As String, Optional IsStopShowAlert As Boolean = False)
        TextMessage = message
        IsShowPopupMessage = isOpenAlert
        IsAlertSuccessfully = isAlertSuccess
        If IsStopShowAlert AndAlso _AlertWorkspaceTimer IsNot Nothing Then
            RemoveHandler _AlertWorkspaceTimer.Tick, AddressOf AlertWorkspaceTimer_Tick
            _AlertWorkspaceTimer.Stop()
            _AlertWorkspaceTimer = Nothing
        Else
            StartAlertWorkspaceTimer()
        End If
    End Sub

    ''' <summary>
    ''' Replaces any running timer instead of reusing it, so each new alert restarts the countdown.
    ''' For example, alerts at 0 s and 3 s leave the second message visible until about 8 s.
    ''' </summary>
    Private Sub StartAlertWorkspaceTimer()
        If _AlertWorkspaceTimer IsNot Nothing Then
            RemoveHandler _AlertWorkspaceTimer.Tick, AddressOf AlertWorkspaceTimer_Tick
            _AlertWorkspaceTimer.Stop()
        End If
        _AlertWorkspaceTimer = New DispatcherTimer()
        AddHandler _AlertWorkspaceTimer.Tick, AddressOf AlertWorkspaceTimer_Tick
        _AlertWorkspaceTimer.Interval = New TimeSpan(0, 0, 5)
        _AlertWorkspaceTimer.Start()
    End Sub
    ''' <summary>
    ''' Runs once per timer. It clears the message, closes the popup and disposes of the timer
    ''' through the stop path.
    ''' </summary>
    Private Sub AlertWorkspaceTimer_Tick(sender As Object, e As EventArgs)
        SettingAlertWorkspace(isAlertSuccess:=False, isOpenAlert:=False, message:=String.Empty, IsStopShowAlert:=True)
    End Sub
    ''' <summary>
    ''' Saves or refreshes a preset and then rebuilds the caller's whole preset list. Names are
    ''' compared trimmed and lowercased, so " Night " updates an existing "night". A new
    ''' latest-search preset goes to index 0 and a named one is appended. An existing item keeps its
    ''' PresetId but gets new PresetData. On a delete call no item is touched and the list is simply
    ''' re-exported. If anything fails, the caller's setting is set to Nothing.
    ''' </summary>
    Private Sub SetPresetForCurrentUser(ByRef userPresetSetting As UserPresetSetting, presetName As String, isDeletePreset As Boolean, isLastestConditionSearch As Boolean)
        Try
            If Not isDeletePreset Then
                Dim presetItem = FilterSearchModel.PresetList.FirstOrDefault(Function(a) a.PresetName.Trim.ToLower.Equals(presetName.Trim.ToLower))
                If (presetItem Is Nothing) Then
                    presetItem = New PresetItemViewModel With {.PresetId = Guid.NewGuid.ToString, .PresetName = presetName, .PresetData = SetPresetByPresetName(presetName, isLastestConditionSearch), .IsLatestSearchCondition = isLastestConditionSearch}
                    ' The tooltip is set before IsConfigurationHasChanged runs because that check
                    ' reads CameraNotFoundTooltip.
                    FilterSearchModel.SetTooltipForPresetItem(presetItem)
                    presetItem.IsEnablePresetSettingItem = Me.IsConfigurationHasChanged(presetItem)
                    If isLastestConditionSearch Then
                        FilterSearchModel.PresetList.Insert(0, presetItem)
                    Else
                        FilterSearchModel.PresetList.Add(presetItem)
                    End If
                Else
                    presetItem.PresetData = SetPresetByPresetName(presetName, isLastestConditionSearch)
                    FilterSearchModel.SetTooltipForPresetItem(presetItem)
                    presetItem.IsEnablePresetSettingItem = Me.IsConfigurationHasChanged(presetItem)
                End If
            End If

            ' The output list is cleared and refilled in PresetList order, so the stored order
            ' matches the display order, with any latest-search entry first.
            If userPresetSetting.PresetData Is Nothing Then
                userPresetSetting.PresetData = New List(Of UserPresetData)
            Else
                userPresetSetting.PresetData.Clear()
            End If
            For Each presetItem As PresetItemViewModel In FilterSearchModel.PresetList
                userPresetSetting.PresetData.Add(presetItem.PresetData)
            Next
            ' Saving the latest search condition is silent. Only named saves show the success
            ' alert.
            If Not isLastestConditionSearch Then
                SettingAlertWorkspace(isAlertSuccess:=True, isOpenAlert:=True, message:=My.Resources.DisplayTextSuccessfullySaveFilters)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            userPresetSetting = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Captures the current filters into a new preset with a fresh PresetID on every call. The
    ''' latest search condition always stores the date range and cameras, whatever the include
    ''' checkboxes say. A checked camera is stored only when its server is found by ServerId. The
    ''' face values are stored only when face is shown and on. People and vehicle values are stored
    ''' whenever they are shown, together with their on state.
    ''' </summary>
    Private Function SetPresetByPresetName(presetName As String, isLastestSearchCondition As Boolean) As UserPresetData
        Dim userPreset As New UserPresetData With {.PresetID = Guid.NewGuid.ToString, .PresetName = presetName}
        userPreset.LatestSearchCondition = isLastestSearchCondition
        If FilterSearchModel.IsIncludeDateTime OrElse isLastestSearchCondition Then
            userPreset.IncludeDatetime = "yes"
            userPreset.DatetimePreset.DateFrom = DateSearch.DateFrom
            userPreset.DatetimePreset.DateTo = DateSearch.DateTo
        End If
        If FilterSearchModel.IsIncludeCameras Or isLastestSearchCondition Then
            userPreset.IncludeCamera = "yes"
            For Each camera In CameraServerItem.CameraInfoList
                If camera.IsChecked Then
                    Dim server = CameraServerItem.Servers.FirstOrDefault(Function(a) a.ServerId.Equals(camera.SrvId))
                    If server IsNot Nothing Then
                        userPreset.CameraSelectPreset.Add(New CameraItemSelectPreset With {.CameraID = camera.CameraId, .ServerID = camera.SrvId, .CameraName = camera.CameraName, .ServerName = server.ServerName})
                    End If
                End If
            Next
        End If
        userPreset.FacePreset.IsFilterControlVisible = IsShowFaceSearch
        Dim isOnFacePreset As Boolean = FaceSearchModel.IsOnFilterItem
        If IsShowFaceSearch Then
            If isOnFacePreset Then
                FaceSearchModel.AddNewPresetFaceSearch(userPreset)
                userPreset.FacePreset.IsFilterControlTurnOn = isOnFacePreset
            End If
        End If

        userPreset.PeoplePreset.IsFilterControlVisible = IsShowPeopleSearch
        If IsShowPeopleSearch Then
            PeopleSearchModel.AddNewPresetPeopleSearch(userPreset)
            userPreset.PeoplePreset.IsFilterControlTurnOn = PeopleSearchModel.IsOnFilterItem
        End If


        userPreset.VehiclePreset.IsFilterControlVisible = IsShowVehicleSearch
        If IsShowVehicleSearch Then
            VehicleSearchModel.AddNewPresetVehicleSearch(userPreset)
            userPreset.VehiclePreset.IsFilterControlTurnOn = VehicleSearchModel.IsOnFilterItem
        End If
        Return userPreset
    End Function
    ''' <summary>
    ''' Loads the presets of the user whose Username equals CurrentLoginUser, a case-sensitive
    ''' match. The limit is checked before each add, so at most 12 named presets are loaded: at a
    ''' count of 12, the next pass exits. The first preset with an empty name also ends the loop.
    ''' Later presets whose trimmed, lowercased name matches one already listed are skipped. A
    ''' latest-search preset is displayed under the resource name, not its stored name.
    ''' </summary>
    Public Sub LoadPreset()
        Try
            If PluginConfigUtils.PresetSettings IsNot Nothing AndAlso PluginConfigUtils.PresetSettings.UserList IsNot Nothing Then
                Dim userPresetSetting = PluginConfigUtils.PresetSettings.UserList.FirstOrDefault(Function(a) a.Username.Equals(CurrentLoginUser))
                If userPresetSetting IsNot Nothing Then
                    For Each presetData In userPresetSetting.PresetData
                        If FilterSearchModel.PresetList.Where(Function(a) a.IsLatestSearchCondition = False).Count > 11 OrElse String.IsNullOrEmpty(presetData.PresetName) Then
                            Exit For
                        End If
                        If Not FilterSearchModel.PresetList.Where(Function(a) a.PresetName.Trim().ToLower() = presetData.PresetName.Trim().ToLower()).Any() Then
                            Dim presetItem As New PresetItemViewModel() With {.PresetName = IIf(presetData.LatestSearchCondition, My.Resources.DisplayTextLatestSearchCondition, presetData.PresetName), .PresetId = presetData.PresetID, .PresetData = presetData, .IsLatestSearchCondition = presetData.LatestSearchCondition}
                            FilterSearchModel.SetTooltipForPresetItem(presetItem)
                            presetItem.IsEnablePresetSettingItem = Me.IsConfigurationHasChanged(presetItem)
                            FilterSearchModel.PresetList.Add(presetItem)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' A preset is disabled if any of its cameras are missing, shown by a non-empty
    ''' CameraNotFoundTooltip, or if it uses a filter section that is now hidden. Only the first
    ''' matching case is checked. CameraNotFoundTooltip must already be filled by
    ''' SetTooltipForPresetItem.
    ''' </summary>
    Public Function IsConfigurationHasChanged(presetItem As PresetItemViewModel) As Boolean
        Dim isEnableSetting As Boolean = True 'Default is true, when it is change, false
        If Not String.IsNullOrEmpty(presetItem.CameraNotFoundTooltip) Then
            isEnableSetting = False
        ElseIf presetItem.PresetData.PeoplePreset.IsFilterControlVisible AndAlso Not IsShowPeopleSearch Then
            isEnableSetting = False 'Filter people is disabled on Configuration file
        ElseIf presetItem.PresetData.VehiclePreset.IsFilterControlVisible AndAlso Not IsShowVehicleSearch Then
            isEnableSetting = False 'Filter vehicle is disabled on Configuration file
        ElseIf presetItem.PresetData.FacePreset.IsFilterControlVisible AndAlso Not IsShowFaceSearch Then
            isEnableSetting = False 'Filter face is disabled on Configuration file
        End If
        Return isEnableSetting
    End Function
#End Region
#Region "Camera Search"
    ''' <summary>
    ''' Builds the date range, the sort and the camera sections of the request in that order. Dates
    ''' are converted to server time and written as "yyyy-MM-dd HH:mm:ss" in the en-US culture. A
    ''' quick-search range ends at the current server time and starts at the offset given by
    ''' SelectedTimeRange. Exceptions are logged, which can leave the request partly filled.
    ''' </summary>
    Public Sub CreateThumbnailSearchRequest(ByRef request As ThumbnailSearchRequest)
        Try
            'Add Section datatime
            If Not DateSearch.IsQuickSearchDate Then
                request.DateFrom = Utilities.ConvertLocalToServerTime(DateSearch.DateFrom).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                request.DateTo = Utilities.ConvertLocalToServerTime(DateSearch.DateTo).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
            Else
                Dim dateToSearch As DateTime = Utilities.ConvertLocalToServerTime(Date.Now)
                Dim dateFromSearch As DateTime = Utilities.GetStartDateByTimeRange(DateSearch.SelectedTimeRange, dateToSearch)
                request.DateFrom = dateFromSearch.ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                request.DateTo = dateToSearch.ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
            End If

            CreateSortItemSearchRequest(request)
            ' True only when no shown filter is on. Face shown and on gives False; otherwise
            ' people shown and on gives False; otherwise, with vehicle shown, the result is the
            ' inverse of its on state; with nothing shown it is True. When it is True, all three
            ' section builders run, so a search without filters covers every supported camera
            ' type.
            Dim isSearchFilterEmpty = If(IsShowFaceSearch AndAlso FaceSearchModel.IsOnFilterItem, False, If(IsShowPeopleSearch AndAlso PeopleSearchModel.IsOnFilterItem, False, If(IsShowVehicleSearch, Not VehicleSearchModel.IsOnFilterItem, True)))
            If FaceSearchModel.IsOnFilterItem OrElse isSearchFilterEmpty Then
                CreateFaceSearchRequest(request)
            End If
            If PeopleSearchModel.IsOnFilterItem OrElse isSearchFilterEmpty Then
                CreatePeopleSearchRequest(request)
            End If
            If VehicleSearchModel.IsOnFilterItem OrElse isSearchFilterEmpty Then
                CreateVehicleSearchRequest(request)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order: people, then vehicle, then face, and only the first failure
    ''' is reported. A filter that is on but has no section or no cameras stops the search with a
    ''' message naming that filter. Each failure clears the loading flag and shows the message
    ''' through the dispatcher, so it can be called from a background thread. A request with no
    ''' cameras in any section fails with the general message, and an exception also fails.
    ''' </summary>
    Public Function ValidCameraSearchRequest(request As ThumbnailSearchRequest) As Boolean
        Dim isValidate = True 'True is validate success
        Dim isValidSearchFace = True
        Dim isValidSearchPeople = True
        Dim isValidSearchVehicle = True
        Try
            If PeopleSearchModel.IsOnFilterItem Then
                If request.SectionPeople Is Nothing OrElse request.SectionPeople.Cameras.Count = 0 Then
                    isValidSearchPeople = False
                End If
            End If
            If Not isValidSearchPeople Then
                ResultSearch.IsLoadingSearchData = False
                Application.Current.Dispatcher.Invoke(Sub()
                                                          Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.NoPeopleCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.NoCameraFilterSelect, True), False, True, 1)
                                                      End Sub)
                Return isValidSearchPeople
            End If
            If VehicleSearchModel.IsOnFilterItem Then
                If request.SectionVehicle Is Nothing OrElse request.SectionVehicle.Cameras.Count = 0 Then
                    isValidSearchVehicle = False
                End If
            End If
            If Not isValidSearchVehicle Then
                ResultSearch.IsLoadingSearchData = False
                Application.Current.Dispatcher.Invoke(Sub()
                                                          Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.NoVehicleCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.NoCameraFilterSelect, True), False, True, 1)
                                                      End Sub)

                Return isValidSearchVehicle
            End If

            If FaceSearchModel.IsOnFilterItem Then
                If request.SectionFace Is Nothing OrElse request.SectionFace.Cameras.Count = 0 Then
                    isValidSearchFace = False
                End If
            End If
            If Not isValidSearchFace Then
                ResultSearch.IsLoadingSearchData = False
                Application.Current.Dispatcher.Invoke(Sub()
                                                          Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.NoFaceCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.NoCameraFilterSelect, True), False, True, 1)
                                                      End Sub)

                Return isValidSearchFace
            End If
            If (request.SectionFace Is Nothing OrElse request.SectionFace.Cameras.Count = 0) AndAlso (request.SectionPeople Is Nothing OrElse request.SectionPeople.Cameras.Count = 0) AndAlso (request.SectionVehicle Is Nothing OrElse request.SectionVehicle.Cameras.Count = 0) Then
                isValidate = False
            End If
            If Not isValidate Then
                ResultSearch.IsLoadingSearchData = False
                Application.Current.Dispatcher.Invoke(Sub()
                                                          Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.NoCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                                                      End Sub)
            End If

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            isValidate = False
        End Try
        Return isValidate And isValidSearchFace And isValidSearchPeople And isValidSearchVehicle

    End Function
    ''' <summary>
    ''' Sort mapping: Descending and Ascending sort on shot-date-time as desc or asc. Relevance
    ''' sorts on similarity as desc. Similarity names the similarity field but leaves SortType
    ''' unset. With nothing selected, the request keeps no Sort.
    ''' </summary>
    Private Sub CreateSortItemSearchRequest(ByRef thumbnailSearchRequest As ThumbnailSearchRequest)
        If ResultSearch.SortItemSelected Is Nothing Then
            Return
        End If
        Dim sortData As New SortData
        Select Case ResultSearch.SortItemSelected.SortType
            Case Constants.SortType.Descending
                sortData.SortItem = "shot-date-time"
                sortData.SortType = "desc"
            Case Constants.SortType.Ascending
                sortData.SortItem = "shot-date-time"
                sortData.SortType = "asc"
            Case Constants.SortType.Similarity
                sortData.SortItem = "similarity"
            Case Constants.SortType.Relevance
                sortData.SortItem = "similarity"
                sortData.SortType = "desc"
        End Select
        thumbnailSearchRequest.Sort = sortData
    End Sub

    ''' <summary>
    ''' A face section is added only when at least one selected camera supports face, and it gets
    ''' the face parameters only when the face filter is on. Sorting by similarity then clears the
    ''' section's similarity threshold.
    ''' </summary>
    Private Sub CreateFaceSearchRequest(ByRef request As ThumbnailSearchRequest)
        Try
            Dim lstFaceCameraId As List(Of CameraSectionItem) = CreateCameraSearchRequest(Constants.SystemType.Face)
            If lstFaceCameraId.Count > 0 Then
                request.SectionFace = New Section_Face
                request.SectionFace.Cameras = lstFaceCameraId
            End If
            If FaceSearchModel.IsOnFilterItem AndAlso request.SectionFace IsNot Nothing Then
                FaceSearchModel.SetParameterRequestSearch(request)
            End If
            If Me.ResultSearch.SortItemSelected IsNot Nothing AndAlso Me.ResultSearch.SortItemSelected.SortType.Equals(Constants.SortType.Similarity) Then
                request.SectionFace.Similarity = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' A people section is created whenever a selected camera supports people. With the filter on
    ''' it carries the people parameters. With the filter off it still goes out, limited to DayNight
    ''' "color".
    ''' </summary>
    Public Sub CreatePeopleSearchRequest(ByRef request As ThumbnailSearchRequest)
        Try
            Dim lstPeopleCameraId As List(Of CameraSectionItem) = CreateCameraSearchRequest(Constants.SystemType.People)
            If lstPeopleCameraId.Count > 0 Then
                request.SectionPeople = New Section_People
                request.SectionPeople.Cameras = lstPeopleCameraId
            End If
            If PeopleSearchModel.IsOnFilterItem AndAlso request.SectionPeople IsNot Nothing Then
                PeopleSearchModel.SetParameterSearchRequest(request)
            ElseIf Not PeopleSearchModel.IsOnFilterItem AndAlso request.SectionPeople IsNot Nothing Then
                request.SectionPeople.DayNight = Constants.ColorImageOnlyParameter.color.ToString()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the people builder. It returns early when no selected camera supports
    ''' vehicle, and otherwise sends DayNight "color" when the vehicle filter is off.
    ''' </summary>
    Private Sub CreateVehicleSearchRequest(ByRef request As ThumbnailSearchRequest)
        Try
            Dim lstVehicleCameraId As List(Of CameraSectionItem) = CreateCameraSearchRequest(Constants.SystemType.Vehicle)
            If lstVehicleCameraId.Count > 0 Then
                request.SectionVehicle = New Section_Vehicle
                request.SectionVehicle.Cameras = lstVehicleCameraId
            End If
            If request.SectionVehicle Is Nothing Then
                Return
            End If
            If VehicleSearchModel.IsOnFilterItem Then
                VehicleSearchModel.SetParameterSearchRequest(request)
            ElseIf Not VehicleSearchModel.IsOnFilterItem Then
                request.SectionVehicle.DayNight = Constants.ColorImageOnlyParameter.color.ToString()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' A camera is included when it is checked, its Capability contains the lowercase type name,
    ''' and the SupportedCameraList entry for that type exists and its IsCheckedSupported is not
    ''' False (Nothing counts as allowed). For People, a checked camera whose capability contains
    ''' "people", with the "people" entry's IsCheckedSupported left as Nothing, is included. With no
    ''' entry for the type, the list comes back empty. On error an empty list is returned.
    ''' </summary>
    Private Function CreateCameraSearchRequest(ByVal systemType As Constants.SystemType) As List(Of CameraSectionItem)
        Try
            If CameraServerItem Is Nothing Then
                Return New List(Of CameraSectionItem)
            End If
            Dim cameraList As New List(Of CameraSectionItem)
            For Each camera As CameraViewModel In CameraServerItem.CameraInfoList
                Dim supportedCameraIsSelect = CameraServerItem.SupportedCameraList.FirstOrDefault(Function(a) a.SupportedValue.Equals(systemType.ToString().ToLower()))
                If camera.IsChecked AndAlso camera.Capability.Contains(systemType.ToString().ToLower()) AndAlso supportedCameraIsSelect IsNot Nothing AndAlso Not supportedCameraIsSelect.IsCheckedSupported.Equals(False) Then
                    cameraList.Add(New CameraSectionItem With {.CameraID = camera.CameraId, .SrvId = camera.SrvId})
                End If
            Next
            Return cameraList
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            Return New List(Of CameraSectionItem)
        End Try

    End Function

    ''' <summary>
    ''' Builds the text shown for a preset whose cameras are gone. When servers and cameras are
    ''' loaded, it lists under each server the preset cameras not found by both CameraId and SrvId,
    ''' joined with two spaces, and preset cameras on unknown servers are ignored. When nothing is
    ''' loaded, it lists every preset camera grouped by server. If server A has missing camera Y,
    ''' the body is "A" + newline + " Y". The result stays empty when nothing is missing.
    ''' </summary>
    Private Sub GetCameraTooltipOfPresetItem(cameras As List(Of CameraItemSelectPreset), ByRef strTooltip As String)
        strTooltip = String.Empty

        Try
            Dim strTitle = My.Resources.TheseCameraAreNotFoundToolTipMessage + Environment.NewLine
            Dim cameraNames As String = String.Empty
            Dim header As String = String.Empty
            Dim listStrTooltip As New List(Of String)
            If CameraServerItem IsNot Nothing AndAlso CameraServerItem.Servers IsNot Nothing AndAlso CameraServerItem.Servers.Count > 0 AndAlso CameraServerItem.CameraInfoList IsNot Nothing AndAlso CameraServerItem.CameraInfoList.Count > 0 Then
                For Each server As ServerViewModel In CameraServerItem.Servers
                    Dim camerasInServer As List(Of CameraItemSelectPreset) = cameras.Where(Function(cam) cam.ServerID.Equals(server.ServerId)).ToList()
                    If camerasInServer Is Nothing Then
                        Continue For
                    End If

                    Dim serverCameraNames As String = String.Empty
                    For Each cameraPreset In camerasInServer
                        If CameraServerItem.CameraInfoList.FirstOrDefault(Function(cam) cam.CameraId.Equals(cameraPreset.CameraID) AndAlso cam.SrvId.Equals(cameraPreset.ServerID)) Is Nothing Then
                            serverCameraNames = serverCameraNames + IIf(Not String.IsNullOrEmpty(serverCameraNames), String.Format("  {0}", cameraPreset.CameraName), cameraPreset.CameraName)
                            header = server.ServerName + Environment.NewLine
                        End If
                    Next
                    If Not String.IsNullOrEmpty(serverCameraNames) Then
                        cameraNames = serverCameraNames
                        listStrTooltip.Add(header)
                        listStrTooltip.Add(serverCameraNames)
                    End If
                Next
            Else
                Dim groupCamera = cameras.GroupBy(Function(cam) cam.ServerID).ToList()
                If groupCamera IsNot Nothing Then
                    For Each itemInGroup In groupCamera
                        Dim listCamera = itemInGroup.AsEnumerable().ToList()
                        cameraNames = String.Empty
                        If listCamera IsNot Nothing Then
                            For Each camInGroup In listCamera
                                cameraNames = cameraNames + IIf(Not String.IsNullOrEmpty(cameraNames), String.Format(" {0}", camInGroup.CameraName), camInGroup.CameraName)
                                header = camInGroup.ServerName + Environment.NewLine
                            Next
                        End If
                        listStrTooltip.Add(header)
                        listStrTooltip.Add(cameraNames)
                    Next
                End If

            End If
            ' header and cameraNames keep values from the last server that added an entry, so
            ' after the first branch both are non-empty only when some camera was missing.
            If Not String.IsNullOrEmpty(header) AndAlso Not String.IsNullOrEmpty(cameraNames) Then
                strTooltip = String.Format("{0}{1}", strTitle + Environment.NewLine, String.Join(" ", listStrTooltip.ToList()) + Environment.NewLine)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Event handler that works as an out parameter. It reports True when any of the face, people
    ''' or vehicle filters is on. All three models must exist.
    ''' </summary>
    Private Sub GetStatusFilterControl(ByRef isEnable As Boolean)
        If Me.PeopleSearchModel.IsOnFilterItem OrElse Me.FaceSearchModel.IsOnFilterItem OrElse Me.VehicleSearchModel.IsOnFilterItem Then
            isEnable = True
            Return
        End If
        isEnable = False
    End Sub
    ''' <summary>
    ''' Returns False to block the sort selection. On a search click it blocks only a Relevance
    ''' sort, when either face-only check holds. Outside a click it blocks whenever either face-only
    ''' check holds, whatever the sort. Every other path, including an exception, returns True.
    ''' </summary>
    Public Function ValidSortItemSelected(ByVal isSearchClicked As Boolean) As Boolean
        Dim errorResult As Boolean = True
        Try
            Dim isValidSearchOnlyFaceFilter As Boolean = Me.ValidSearchOnlyFaceFilter()
            Dim isValidSearchOnlyCameraFace As Boolean = Me.ValidSearchOnlyCameraFace()
            If isSearchClicked Then
                If Me.ResultSearch.SortItemSelected IsNot Nothing AndAlso Me.ResultSearch.SortItemSelected.SortType.Equals(Constants.SortType.Relevance) AndAlso (isValidSearchOnlyFaceFilter OrElse isValidSearchOnlyCameraFace) Then
                    Return False
                End If
            ElseIf isValidSearchOnlyFaceFilter OrElse isValidSearchOnlyCameraFace Then
                Return False
            End If
        Catch exception As Exception
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
            errorResult = True
        End Try
        Return errorResult
    End Function
    ''' <summary>
    ''' True when the first face matching item searches by image or by matching-list ID. It is False
    ''' when the face model was never created.
    ''' </summary>
    Private Function ValidSearchOnlyFaceAvailable() As Boolean
        Dim isAvailable As Boolean = False
        If FaceSearchModel IsNot Nothing Then
            If Me.FaceSearchModel.FaceParam.FaceMatchingItem1.IsSearchByImage OrElse Me.FaceSearchModel.FaceParam.FaceMatchingItem1.IsSearchByMachingListId Then
                isAvailable = True
            End If
        End If
        Return isAvailable
    End Function

    ''' <summary>
    ''' Decides whether a similarity sort is allowed. It requires the face filter alone to be on,
    ''' face among the checked supported types (Nothing counts as checked), and a face search by
    ''' image or list. On a search click this applies only when Similarity is the selected sort; any
    ''' other sort passes. An exception also passes.
    ''' </summary>
    Public Function ValidFaceSimilaritySelected(ByVal isSearchClicked As Boolean) As Boolean
        Dim errorResult As Boolean = True
        Try
            Dim isValidFilterControl As Boolean = False
            If Me.FaceSearchModel.IsOnFilterItem AndAlso Not Me.PeopleSearchModel.IsOnFilterItem AndAlso Not Me.VehicleSearchModel.IsOnFilterItem Then
                isValidFilterControl = True
            Else
                isValidFilterControl = False
            End If

            Dim isValidCameraFace As Boolean = False
            If CameraServerItem IsNot Nothing AndAlso CameraServerItem.SupportedCameraList IsNot Nothing Then
                'Checking if the list has the camera face selected
                Dim listSupportedCamera = CameraServerItem.SupportedCameraList.Where(Function(a) If(a.IsCheckedSupported IsNot Nothing, a.IsCheckedSupported, True)).ToList()
                If listSupportedCamera IsNot Nothing AndAlso listSupportedCamera.Where(Function(a) a.SupportedValue.Equals(Constants.SystemType.Face.ToString().ToLower())).Any Then
                    isValidCameraFace = True
                End If
            End If
            Dim isValidFaceSearch As Boolean = ValidSearchOnlyFaceAvailable()
            If isSearchClicked Then
                If Me.ResultSearch.SortItemSelected IsNot Nothing AndAlso Me.ResultSearch.SortItemSelected.SortType.Equals(Constants.SortType.Similarity) Then
                    Return isValidFilterControl AndAlso isValidCameraFace AndAlso isValidFaceSearch
                Else
                    Return True
                End If
            Else
                Return isValidFilterControl AndAlso isValidCameraFace AndAlso isValidFaceSearch
            End If
        Catch exception As Exception
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
            errorResult = True
        End Try
        Return errorResult
    End Function
    ''' <summary>
    ''' True when Similarity is the selected sort. An exception also yields True.
    ''' </summary>
    Public Function IsFaceSimilaritySelected() As Boolean
        Try
            Return ResultSearch.SortItemSelected IsNot Nothing AndAlso ResultSearch.SortItemSelected.SortType.Equals(Constants.SortType.Similarity)
        Catch exception As Exception
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Allows face similarity only for a span greater than zero and at most one day. A 12-hour
    ''' range, 43,200,000 ms, passes, and exactly 24 hours passes. A 25-hour range fails. A start
    ''' after the end gives a negative span and fails, and a missing DateSearch leaves 0 and fails.
    ''' </summary>
    Public Function ValidLimitTimeOfFaceSimilarity() As Boolean
        Try
            Dim isValidLimitTime As Boolean = False
            'Checking the total search time must be less than or equal 1 day (86400000 milisecond)
            Dim totalTimeSearch As Double = 0
            If DateSearch IsNot Nothing Then
                If Not DateSearch.IsQuickSearchDate Then
                    totalTimeSearch = DateSearch.DateTo.Subtract(DateSearch.DateFrom).TotalMilliseconds
                Else
                    ' The quick range is measured against UTC now. Only the length of the span is
                    ' used, so this clock does not have to match the one used for the request.
                    Dim dateToSearch As DateTime = Date.Now.ToUniversalTime()
                    Dim dateFromSearch As DateTime = Utilities.GetStartDateByTimeRange(DateSearch.SelectedTimeRange, dateToSearch)
                    totalTimeSearch = dateToSearch.Subtract(dateFromSearch).TotalMilliseconds
                End If
            End If
            If totalTimeSearch > 0 AndAlso totalTimeSearch <= 86400000 Then
                isValidLimitTime = True
            Else
                isValidLimitTime = False
            End If

            Return isValidLimitTime
        Catch exception As Exception
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
            Return True
        End Try
    End Function
    ''' <summary>
    ''' True when the face filter is on, with people or vehicle on or with both off (each model it
    ''' reads must exist), and also when all three filters are off. False when face is off while
    ''' people or vehicle is on, or when a required model is missing.
    ''' </summary>
    Private Function ValidSearchOnlyFaceFilter() As Boolean
        Try
            Dim isFaceAndPeople As Boolean = Me.FaceSearchModel IsNot Nothing AndAlso Me.FaceSearchModel.IsOnFilterItem AndAlso ((Me.PeopleSearchModel IsNot Nothing AndAlso Me.PeopleSearchModel.IsOnFilterItem) OrElse (Me.VehicleSearchModel IsNot Nothing AndAlso Me.VehicleSearchModel.IsOnFilterItem))
            Dim isFaceOnly As Boolean = Me.FaceSearchModel IsNot Nothing AndAlso Not Me.FaceSearchModel.IsOnFilterItem AndAlso Me.PeopleSearchModel IsNot Nothing AndAlso Not Me.PeopleSearchModel.IsOnFilterItem AndAlso (Me.VehicleSearchModel IsNot Nothing AndAlso Not Me.VehicleSearchModel.IsOnFilterItem)
            Dim isFaceAndVehicle As Boolean = Me.FaceSearchModel IsNot Nothing AndAlso Me.FaceSearchModel.IsOnFilterItem AndAlso Me.PeopleSearchModel IsNot Nothing AndAlso Not Me.PeopleSearchModel.IsOnFilterItem AndAlso (Me.VehicleSearchModel IsNot Nothing AndAlso Not Me.VehicleSearchModel.IsOnFilterItem)
            If isFaceAndPeople OrElse isFaceOnly OrElse isFaceAndVehicle Then
                Return True
            End If
        Catch exception As Exception
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' True only when exactly one supported type counts as checked and that type is face. Nothing
    ''' counts as checked. For example, face True with people and vehicle False gives True, and face
    ''' with people both True gives False.
    ''' </summary>
    Private Function ValidSearchOnlyCameraFace() As Boolean
        Dim isValidCameraFace As Boolean = False
        If CameraServerItem IsNot Nothing AndAlso CameraServerItem.SupportedCameraList IsNot Nothing Then
            'Checking if the list has the camera face selected
            Dim response = CameraServerItem.SupportedCameraList.Where(Function(a) If(a.IsCheckedSupported IsNot Nothing, a.IsCheckedSupported, True)).ToList()
            If response IsNot Nothing AndAlso response.Count = 1 Then
                If response(0).SupportedValue.Equals(Constants.SystemType.Face.ToString().ToLower()) Then
                    isValidCameraFace = True
                End If
            End If
        End If
        Return isValidCameraFace
    End Function
#End Region

#Region "Timeline Search Method"

    ''' <summary>
    ''' Clears the feature values of all three filter models. All three must be non-Nothing.
    ''' </summary>
    Public Sub ResetFilterItem()
        FaceSearchModel.ResetFaceFeatureValue()
        PeopleSearchModel.ResetPeopleFeatureValue()
        VehicleSearchModel.ResetVehicleValue()
    End Sub

    ''' <summary>
    ''' Starts a new vehicle search from a result's attributes. The vehicle values are reset and
    ''' refilled, the face and people values are reset, the vehicle filter is turned on, and the
    ''' camera support list is narrowed to vehicle. ResizeItemSearch(True) then raises the
    ''' run-search event. When attributes is Nothing, the existing vehicle values are kept.
    ''' </summary>
    Public Sub ResearchVehicle(attributes As List(Of HighScoreAttribute), objectType As Constants.SystemType, Optional dayNight As String = "")
        Try
            If attributes IsNot Nothing Then
                Me.VehicleSearchModel.ResetVehicleValue()
                ParseAttributeToResearch(attributes, objectType, dayNight:=dayNight)
            End If
            FaceSearchModel.ResetFaceFeatureValue()
            PeopleSearchModel.ResetPeopleFeatureValue()
            VehicleSearchModel.IsOnFilterItem = True
            If Me.CameraServerItem IsNot Nothing Then
                Me.CameraServerItem.CreateCameraSupportedList(Constants.PluginWorkspaceType.RecordingSearch, Constants.SystemType.Vehicle)
            End If
            ResizeItemSearch(True)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the vehicle research for people. isSetSimilarityToLow is passed through so that
    ''' each matching garment, colour or beard attribute also has its similarity set to 0.
    ''' </summary>
    Public Sub ResearchPeople(attributes As List(Of HighScoreAttribute), objectType As Constants.SystemType, isSetSimilarityToLow As Boolean, Optional dayNight As String = "")
        Try
            If attributes IsNot Nothing Then
                PeopleSearchModel.ResetPeopleFeatureValue()
                ParseAttributeToResearch(attributes, objectType, isResetSimilarityToLow:=isSetSimilarityToLow, dayNight:=dayNight)
            End If
            FaceSearchModel.ResetFaceFeatureValue()
            VehicleSearchModel.ResetVehicleValue()
            PeopleSearchModel.IsOnFilterItem = True
            If Me.CameraServerItem IsNot Nothing Then
                Me.CameraServerItem.CreateCameraSupportedList(Constants.PluginWorkspaceType.RecordingSearch, Constants.SystemType.People)
            End If
            ResizeItemSearch(True)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Takes over the given face parameters, turns face on and narrows the camera support to face
    ''' before starting the search. The face image arrives as a Base64 string and must be decoded
    ''' into FaceImageItem so the filter can display it.
    ''' </summary>
    Public Sub ResearchFace(faceParam As FaceParam)
        Try
            If faceParam IsNot Nothing Then
                FaceSearchModel.ResetFaceFeatureValue()
                FaceSearchModel.FaceParam = faceParam

                FaceSearchModel.FaceParam.FaceMatchingItem1.FaceImageItem = BaseViewModel.Base64ToImage(faceParam.FaceMatchingItem1.Base64FaceImageItem)
            End If
            VehicleSearchModel.ResetVehicleValue()
            PeopleSearchModel.ResetPeopleFeatureValue()

            FaceSearchModel.IsOnFilterItem = True
            If CameraServerItem IsNot Nothing Then
                CameraServerItem.CreateCameraSupportedList(Constants.PluginWorkspaceType.RecordingSearch, Constants.SystemType.Face)
            End If
            ResizeItemSearch(True)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Maps each attribute name to the matching feature list and selects the value given. Unknown
    ''' names are ignored. An exclude flag is set only when its value converts to True, so "False"
    ''' leaves the current flag as it is, and a value CBool cannot convert aborts the remaining
    ''' attributes through the catch. dayNight "monochrome" sets IsColorImageOnly True, "color" sets
    ''' it False, and any other value, including the empty default, leaves it unchanged.
    ''' </summary>
    Private Sub ParseAttributeToResearch(lstAttributes As List(Of HighScoreAttribute), objectType As Constants.SystemType, Optional isResetSimilarityToLow As Boolean = False, Optional dayNight As String = "")
        Try
            Select Case objectType
                Case Constants.SystemType.People
                    For Each attribute In lstAttributes
                        Select Case attribute.AttributeItem
                            Case "gender"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.GenderParam.GenderList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "age"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.AgeParam.AgeList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "hair_style"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.HairParam.HairTypeList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "hair_color"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.HairParam.HairColorList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "exclude_hair_color"
                                If CBool(attribute.AttributeValue) Then
                                    Me.PeopleSearchModel.HairParam.IsExcluded = CBool(attribute.AttributeValue)
                                End If
                            Case "upper_garment"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.UpperParam.UpperTypeList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "upper_color"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.UpperParam.UpperColorList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "exclude_upper_color"
                                If CBool(attribute.AttributeValue) Then
                                    Me.PeopleSearchModel.UpperParam.IsExcluded = CBool(attribute.AttributeValue)
                                End If
                            Case "lower_garment"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.LowerParam.LowerTypeList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "lower_color"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.LowerParam.LowerColorList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "exclude_lower_color"
                                If CBool(attribute.AttributeValue) Then
                                    Me.PeopleSearchModel.LowerParam.IsExcluded = CBool(attribute.AttributeValue)
                                End If
                            Case "sunglasses"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.GlassesParam.GlassesList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "face_mask"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.MaskParam.Masklist.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "beard"
                                Me.UpdateFilterItemSearch(Me.PeopleSearchModel.BeardParam.BeardList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                        End Select
                        'Set similarity to low if the selected filter is changed
                        UpdateSimilarityToLow(attribute.AttributeItem, isResetSimilarityToLow)
                    Next

                    If dayNight.Equals(Constants.ColorImageOnlyParameter.monochrome.ToString()) Then
                        Me.PeopleSearchModel.PeopleFeatureParam.IsColorImageOnly = True
                    ElseIf dayNight.Equals(Constants.ColorImageOnlyParameter.color.ToString()) Then
                        Me.PeopleSearchModel.PeopleFeatureParam.IsColorImageOnly = False
                    End If
                Case Constants.SystemType.Vehicle
                    For Each attribute In lstAttributes
                        Select Case attribute.AttributeItem
                            Case "vehicle_type"
                                Me.UpdateFilterItemSearch(Me.VehicleSearchModel.VehicleParam.VehicleTypeList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "vehicle_color"
                                Me.UpdateFilterItemSearch(Me.VehicleSearchModel.VehicleParam.VehicleColorList.Cast(Of FeatureItem).ToList(), attribute.AttributeValue)
                            Case "exclude_vehicle_color"
                                If CBool(attribute.AttributeValue) Then
                                    Me.VehicleSearchModel.VehicleParam.IsExcluded = CBool(attribute.AttributeValue)
                                End If
                        End Select
                    Next
                    If dayNight.Equals(Constants.ColorImageOnlyParameter.monochrome.ToString()) Then
                        Me.VehicleSearchModel.VehicleParam.IsColorImageOnly = True
                    ElseIf dayNight.Equals(Constants.ColorImageOnlyParameter.color.ToString()) Then
                        Me.VehicleSearchModel.VehicleParam.IsColorImageOnly = False
                    End If
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the first item whose ValueRequest equals the value ignoring case, so "Male" matches
    ''' "male". It only ever selects: items already selected stay selected, and a value with no
    ''' match changes nothing.
    ''' </summary>
    Private Sub UpdateFilterItemSearch(lstFeatureItem As List(Of FeatureItem), attributeValue As String)
        Dim featureItem = lstFeatureItem.FirstOrDefault(Function(a) a.ValueRequest.ToLower().Equals(attributeValue.ToLower()))
        If featureItem IsNot Nothing Then
            featureItem.IsSelect = True
        End If
    End Sub

    ''' <summary>
    ''' Zeroes the similarity of the upper garment and colour, the lower garment and colour, and the
    ''' beard. All other attribute names, and calls made without the flag, leave similarity
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateSimilarityToLow(attributeItem As String, Optional isResetSimilarity As Boolean = False)
        If isResetSimilarity Then
            Select Case attributeItem
                Case "upper_garment"
                    PeopleSearchModel.UpperParam.UpperTypeSimilarity = 0
                Case "upper_color"
                    Me.PeopleSearchModel.UpperParam.UpperColorSimilarity = 0
                Case "lower_garment"
                    Me.PeopleSearchModel.LowerParam.LowerTypeSimilarity = 0
                Case "lower_color"
                    Me.PeopleSearchModel.LowerParam.LowerColorSimilarity = 0
                Case "beard"
                    Me.PeopleSearchModel.BeardParam.Similarity = 0
            End Select
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The centre search button is shown only when no search is starting, nothing is loading, and
    ''' there are no results. In every other case it is hidden.
    ''' </summary>
    Public Sub DisplaySearchButtonCenterScreen(isBeginSearch As Boolean)
        If ResultSearch IsNot Nothing Then
            If isBeginSearch Then
                ResultSearch.ShowSearchButtonCenter = False
            Else
                If Not ResultSearch.IsLoadingSearchData Then
                    If ResultSearch.ListThumbnailResult Is Nothing OrElse ResultSearch.ListThumbnailResult.Count < 1 Then
                        ResultSearch.ShowSearchButtonCenter = True
                    Else
                        ResultSearch.ShowSearchButtonCenter = False
                    End If
                Else
                    ResultSearch.ShowSearchButtonCenter = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Routes a border style to the filter item it belongs to. DirectionSearch and any unlisted
    ''' item are accepted and ignored. The camera, people, vehicle and face cases require their
    ''' models to exist.
    ''' </summary>
    Public Sub UpdateFilterBorderBrush(filterItem As Constants.FilterSearchItemType, value As Constants.FilterBorderThicknessStyle)
        Select Case filterItem
            Case Constants.FilterSearchItemType.DatetimeSearch
                Me.SearchTimeBorderThickness = value
            Case Constants.FilterSearchItemType.CameraSearch
                Me.CameraServerItem.CameraBorderthickness = value
            Case Constants.FilterSearchItemType.PeopleSearch
                Me.PeopleSearchModel.FilterBorderThickness = value
            Case Constants.FilterSearchItemType.VehicleSearch
                Me.VehicleSearchModel.FilterBorderThickness = value
            Case Constants.FilterSearchItemType.FaceSearch
                Me.FaceSearchModel.FilterBorderThickness = value
            Case Constants.FilterSearchItemType.DirectionSearch
        End Select
    End Sub

    ''' <summary>
    ''' Returns the filter item that precedes the one given. Vehicle maps to People, or to Camera
    ''' when people is hidden. People maps to Face and Face to Camera. Camera maps to
    ''' OtherAlarmEvent when multi-server select is shown and to Datetime otherwise. OtherAlarmEvent
    ''' maps to Datetime, and every other item maps to None.
    ''' </summary>
    Public Function FindFilterControlTarget(filterItem As Constants.FilterSearchItemType) As Constants.FilterSearchItemType
        Select Case filterItem

            Case Constants.FilterSearchItemType.OtherAlarmEvent
                Return Constants.FilterSearchItemType.DatetimeSearch
            Case Constants.FilterSearchItemType.CameraSearch
                If Me.IsShowMultiServerSelect Then
                    Return Constants.FilterSearchItemType.OtherAlarmEvent
                Else
                    Return Constants.FilterSearchItemType.DatetimeSearch
                End If
            Case Constants.FilterSearchItemType.FaceSearch
                Return Constants.FilterSearchItemType.CameraSearch
            Case Constants.FilterSearchItemType.PeopleSearch
                Return Constants.FilterSearchItemType.FaceSearch
            Case Constants.FilterSearchItemType.VehicleSearch
                If Not Me.IsShowPeopleSearch Then
                    Return Constants.FilterSearchItemType.CameraSearch
                Else
                    Return Constants.FilterSearchItemType.PeopleSearch
                End If
            Case Else
                Return Constants.FilterSearchItemType.None
        End Select
    End Function

    ''' <summary>
    ''' Returns the video workspace of the selected detail thumbnail, typed as Object, or Nothing
    ''' when no result or detail item is selected.
    ''' </summary>
    Public Function GetVIPlaybackVideoControl() As Object
        If ResultSearch IsNot Nothing AndAlso Me.ResultSearch.DetailThumbnailSelectedItem IsNot Nothing Then
            Return Me.ResultSearch.DetailThumbnailSelectedItem.VideoWorkspaceItem
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same inclusion rule as the face camera request list but returns display details
    ''' such as IP, name and channel. With no camera model, or on error, the list comes back empty
    ''' or partly filled.
    ''' </summary>
    Public Function GetFaceSupportedCamera() As ObservableCollection(Of AICameraInfo)
        Dim lstAICameraInfo As New ObservableCollection(Of AICameraInfo)
        Try
            If CameraServerItem Is Nothing Then
                Return lstAICameraInfo
            End If
            For Each camera As CameraViewModel In CameraServerItem.CameraInfoList
                Dim supportedCameraItem = CameraServerItem.SupportedCameraList.FirstOrDefault(Function(a) a.SupportedValue.Equals(Constants.SystemType.Face.ToString().ToLower()))
                If camera.IsChecked AndAlso camera.Capability.Contains(Constants.SystemType.Face.ToString().ToLower()) AndAlso supportedCameraItem IsNot Nothing AndAlso Not supportedCameraItem.IsCheckedSupported.Equals(False) Then
                    lstAICameraInfo.Add(New AICameraInfo() With {.CameraID = camera.CameraId, .CameraIP = camera.CameraIP, .CameraName = camera.CameraName, .ChannelID = camera.NXRChannel, .EquipmentIP = camera.NXRIpAddr})
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return lstAICameraInfo
    End Function

    ''' <summary>
    ''' Detaches the four preset events wired in AddHandlerFilterSearch. It must run while
    ''' FilterSearchModel still refers to the instance that was wired.
    ''' </summary>
    Private Sub RemoveHandlerFilterSearch()
        If FilterSearchModel IsNot Nothing Then
            RemoveHandler FilterSearchModel.OnHandleRestorePresetItem, AddressOf RestorePresetByItem
            RemoveHandler FilterSearchModel.OnHandleGetStatusFilterControl, AddressOf GetStatusFilterControl
            RemoveHandler FilterSearchModel.OnHandleGetTooltipCameraPresetItem, AddressOf GetCameraTooltipOfPresetItem
            RemoveHandler FilterSearchModel.OnHandleSetPresetItem, AddressOf SetPresetForCurrentUser
        End If
    End Sub

    ''' <summary>
    ''' Disposes each sub-model and sets it to Nothing through its property, so bound views are
    ''' notified that it is gone. Because this clears the references, the handler removal has to
    ''' happen before it.
    ''' </summary>
    Private Sub ReleaseMemoryObjectModel()
        If DateSearch IsNot Nothing Then
            DateSearch.Dispose()
            DateSearch = Nothing
        End If
        If CameraServerItem IsNot Nothing Then
            CameraServerItem.Dispose()
            CameraServerItem = Nothing
        End If
        If PeopleSearchModel IsNot Nothing Then
            PeopleSearchModel.Dispose()
            PeopleSearchModel = Nothing
        End If
        If VehicleSearchModel IsNot Nothing Then
            VehicleSearchModel.Dispose()
            VehicleSearchModel = Nothing
        End If
        If FaceSearchModel IsNot Nothing Then
            FaceSearchModel.Dispose()
            FaceSearchModel = Nothing
        End If
        If FilterSearchModel IsNot Nothing Then
            FilterSearchModel.Dispose()
            FilterSearchModel = Nothing
        End If
        If ResultSearch IsNot Nothing Then
            ResultSearch.Dispose()
            ResultSearch = Nothing
        End If
        SearchButtonName = Nothing
    End Sub
    ''' <summary>
    ''' Handlers are removed first, while the sub-models are still referenced. If the order were
    ''' reversed, the Nothing checks would skip the removal and the disposed sub-models would keep
    ''' delegates pointing back at this instance.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandlerForFilterControl()
        RemoveHandlerFilterSearch()
        ReleaseMemoryObjectModel()
        MyBase.Dispose(disposing)
    End Sub

    Public ExportSearchResult As List(Of ThumbnailItemResult)
    Public SearchRequest As ThumbnailSearchRequest

    ''' <summary>
    ''' Export button of the result pane: the shown results as an HTML report
    ''' (ReportManager.ReportRecording) at the path the user picks.
    ''' </summary>
    Public Async Function ExportRecordingSearchResult() As Task
        Try
            Using save As New System.Windows.Forms.SaveFileDialog()
                save.Filter = "HTML Files|*.html"
                ' The suggested file name embeds the start and end of DateSearch as
                ' yyyyMMddHHmmss, in the pattern Recording_<start>_<end>.html. Cancelling the
                ' dialog writes nothing.
                save.FileName = String.Format("Recording_{0}_{1}.html", DateSearch.DateFrom.ToString("yyyyMMddHHmmss"), DateSearch.DateTo.ToString("yyyyMMddHHmmss"))
                If save.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    Dim rm As New ReportManager(save.FileName, CameraServerItem)
                    ' The awaited report reads the result model and this view model. Any failure
                    ' is logged and not rethrown, so an awaiting caller always sees normal
                    ' completion.
                    Await rm.ReportRecording(ResultSearch, Me)
                End If
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Function
End Class
