' Sets up the event-monitor view model and keeps its filter sections laid out. The constructor
' picks the starting tab and builds the camera, date-time, live-result, past-result and
' past-filter models, in an order that later steps depend on. It then loads the registered face
' matching lists and subscribes this view model to the child models' events. Next it records which
' live filter sections exist in _FilterStatusByType, which CaculateMarginFilter reads to pull each
' section's top edge up over the section before it. Every public property here stores its value
' and raises OnPropertyChanged with its own name, so bound views refresh on each set.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Threading
Imports ASM300PluginSDK
Imports ElviVex.Plugins.FaceMatching.Common.WCFModels
Imports System.Reflection
Imports System.Runtime.Caching
Imports ElviVex.Media.Utilitys
Imports System.Windows
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.Collections.Concurrent

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

#Region "Property Declaration"

    ''' <summary>
    ''' AddHandlerEventMonitorTab sets this to True when an alarm type's section is PeopleCount, so
    ''' the occupancy search area follows that section name rather than an occupancy-named one.
    ''' </summary>
    Public Property IsShowOccupancyPastEventSearch As Boolean
        Get
            Return _IsShowOccupancyPastEventSearch
        End Get
        Set(ByVal value As Boolean)
            _IsShowOccupancyPastEventSearch = value
            OnPropertyChanged("IsShowOccupancyPastEventSearch")
        End Set
    End Property
    ''' <summary>
    ''' Set to True by AddHandlerEventMonitorTab when an alarm type's section matches Vehicle and at
    ''' least one camera is listed.
    ''' </summary>
    Public Property IsShowVehiclePastEventSearch As Boolean
        Get
            Return _IsShowVehiclePastEventSearch
        End Get
        Set(ByVal value As Boolean)
            _IsShowVehiclePastEventSearch = value
            OnPropertyChanged("IsShowVehiclePastEventSearch")
        End Set
    End Property
    ' Anomaly
    Public Property IsShowAnomalyPastEventSearch As Boolean
        Get
            Return _IsShowAnomalyPastEventSearch
        End Get
        Set(ByVal value As Boolean)
            _IsShowAnomalyPastEventSearch = value
            OnPropertyChanged("IsShowAnomalyPastEventSearch")
        End Set
    End Property
    ''' <summary>
    ''' Starts from the localized resource text, so the button shows a caption before any code sets
    ''' one.
    ''' </summary>
    Private _SearchButtonName As String = My.Resources.DisplayTextSearchButton
    Public Property SearchButtonName As String
        Get
            Return _SearchButtonName
        End Get
        Set(ByVal value As String)
            _SearchButtonName = value
            OnPropertyChanged("SearchButtonName")
        End Set
    End Property
    '''<summary>
    '''The retry times
    '''</summary>
    Private _RetryTime As Integer = 0
    '''<summary>
    '''Number of Maximum Alarm setting in VMS server config
    '''</summary>
    Private _NumberMaxResultConfig As Integer = 0
    '''<summary>
    '''Exceed search result allowed setting in VMS server config
    '''</summary>
    Private _ExceedSearchResultConfig As Boolean = False

    ''' <summary>
    ''' Value to know session is Exceed Limit
    ''' </summary>
    Private _SessionExceedLimit As Boolean = False
    ''' <summary>
    ''' Value to know session is Expired Time
    ''' </summary>
    Private _SessionExpiredTime As Boolean = False

    ''' <summary>
    ''' CheckAICameraIsAvailable drives this flag: it is True only while CameraServerItem lists at
    ''' least one camera.
    ''' </summary>
    Public Property IsEnableSearchButton As Boolean
        Get
            Return _IsEnableSearchButton
        End Get
        Set(value As Boolean)
            _IsEnableSearchButton = value
            OnPropertyChanged("IsEnableSearchButton")
        End Set
    End Property
    ''' <summary>
    ''' True by default, so the filter search area starts expanded.
    ''' </summary>
    Private _IsExpandFilterSearch As Boolean = True
    Public Property IsExpandFilterSearch As Boolean
        Get
            Return _IsExpandFilterSearch
        End Get
        Set(ByVal value As Boolean)
            _IsExpandFilterSearch = value
            OnPropertyChanged("IsExpandFilterSearch")
        End Set
    End Property
    Private _CurrentLocationPoint As Point
    Public Property TempResult As New List(Of AlarmItemViewModel)

    ''' <summary>
    ''' Set property lock tab pastevent
    ''' </summary>
    Private _IsLockedTab As Boolean = True
    ''' <summary>
    ''' Set property border thickness filter tab live event
    ''' </summary>
    Private _FilterHeaderLiveEventBorderThickness As Constants.FilterBorderThicknessStyle = Constants.FilterBorderThicknessStyle.Bottom
    ''' <summary>
    ''' Set property border thickness filter tab past event
    ''' </summary>
    Private _SearchtimePastEventBorderthickness As Constants.FilterBorderThicknessStyle = Constants.FilterBorderThicknessStyle.Bottom

    ''' <summary>
    ''' The constructor fills this through the IsShowMultiServerSelect property from
    ''' PluginConfigUtils.
    ''' </summary>
    Private _IsShowMultiServerSelect As Boolean = False

    Private _GetLeftAlarmRequestItem As AlarmSearchResultRequest

    Private _CurrentAlarmRequestItem As AlarmSearchResultRequest

    Private _MaintainPastEventPosition As Double

    Public Property IsShowLastestLiveEventSelect As Boolean
        Get
            Return _IsShowLastestLiveEventSelect
        End Get
        Set(ByVal value As Boolean)
            _IsShowLastestLiveEventSelect = value
            OnPropertyChanged("IsShowLastestLiveEventSelect")
        End Set
    End Property
    Public Property IsShowLastestPastEventSelect As Boolean
        Get
            Return _IsShowLastestPastEventSelect
        End Get
        Set(ByVal value As Boolean)
            _IsShowLastestPastEventSelect = value
            OnPropertyChanged("IsShowLastestPastEventSelect")
        End Set
    End Property

    ''' <summary>
    ''' CaculateMarginFilterEventMonitor never passes the Face type, and SetMarginFilter has no Face
    ''' case, so the margin calculation leaves this value alone.
    ''' </summary>
    Public Property SectionFaceEventLiveMargin As Thickness
        Get
            Return _SectionFaceEventLiveMargin
        End Get
        Set(ByVal value As Thickness)
            _SectionFaceEventLiveMargin = value
            OnPropertyChanged("SectionFaceEventLiveMargin")
        End Set
    End Property

    ''' <summary>
    ''' SetMarginFilter writes this with the People result of CaculateMarginFilter.
    ''' </summary>
    Public Property SectionPeopleEventLiveMargin As Thickness
        Get
            Return _SectionPeopleEventLiveMargin
        End Get
        Set(ByVal value As Thickness)
            _SectionPeopleEventLiveMargin = value
            OnPropertyChanged("SectionPeopleEventLiveMargin")
        End Set
    End Property
    Public Property SectionVIVMDEventLiveMargin As Thickness
        Get
            Return _SectionVIVMDEventLiveMargin
        End Get
        Set(ByVal value As Thickness)
            _SectionVIVMDEventLiveMargin = value
            OnPropertyChanged("SectionVIVMDEventLiveMargin")
        End Set
    End Property
    Public Property SectionSoundEventLiveMargin As Thickness
        Get
            Return _SectionSoundEventLiveMargin
        End Get
        Set(ByVal value As Thickness)
            _SectionSoundEventLiveMargin = value
            OnPropertyChanged("SectionSoundEventLiveMargin")
        End Set
    End Property
    Public Property SectionOtherEventLiveMargin As Thickness
        Get
            Return _SectionOtherEventLiveMargin
        End Get
        Set(ByVal value As Thickness)
            _SectionOtherEventLiveMargin = value
            OnPropertyChanged("SectionOtherEventLiveMargin")
        End Set
    End Property
    Public Property ScrollViewerMargin As Thickness
        Get
            Return _ScrollViewerMargin
        End Get
        Set(ByVal value As Thickness)
            _ScrollViewerMargin = value
            OnPropertyChanged("ScrollViewerMargin")
        End Set
    End Property
    ''' <summary>
    ''' Set by SetMarginFilter for the OccupancyDetection filter type, even though its name does not
    ''' follow the Section...EventLiveMargin pattern.
    ''' </summary>
    Public Property OccupancyDetectionMargin As Thickness
        Get
            Return _OccupancyDetectionMargin
        End Get
        Set(ByVal value As Thickness)
            _OccupancyDetectionMargin = value
            OnPropertyChanged("OccupancyDetectionMargin")
        End Set
    End Property
    ''' <summary>
    ''' False until some code sets it; the setter notifies bindings on every assignment, even when
    ''' the value does not change.
    ''' </summary>
    Private _IsEnableControl As Boolean = False
    Public Property IsEnableControl As Boolean
        Get
            Return _IsEnableControl
        End Get
        Set(value As Boolean)
            _IsEnableControl = value
            OnPropertyChanged("IsEnableControl")
        End Set
    End Property
    Public Property SectionVehicleEventLiveMargin As Thickness
        Get
            Return _SectionVehicleEventLiveMargin
        End Get
        Set(ByVal value As Thickness)
            _SectionVehicleEventLiveMargin = value
            OnPropertyChanged("SectionVehicleEventLiveMargin")
        End Set
    End Property
    Public Property SectionAnomalyEventLiveMargin As Thickness
        Get
            Return _SectionAnomalyEventLiveMargin
        End Get
        Set(ByVal value As Thickness)
            _SectionAnomalyEventLiveMargin = value
            OnPropertyChanged("SectionAnomalyEventLiveMargin")
        End Set
    End Property
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Order matters here: CameraServerItem must exist before CheckAICameraIsAvailable and
    ''' AddHandlerEventMonitorTab read it. The result and filter models must exist before handlers
    ''' are attached, because AddHandlerEventMonitorTab skips any source that is Nothing.
    ''' _FilterStatusByType must be filled before CaculateMarginFilterEventMonitor, which queries
    ''' it.
    ''' </summary>
    Public Sub New(Optional eventMonitor As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.LiveEventTab)
        ' Copies the config flag through the property, so bindings are notified at construction.
        IsShowMultiServerSelect = PluginConfigUtils.IsShowMultiServerSelect
        _ShowMultiServerLiveAlarm = Utilities.GetShowMultiServerLiveAlarm()
        ' Only an explicit PastEventTab argument opens the past-event tab; the default and every
        ' other value fall through to LiveEventTab.
        If Not String.IsNullOrEmpty(eventMonitor) AndAlso eventMonitor = Constants.EventMonitorTabSelected.PastEventTab Then
            SelectedTab = Constants.EventMonitorTabSelected.PastEventTab
        Else
            SelectedTab = Constants.EventMonitorTabSelected.LiveEventTab
        End If

        ' A fresh camera model is created here, and its CameraInfoList decides whether the search
        ' button is enabled a few steps later.
        CameraServerItem = New CameraSearchViewModel()
        _SearchTimePastEventModel = New DateTimeViewModel
        'Get AI Server Information
        GetAIServerInformation()
        ' Both result models receive this instance and talk back to it mostly through the events
        ' wired in AddHandlerEventMonitorTab.
        _LiveEventResultModel = New LiveEventResultViewModel(Me)
        _PastEventResultModel = New PastEventResultViewModel(Me)
        _PastEventFilterSearchModel = New PastEventFilterSearchViewModel()

        'Notify for plugin menu for updating notification
        _LiveEventResultModel.PluginMenuModel.HasNotificationNewerVersion = HasNotificationNewerVersion
        ' The past-event menu gets the same notification flag as the live-event menu, so both tabs
        ' show the same state.
        _PastEventResultModel.PluginMenuModel.HasNotificationNewerVersion = HasNotificationNewerVersion

        'Notify for plugin menu for checking internet connection
        _LiveEventResultModel.PluginMenuModel.HasInternetConnection = HasInternetConnection
        _PastEventResultModel.PluginMenuModel.HasInternetConnection = HasInternetConnection

        'Set cameras are available
        CheckAICameraIsAvailable()

        'show SearchButton Center screen
        DisplaySearchButtonCenterScreen(False)

        'Add handlers for the events
        AddHandlerEventMonitorTab()

        ' Fills DetailFaceAlamList, which GetFaceMatchingId later searches when the live result
        ' model raises OnHandleGetMatchingID.
        GetAllFaceRegisteredItem()
        ' Captures which live filter sections exist at this moment; a live model created later
        ' would not appear here unless the list is rebuilt.
        _FilterStatusByType = AddFilterControlToList()
        ' Initialize margins of filter sections
        CaculateMarginFilterEventMonitor()
        ' set applied for current filter
        SetAppliedForCurrentFilter()
        ' Stores the signed-in user from ResponseWrapper after the filter state and margins have
        ' been set up.
        CurrentLoginUser = ResponseWrapper.GetCurrentLoginUser()
    End Sub
    ''' <summary>
    ''' Builds the list of filter types whose live model is not Nothing, in the fixed order Face,
    ''' People, Sound, Aivmd, OccupancyDetection, Other, Vehicle, Anomaly. CaculateMarginFilter
    ''' sorts by enum value, so this order does not affect layout. If no models exist, the list is
    ''' empty; if an exception occurs, whatever was added so far is returned.
    ''' </summary>
    Private Function AddFilterControlToList() As List(Of Constants.FilterTypeInEventMonitor)
        Dim filterControlStatus As New List(Of Constants.FilterTypeInEventMonitor)
        Try
            If FaceLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.Face)
            End If
            If PeopleLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.People)
            End If
            If SoundLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.Sound)
            End If
            If AIVMDLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.Aivmd)
            End If
            If OccupancyLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.OccupancyDetection)
            End If
            If OtherLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.Other)
            End If
            If VehicleLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.Vehicle)
            End If
            If AnomalyLiveEventModel IsNot Nothing Then
                filterControlStatus.Add(Constants.FilterTypeInEventMonitor.Anomaly)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return filterControlStatus
    End Function
    ''' <summary>
    ''' Asks the server for the full registered face list: the request uses search type "list" with
    ''' an empty condition list. DetailFaceAlamList is replaced only when the response, its status,
    ''' result body and matching list are all present and the status is "true". In every other case,
    ''' including a logged exception, the previous list is kept.
    ''' </summary>
    Public Sub GetAllFaceRegisteredItem()
        Try
            Dim getMatchingRequest = New GetMatchingRequest()
            getMatchingRequest.SectionFace = New SectionFaceGetRequest()
            getMatchingRequest.SectionFace.SearchType = "list"
            getMatchingRequest.SectionFace.Cond = New List(Of SectionFaceItemGetRequest)
            Dim response = ResponseWrapper.GetFaceRegisteredFromServer(getMatchingRequest)
            ' String.Equals here is ordinal and case-sensitive, so a status of "True" or "TRUE" is
            ' treated as a failure and the list is not updated.
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                If response.ResultBody IsNot Nothing Then
                    If response.ResultBody.MatchingList IsNot Nothing Then
                        DetailFaceAlamList = response.ResultBody.MatchingList
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region

#Region "Private Method (UI)"
    ''' <summary>
    ''' While a search is starting, the centred search button is hidden. Otherwise it shows only
    ''' when the past-event result list is Nothing or empty. For example, after a search returns 0
    ''' items it shows, and after 3 items it stays hidden.
    ''' </summary>
    Public Sub DisplaySearchButtonCenterScreen(ByVal isBeginSearch As Boolean)
        Try
            If PastEventResultModel IsNot Nothing Then
                If isBeginSearch Then
                    PastEventResultModel.ShowSearchButtonCenter = False
                Else
                    If PastEventResultModel.ListAlarmItemResult Is Nothing OrElse PastEventResultModel.ListAlarmItemResult.Count < 1 Then
                        PastEventResultModel.ShowSearchButtonCenter = True
                    Else
                        PastEventResultModel.ShowSearchButtonCenter = False
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes the top margin of seven filter sections, each independently against
    ''' _FilterStatusByType. Pass isVisibleScroll as True once sections have finished resizing,
    ''' which cancels the extra pull-up for missing sections in between.
    ''' </summary>
    Public Sub CaculateMarginFilterEventMonitor(Optional ByVal isVisibleScroll As Boolean = False)
        CaculateMarginFilter(isVisibleScroll, Constants.FilterTypeInEventMonitor.People)
        CaculateMarginFilter(isVisibleScroll, Constants.FilterTypeInEventMonitor.Sound)
        CaculateMarginFilter(isVisibleScroll, Constants.FilterTypeInEventMonitor.Aivmd)
        CaculateMarginFilter(isVisibleScroll, Constants.FilterTypeInEventMonitor.OccupancyDetection)
        CaculateMarginFilter(isVisibleScroll, Constants.FilterTypeInEventMonitor.Other)
        CaculateMarginFilter(isVisibleScroll, Constants.FilterTypeInEventMonitor.Vehicle)
        CaculateMarginFilter(isVisibleScroll, Constants.FilterTypeInEventMonitor.Anomaly)

    End Sub
    ''' <summary>
    ''' Each section starts with a top margin of -1, so it overlaps the previous section's bottom
    ''' border by one pixel. The previous section is the present filter type with the largest enum
    ''' value below filterType. Each absent type in between pulls the section up one more pixel.
    ''' filterType does not need to be in _FilterStatusByType itself; its margin is computed either
    ''' way.
    ''' </summary>
    Private Sub CaculateMarginFilter(ByVal isVisibleScroll As Boolean, ByVal filterType As Constants.FilterTypeInEventMonitor)
        'note: Thickness(left, top, right, bottom) 
        Try
            ' -1 : margin bottom of section previous 1px
            Dim resultMargin = New Thickness(0, -1, 0, 0)
            ' On an empty sequence LastOrDefault returns the enum's default value, not a real
            ' section, which is why the Any check below decides the no-previous-section case.
            Dim previousSection = _FilterStatusByType.Where(Function(filter) filter < filterType).OrderBy(Function(filter) filter).LastOrDefault()
            ' With no present section below this type, the plain -1 top margin is applied and
            ' nothing else is adjusted.
            If Not _FilterStatusByType.Any(Function(filter) filter < filterType) Then
                SetMarginFilter(filterType, resultMargin)
                Exit Sub
            Else
                ' Example: Face = 1, People = 2, i = filterType(2), previousSection = filterType(1) = Face(1)
                ' => Apply top margin for People = -1 - (i-previousSection-1)
                resultMargin.Top = resultMargin.Top - (filterType - previousSection - 1)

                'At this part, the section finished re-size.
                If isVisibleScroll Then
                    'Apply top margin for People from (top margin = - 1) to (top margin = 0)
                    If filterType - previousSection > 1 Then
                        ' This adds back exactly what was subtracted above, so with a visible
                        ' scroll bar every section ends at -1. For example, a value of 5 with
                        ' previous 2 goes from -3 back to -1, while adjacent values (gap 1) are
                        ' left at -1 anyway.
                        resultMargin.Top = resultMargin.Top + (filterType - previousSection - 1)
                    End If
                End If
                SetMarginFilter(filterType, resultMargin)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Routes a computed margin to the bound property for that section. Types without a case here,
    ''' such as Face, are silently ignored.
    ''' </summary>
    Private Sub SetMarginFilter(ByVal filterType As Constants.FilterTypeInEventMonitor, ByVal margin As Thickness)
        Try

            Select Case filterType
                Case Constants.FilterTypeInEventMonitor.People
                    SectionPeopleEventLiveMargin = margin
                Case Constants.FilterTypeInEventMonitor.Sound
                    SectionSoundEventLiveMargin = margin
                Case Constants.FilterTypeInEventMonitor.Aivmd
                    SectionVIVMDEventLiveMargin = margin
                Case Constants.FilterTypeInEventMonitor.Other
                    SectionOtherEventLiveMargin = margin
                Case Constants.FilterTypeInEventMonitor.OccupancyDetection
                    OccupancyDetectionMargin = margin
                Case Constants.FilterTypeInEventMonitor.Vehicle
                    SectionVehicleEventLiveMargin = margin
                Case Constants.FilterTypeInEventMonitor.Anomaly
                    SectionAnomalyEventLiveMargin = margin
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Enables searching only when CameraServerItem exists and lists at least one camera; a Nothing
    ''' or empty camera list disables the button.
    ''' </summary>
    Public Sub CheckAICameraIsAvailable()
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
    ''' Subscribes this view model to the date-time, camera, filter, preset and result models,
    ''' skipping any that are Nothing. AddHandler appends another delegate each time, so calling
    ''' this twice would make every handler run twice. All the wiring shares one Try, so an
    ''' exception stops every subscription after the failing line.
    ''' </summary>
    Private Sub AddHandlerEventMonitorTab()
        Try
            If SearchTimePastEventModel IsNot Nothing Then
                'Check DateTime when selection changed
                AddHandler SearchTimePastEventModel.OnHandleFilterItemSelectionChanged, AddressOf FilterItem_SelectionChanged
            End If

            'Check if camera live event checked changed, search again
            If CameraServerItemLiveModel IsNot Nothing Then
                ' A change in a live-event camera's checked state goes through the same
                ' FilterItem_SelectionChanged path as date and filter changes.
                AddHandler CameraServerItemLiveModel.OnHandleCameraItemCheckedChanged, AddressOf FilterItem_SelectionChanged
            End If
            If CameraServerItem IsNot Nothing Then
                'Check if camera checked changed, search again
                AddHandler CameraServerItem.OnHandleCameraItemCheckedChanged, AddressOf FilterItem_SelectionChanged
            End If
            ' Each filter model wires two events: filter changes go to
            ' FilterItem_SelectionChanged, and border refresh requests go to RefreshFilterControl.
            ' The same pair repeats for every live and past model below.
            If FaceLiveEventModel IsNot Nothing Then
                AddHandler FaceLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler FaceLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If
            If PeopleLiveEventModel IsNot Nothing Then
                AddHandler PeopleLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler PeopleLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If AIVMDLiveEventModel IsNot Nothing Then
                AddHandler AIVMDLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler AIVMDLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If SoundLiveEventModel IsNot Nothing Then
                AddHandler SoundLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler SoundLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If OccupancyLiveEventModel IsNot Nothing Then
                AddHandler OccupancyLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler OccupancyLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            ' The past-event filter models use the same two handlers as the live ones, so both
            ' tabs share one reaction to a filter change.
            If FacePastEventModel IsNot Nothing Then
                AddHandler FacePastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler FacePastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If PeoplePastEventModel IsNot Nothing Then
                AddHandler PeoplePastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler PeoplePastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If AIVMDPastEventModel IsNot Nothing Then
                AddHandler AIVMDPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler AIVMDPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If SoundPastEventModel IsNot Nothing Then
                AddHandler SoundPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler SoundPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If OccupancyPastEventModel IsNot Nothing Then
                AddHandler OccupancyPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler OccupancyPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If
            If VehiclePastEventModel IsNot Nothing Then
                AddHandler VehiclePastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler VehiclePastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If VehicleLiveEventModel IsNot Nothing Then
                AddHandler VehicleLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler VehicleLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            ' Anomaly
            If AnomalyPastEventModel IsNot Nothing Then
                AddHandler AnomalyPastEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler AnomalyPastEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If

            If AnomalyLiveEventModel IsNot Nothing Then
                AddHandler AnomalyLiveEventModel.OnHandleFilterControlChanged, AddressOf FilterItem_SelectionChanged
                AddHandler AnomalyLiveEventModel.OnHandleRefreshBorderBrush, AddressOf RefreshFilterControl
            End If


            ' The visibility flags below are only ever turned on here, and only when at least one
            ' camera exists and AlarmTypes is not Nothing. AlarmTypeList and the preset handlers
            ' are set either way.
            If PastEventFilterSearchModel IsNot Nothing Then

                If CameraServerItem IsNot Nothing AndAlso CameraServerItem.CameraInfoList IsNot Nothing AndAlso CameraServerItem.CameraInfoList.Count > 0 AndAlso AlarmTypes IsNot Nothing Then
                    For Each systemType As AlarmType In AlarmTypes
                        ' Section names are compared in lower case against the enum names, so
                        ' "Vehicle" and "VEHICLE" both match Vehicle. A section with no case is
                        ' ignored. A Nothing section would throw and end the whole wiring through
                        ' the shared Catch.
                        Select Case systemType.Section.ToLower()
                            Case Constants.SystemType.Face.ToString().ToLower()
                                IsShowFacePastEventSearch = True
                            Case Constants.SystemType.People.ToString().ToLower()
                                IsShowPeolePastEventSearch = True
                            Case Constants.SystemType.Aivmd.ToString().ToLower()
                                IsShowAIVMDPastEventSearch = True
                            Case Constants.SystemType.Sound.ToString().ToLower()
                                IsShowSoundPastEventSearch = True
                            Case Constants.SystemType.PeopleCount.ToString().ToLower()
                                IsShowOccupancyPastEventSearch = True
                            Case Constants.SystemType.Vehicle.ToString().ToLower()
                                IsShowVehiclePastEventSearch = True
                            Case Constants.SystemType.Anomaly.ToString().ToLower()
                                IsShowAnomalyPastEventSearch = True
                        End Select
                    Next

                End If

                ' The filter search model receives the alarm types even when no cameras are
                ' listed, so it may offer types whose search areas stay hidden.
                PastEventFilterSearchModel.AlarmTypeList = AlarmTypes
                ' The filter model calls back here to save a preset for the current user, restore
                ' one, read filter control status and build camera tooltips for preset items.
                AddHandler _PastEventFilterSearchModel.OnHandleSetPresetItem, AddressOf SetPresetForCurrentUser
                AddHandler _PastEventFilterSearchModel.OnHandleRestorePresetItem, AddressOf RestorePresetByItem
                AddHandler _PastEventFilterSearchModel.OnHandleGetStatusFilterControl, AddressOf GetStatusFilterControl
                AddHandler _PastEventFilterSearchModel.OnHandleGetTooltipCameraPresetItem, AddressOf GetCameraTooltipOfPresetItem
            End If
            ' The live result model asks this view model for details, permissions, alarm lists and
            ' camera lookups by raising events, and these handlers answer them.
            If _LiveEventResultModel IsNot Nothing Then
                AddHandler _LiveEventResultModel.OnHandleGetDetailPeopleAlarmItem, AddressOf GetDetailPeopleAlarmItem
                AddHandler _LiveEventResultModel.OnHandleGetDetailVehicleAlarmItem, AddressOf GetDetailVehicleAlarmItem
                AddHandler _LiveEventResultModel.OnHandleGetDetailFaceAlarmItem, AddressOf GetDetailFaceAlarmItem
                AddHandler _LiveEventResultModel.OnHandleValidPermissionWatchlist, AddressOf ValidPermissionWatchlist
                AddHandler _LiveEventResultModel.OnHandleGetAlarmEventList, AddressOf GetAlarmEventList
                AddHandler _LiveEventResultModel.OnHandleGetFaceControlTabSelected, AddressOf GetFaceControlTabSelected
                AddHandler _LiveEventResultModel.OnHandleGetStatusCameraByCameraID, AddressOf GetStatusCameraByCameraID
                AddHandler _LiveEventResultModel.OnHandleGetCameraByCameraID, AddressOf GetCameraByCameraID
                AddHandler _LiveEventResultModel.OnHandleGetCameraID, AddressOf GetCameraID
                AddHandler _LiveEventResultModel.OnHandleValidSearchingAlarm, AddressOf ValidSearchingLatestAlarm

                ' Both result models' plugin menus call the same alert-workspace and
                ' people-watchlist handlers, so menu actions behave the same on either tab.
                AddHandler _LiveEventResultModel.PluginMenuModel.OnHandleDisplayAlertWorkspace, AddressOf DisplayAlertWorkspace
                AddHandler _LiveEventResultModel.PluginMenuModel.OnHandleGetCameraPeopleWatchlist, AddressOf GetCameraPeopleWatchlist

                ' Answered from DetailFaceAlamList, which GetAllFaceRegisteredItem filled during
                ' construction.
                AddHandler _LiveEventResultModel.OnHandleGetMatchingID, AddressOf GetFaceMatchingId
            End If
            ' The past result model starts searches in three ways: the search button, the
            ' load-more button and scrolling. Each has its own handler, while detail and
            ' permission requests share the live-tab handlers.
            If _PastEventResultModel IsNot Nothing Then

                AddHandler _PastEventResultModel.OnHandleGetDetailPeopleAlarmItem, AddressOf GetDetailPeopleAlarmItem
                AddHandler _PastEventResultModel.OnHandleGetDetailVehicleAlarmItem, AddressOf GetDetailVehicleAlarmItem
                AddHandler _PastEventResultModel.OnHandleValidPermissionWatchlist, AddressOf ValidPermissionWatchlist
                AddHandler _PastEventResultModel.OnHandleSearchAlarmBySearchButton, AddressOf SearchAlarmPastEventTab
                AddHandler _PastEventResultModel.OnHandleSearchAlarmByLoadMoreButton, AddressOf SearchAlarmByLoadMoreButton
                AddHandler _PastEventResultModel.OnHandleSearchAlarmByScrollChanged, AddressOf SearchAlarmByScrollChanged

                AddHandler _PastEventResultModel.PluginMenuModel.OnHandleDisplayAlertWorkspace, AddressOf DisplayAlertWorkspace
                AddHandler _PastEventResultModel.PluginMenuModel.OnHandleGetCameraPeopleWatchlist, AddressOf GetCameraPeopleWatchlist

            End If

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Returns its answer through the ByRef flag, which starts as False. It becomes True only when
    ''' some entry's Category and matching_list_id both equal the arguments exactly, and the loop
    ''' stops at the first such entry. If the list is Nothing or an exception is logged, the caller
    ''' sees False.
    ''' </summary>
    Private Sub GetFaceMatchingId(matchingId As String, category As String, ByRef isMatchingId As Boolean)
        Try
            isMatchingId = False
            If DetailFaceAlamList IsNot Nothing Then
                For Each item In DetailFaceAlamList
                    ' Both comparisons are ordinal and case-sensitive. For example, category "A"
                    ' with id "7" matches only an entry whose Category is "A" and whose
                    ' matching_list_id is "7"; "a" would not match. Entries with an empty Category
                    ' are skipped before their id is read.
                    If Not String.IsNullOrEmpty(item.Category) AndAlso item.Category.Equals(category) AndAlso item.matching_list_id.Equals(matchingId) Then
                        isMatchingId = True
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region
End Class
