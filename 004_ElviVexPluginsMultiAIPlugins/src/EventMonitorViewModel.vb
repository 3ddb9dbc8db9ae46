' Holds the state of a view model for an event monitor with a live tab and a past tab.
' Change-notifying properties expose per-category alarm filter models, result models, loading
' flags and popup message state to a WPF view, and events let the view model call back into that
' view. Shared threads and cancellation sources, concurrent dictionaries and local caches support
' background searches that run beside the UI thread. Assigning SelectedTab raises its notification
' and then calls SwitchEventControlSelectedTab, so a tab change from the view also drives the
' tab-switching logic.
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.FaceMatching.Common.Services.CameraService
Imports ElviVex.Plugins.FaceMatching.Common.Services.MMCService.Types
Imports ElviVex.Plugins.FaceMatching.Common.Services.SearchService
Imports ElviVex.Plugins.FaceMatching.Common.Services.SearchService.Types
Imports ElviVex.Plugins.MultiAIPlugins.SectionFaceEvent
Imports ElviVex.Plugins.MultiAIPlugins.Commons
Imports ElviVex.Plugins.MultiAIPlugins.PastEventSearchLayout

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

#Region "Event"
    'Event to Excute AlarmItem export video 
    Public Event OnHandleExportVideoClip As OnHandleExportVideoClipEventHandler
    ''' <summary>
    ''' These events are how the view model asks the hosting view to resize, scroll, repaint borders
    ''' or hand back its current data. A RaiseEvent with no subscriber does nothing in Visual Basic,
    ''' so these requests are lost if the view has not attached its handlers yet.
    ''' </summary>
    Public Event OnHandleEventMonitorSizeChanged As OnHandleEventMonitorSizeChangedEventHandler
    Public Event OnHandleScrollToTop As OnHandleScrollToTopEventHandler
    Public Event OnHandleRefreshBorderBrushColor As OnHandleRefreshBorderBrushColorEventHandler
    Public Event OnHandleGetCurrentViewData As OnHandleGetCurrentViewDataEventHandler
    Public Event OnHandleFilterItemSizeChanged As OnHandleFilterItemSizeChangedEventHandler
#End Region
    ''' <summary>
    ''' Declared Shared, so every instance of this class reads and replaces the same cancellation
    ''' source for the past-event tab. Cancelling it from one instance affects work started by any
    ''' other instance that uses it.
    ''' </summary>
    Public Shared _CancelTokenPastEventTab As CancellationTokenSource
    ''' <summary>
    ''' Shared thread reference for the past-event alarm search, common to all instances like the
    ''' token above. Replacing it only overwrites the reference and does not stop a thread that is
    ''' already running.
    ''' </summary>
    Public Shared _SearchPastAlarmItemThread As Thread
    ''' <summary>
    ''' Plain Boolean state for the past-event search. WPF binds to properties and not to fields, so
    ''' the view cannot observe these flags directly.
    ''' </summary>
    Private _IsSearchButtonClicked As Boolean
    Private _IsGettingAlarmPastEvent As Boolean
    Private _IsPastEventThreadRunning As Boolean
    ''' <summary>
    ''' A ConcurrentDictionary lets several worker threads add or update entries without an outer
    ''' lock. Each StringBuilder value is still an ordinary object, so appending to one entry from
    ''' two threads at once is not coordinated by the dictionary.
    ''' </summary>
    Private _LogMultiThreadGetThumbnailPastEvent As ConcurrentDictionary(Of String, StringBuilder)
    ''' <summary>
    ''' String-keyed map of alarm item view models for the past-event work, concurrent so that
    ''' background threads can insert entries as they finish.
    ''' </summary>
    Private _LocalAlarmPastEventThread As ConcurrentDictionary(Of String, AlarmItemViewModel)
    ''' <summary>
    ''' Groups of alarm item view models stored as a list of lists. Unlike the concurrent
    ''' dictionaries, a plain List gives no synchronization of its own, so any code that shares it
    ''' between threads has to coordinate access itself.
    ''' </summary>
    Private _LocalCachePastAlarmModels As List(Of List(Of AlarmItemViewModel))
    Private _IsServerConnected As Boolean
    ''' <summary>
    ''' Shared cancellation source for the live-event tab. It is separate from the past-event
    ''' source, so cancelling one tab's work leaves the other's token untouched.
    ''' </summary>
    Public Shared _CancelTokenLiveEventTab As CancellationTokenSource
    ''' <summary>
    ''' Live-tab counterparts of the past-tab concurrent dictionaries, so the two tabs keep their
    ''' thread results and text in separate maps.
    ''' </summary>
    Private _LogMultiThreadGetThumbnailLiveEvent As ConcurrentDictionary(Of String, StringBuilder)
    Private _LocalAlarmItemLiveEventThread As ConcurrentDictionary(Of String, AlarmItemViewModel)
    Private _IsGettingAlarmItemLiveEvent As Boolean

    ''' <summary>
    ''' Shared reference to the thread that searches the latest alarms, common to every instance of
    ''' this class.
    ''' </summary>
    Public Shared _SearchLatestAlarmThread As Thread
    ''' <summary>
    ''' Holds Nothing until something assigns a session ID.
    ''' </summary>
    Private _SearchSessionID As String
    ''' <summary>
    ''' A DispatcherTimer raises Tick on the dispatcher thread it was created on, so its handler can
    ''' touch bound properties without marshalling, but a long handler blocks the UI.
    ''' </summary>
    Private _AlertWorkspaceTimer As DispatcherTimer

    ''' <summary>
    ''' One field per alarm category for the live tab, kept apart from the LiveEventFilter
    ''' properties further down, which hold models of the same types.
    ''' </summary>
    Private _CameraLiveModelApplied As CameraSearchViewModel
    Private _FaceLiveModelApplied As SectionFaceAlarmViewModel
    Private _PeopleLiveModelAppied As SectionPeopleAlarmViewModel
    Private _AIVMDLiveModelApplied As SectionAIVMDAlarmViewModel
    Private _SoundLiveModelApplied As SectionSoundAlarmViewModel
    Private _OccupancyLiveModelApplied As SectionOccupancyAlarmViewModel
    Private _OtherLiveModelApplied As SectionOtherAlarmViewModel
    Private _VehicleLiveModelApplied As SectionVehicleAlarmViewModel
    Private _AnomalyLiveModelApplied As SectionAnomalyAlarmViewModel

    ''' <summary>
    ''' Unlike most properties in this class, these setters raise no PropertyChanged, so assigning
    ''' them does not refresh any binding. Code that reads them gets whatever reference was last
    ''' stored.
    ''' </summary>
    Public Property CameraLiveModelApplied As CameraSearchViewModel
        Get
            Return _CameraLiveModelApplied
        End Get
        Set(value As CameraSearchViewModel)
            _CameraLiveModelApplied = value
        End Set
    End Property

    Public Property FaceLiveModelApplied As SectionFaceAlarmViewModel
        Get
            Return _FaceLiveModelApplied
        End Get
        Set(value As SectionFaceAlarmViewModel)
            _FaceLiveModelApplied = value
        End Set
    End Property

    ''' <summary>
    ''' The property name is spelled PeopleLiveModelAppied, which matches its backing field. Code
    ''' and bindings must use that exact spelling.
    ''' </summary>
    Public Property PeopleLiveModelAppied As SectionPeopleAlarmViewModel
        Get
            Return _PeopleLiveModelAppied
        End Get
        Set(value As SectionPeopleAlarmViewModel)
            _PeopleLiveModelAppied = value
        End Set
    End Property

    Public Property AIVMDLiveModelApplied As SectionAIVMDAlarmViewModel
        Get
            Return _AIVMDLiveModelApplied
        End Get
        Set(value As SectionAIVMDAlarmViewModel)
            _AIVMDLiveModelApplied = value
        End Set
    End Property

    Public Property SoundLiveModelApplied As SectionSoundAlarmViewModel
        Get
            Return _SoundLiveModelApplied
        End Get
        Set(value As SectionSoundAlarmViewModel)
            _SoundLiveModelApplied = value
        End Set
    End Property

    Public Property OccupancyLiveModelApplied As SectionOccupancyAlarmViewModel
        Get
            Return _OccupancyLiveModelApplied
        End Get
        Set(value As SectionOccupancyAlarmViewModel)
            _OccupancyLiveModelApplied = value
        End Set
    End Property

    Public Property OtherLiveModelApplied As SectionOtherAlarmViewModel
        Get
            Return _OtherLiveModelApplied
        End Get
        Set(value As SectionOtherAlarmViewModel)
            _OtherLiveModelApplied = value
        End Set
    End Property

    Public Property VehicleLiveModelApplied As SectionVehicleAlarmViewModel
        Get
            Return _VehicleLiveModelApplied
        End Get
        Set(value As SectionVehicleAlarmViewModel)
            _VehicleLiveModelApplied = value
        End Set
    End Property

    Public Property AnomalyLiveModelApplied As SectionAnomalyAlarmViewModel
        Get
            Return _AnomalyLiveModelApplied
        End Get
        Set(value As SectionAnomalyAlarmViewModel)
            _AnomalyLiveModelApplied = value
        End Set
    End Property

    ''' <summary>
    ''' Face response items stored without change notification. It starts as Nothing until assigned,
    ''' so readers should expect a null list.
    ''' </summary>
    Private _DetailFaceAlamList As List(Of SectionFaceGetResponseItem)
    Public Property DetailFaceAlamList As List(Of SectionFaceGetResponseItem)
        Get
            Return _DetailFaceAlamList
        End Get
        Set(value As List(Of SectionFaceGetResponseItem))
            _DetailFaceAlamList = value
        End Set
    End Property

    ''' <summary>
    ''' List of filter types for the event monitor. It is Nothing until assigned, because no
    ''' initializer is shown.
    ''' </summary>
    Private _FilterStatusByType As List(Of Constants.FilterTypeInEventMonitor)

    Private _ShowMultiServerLiveAlarm As Boolean
    ''' <summary>
    ''' A single alarm model and a single alarm item view model held at class level, beside the
    ''' per-category collections.
    ''' </summary>
    Private _AlarmModel As AlarmlModel
    Private _AlarmItemViewModel As AlarmItemViewModel
    ''' <summary>
    ''' Notifies under the literal name "IsLockedTab". A rename must change the property name and
    ''' this string together, or bound controls stop updating.
    ''' </summary>
    Public Property IsLockedTab As Boolean
        Get
            Return _IsLockedTab
        End Get
        Set(value As Boolean)
            _IsLockedTab = value
            OnPropertyChanged("IsLockedTab")
        End Set
    End Property

    Private _CameraServerItemLiveModel As CameraSearchViewModel
    ''' <summary>
    ''' Replacing the camera model raises PropertyChanged for the whole object. Changes to members
    ''' inside the object rely on that object's own notifications.
    ''' </summary>
    Public Property CameraServerItemLiveModel() As CameraSearchViewModel
        Get
            Return _CameraServerItemLiveModel
        End Get
        Set(ByVal value As CameraSearchViewModel)
            _CameraServerItemLiveModel = value
            OnPropertyChanged("CameraServerItemLiveModel")
        End Set
    End Property

    ''' <summary>
    ''' The notification string repeats the property's own spelling
    ''' "FilterHeaderLiveEventBorderThickess". Bindings in XAML must use the same spelling, or they
    ''' never receive updates.
    ''' </summary>
    Public Property FilterHeaderLiveEventBorderThickess() As Constants.FilterBorderThicknessStyle
        Get
            Return _FilterHeaderLiveEventBorderThickness
        End Get
        Set(ByVal value As Constants.FilterBorderThicknessStyle)
            _FilterHeaderLiveEventBorderThickness = value
            OnPropertyChanged("FilterHeaderLiveEventBorderThickess")
        End Set
    End Property

    ''' <summary>
    ''' Same rule as above. The bound name is "SearchtimePastEventBorderthickness", with its exact
    ''' casing.
    ''' </summary>
    Public Property SearchtimePastEventBorderthickness() As Constants.FilterBorderThicknessStyle
        Get
            Return _SearchtimePastEventBorderthickness
        End Get
        Set(ByVal value As Constants.FilterBorderThicknessStyle)
            _SearchtimePastEventBorderthickness = value
            OnPropertyChanged("SearchtimePastEventBorderthickness")
        End Set
    End Property

    Private _IsLoadingDataPastEventTab As Boolean
    Private _IsLoadingDataLiveEventTab As Boolean

    ''' <summary>
    ''' Separate loading flags per tab let one tab show progress while the other stays idle. Each
    ''' setter notifies so the view can show or hide its indicator.
    ''' </summary>
    Public Property IsLoadingDataPastEventTab() As Boolean
        Get
            Return _IsLoadingDataPastEventTab
        End Get
        Set(ByVal value As Boolean)
            _IsLoadingDataPastEventTab = value
            OnPropertyChanged("IsLoadingDataPastEventTab")
        End Set
    End Property

    Public Property IsLoadingDataLiveEventTab() As Boolean
        Get
            Return _IsLoadingDataLiveEventTab
        End Get
        Set(ByVal value As Boolean)
            _IsLoadingDataLiveEventTab = value
            OnPropertyChanged("IsLoadingDataLiveEventTab")
        End Set
    End Property

    Private _SelectedTab As Integer
    ''' <summary>
    ''' The setter has no equality check, so assigning the current value again still raises
    ''' PropertyChanged and calls SwitchEventControlSelectedTab a second time.
    ''' </summary>
    Public Property SelectedTab As Integer
        Get
            Return _SelectedTab
        End Get
        Set(value As Integer)
            _SelectedTab = value
            ' Notification fires before the switch logic runs, so a handler reacting to
            ' SelectedTab sees the new index while the tab-switching work has not yet happened.
            OnPropertyChanged("SelectedTab")
            'switch selected tab live event or past event
            SwitchEventControlSelectedTab(_SelectedTab)
        End Set
    End Property

    Private _IsLiveEventOpen As Boolean
    ''' <summary>
    ''' Open state of the live tab, notified so the view can show or hide that panel. It is tracked
    ''' independently of IsPastEventOpen, and nothing here keeps the two flags exclusive.
    ''' </summary>
    Public Property IsLiveEventOpen As Boolean
        Get
            Return _IsLiveEventOpen
        End Get
        Set(value As Boolean)
            _IsLiveEventOpen = value
            OnPropertyChanged("IsLiveEventOpen")
        End Set
    End Property

    Private _IsPastEventOpen As Boolean
    Public Property IsPastEventOpen As Boolean
        Get
            Return _IsPastEventOpen
        End Get
        Set(value As Boolean)
            _IsPastEventOpen = value
            OnPropertyChanged("IsPastEventOpen")
        End Set
    End Property

    Private _LiveEventResultModel As LiveEventResultViewModel
    ''' <summary>
    ''' Result model for the live tab. Assigning a new instance notifies the view, which then
    ''' rebinds to the replacement object.
    ''' </summary>
    Public Property LiveEventResultModel As LiveEventResultViewModel
        Get
            Return _LiveEventResultModel
        End Get
        Set(value As LiveEventResultViewModel)
            _LiveEventResultModel = value
            OnPropertyChanged("LiveEventResultModel")
        End Set
    End Property

    Private _PastEventResultModel As PastEventResultViewModel
    ''' <summary>
    ''' Past-tab result model, with the same whole-object replacement rule as the live one.
    ''' </summary>
    Public Property PastEventResultModel As PastEventResultViewModel
        Get
            Return _PastEventResultModel
        End Get
        Set(value As PastEventResultViewModel)
            _PastEventResultModel = value
            OnPropertyChanged("PastEventResultModel")
        End Set
    End Property

    Private _PastEventFilterSearchModel As PastEventFilterSearchViewModel
    ''' <summary>
    ''' Filter model for past-event searches, exposed with notification so the view rebinds when the
    ''' model is swapped.
    ''' </summary>
    Public Property PastEventFilterSearchModel As PastEventFilterSearchViewModel
        Get
            Return _PastEventFilterSearchModel
        End Get
        Set(value As PastEventFilterSearchViewModel)
            _PastEventFilterSearchModel = value
            OnPropertyChanged("PastEventFilterSearchModel")
        End Set
    End Property

    Private _IsFilterDataApplyChanged As Boolean
    ''' <summary>
    ''' Two distinct change flags, one for applying filters and one for searching, so the view can
    ''' react to each separately. Both raise notification on every assignment, even when the value
    ''' is unchanged.
    ''' </summary>
    Public Property IsFilterDataApplyChanged As Boolean
        Get
            Return _IsFilterDataApplyChanged
        End Get
        Set(value As Boolean)
            _IsFilterDataApplyChanged = value
            OnPropertyChanged("IsFilterDataApplyChanged")
        End Set
    End Property

    Private _IsFilterDataSearchChanged As Boolean
    Public Property IsFilterDataSearchChanged As Boolean
        Get
            Return _IsFilterDataSearchChanged
        End Get
        Set(value As Boolean)
            _IsFilterDataSearchChanged = value
            OnPropertyChanged("IsFilterDataSearchChanged")
        End Set
    End Property

    Private _IsAlertSuccessfully As Boolean
    ''' <summary>
    ''' Success state for an alert. Together with TextMessage and IsShowPopupMessage below, it backs
    ''' a popup whose text and visibility are set as separate properties.
    ''' </summary>
    Public Property IsAlertSuccessfully As Boolean
        Get
            Return _IsAlertSuccessfully
        End Get
        Set(value As Boolean)
            _IsAlertSuccessfully = value
            OnPropertyChanged("IsAlertSuccessfully")
        End Set
    End Property

    Private _TextMessage As String
    ''' <summary>
    ''' Set TextMessage before IsShowPopupMessage becomes True, so the popup shows the new text
    ''' rather than the previous one when it appears.
    ''' </summary>
    Public Property TextMessage As String
        Get
            Return _TextMessage
        End Get
        Set(value As String)
            _TextMessage = value
            OnPropertyChanged("TextMessage")
        End Set
    End Property

    Private _IsShowPopupMessage As Boolean
    Public Property IsShowPopupMessage As Boolean
        Get
            Return _IsShowPopupMessage
        End Get
        Set(value As Boolean)
            _IsShowPopupMessage = value
            OnPropertyChanged("IsShowPopupMessage")
        End Set
    End Property

    ''' <summary>
    ''' Controls whether a multi-server selection is shown, and notifies the view on each set.
    ''' </summary>
    Public Property IsShowMultiServerSelect As Boolean
        Get
            Return _IsShowMultiServerSelect
        End Get
        Set(value As Boolean)
            _IsShowMultiServerSelect = value
            OnPropertyChanged("IsShowMultiServerSelect")
        End Set
    End Property

    'Cancel Query if user click on new Tab
    Private _IsCancelRequestSearch As Boolean
    ''' <summary>
    ''' The setter raises no PropertyChanged, so this acts as a flag for code to read. Bindings are
    ''' not refreshed when it changes.
    ''' </summary>
    Public Property IsCancelRequestSearch As Boolean
        Get
            Return _IsCancelRequestSearch
        End Get
        Set(value As Boolean)
            _IsCancelRequestSearch = value
        End Set
    End Property

    Private _IsInitializeModel As Boolean
    ''' <summary>
    ''' Stored without notification, like IsCancelRequestSearch, so only code that reads it directly
    ''' sees changes.
    ''' </summary>
    Public Property IsInitializeModel As Boolean
        Get
            Return _IsInitializeModel
        End Get
        Set(value As Boolean)
            _IsInitializeModel = value
        End Set
    End Property

    ''' <summary>
    ''' Win32 call from kernel32 that sets the minimum and maximum working set size of the process
    ''' whose handle is passed. The sizes are IntPtr so they match pointer width in both 32-bit and
    ''' 64-bit processes. It returns nonzero on success and zero on failure.
    ''' </summary>
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Integer

#Region "LiveEventFilter"

    ''' <summary>
    ''' Filter models for the live tab, one per alarm category. Each setter notifies, so swapping a
    ''' category's model rebinds that section of the view.
    ''' </summary>
    Private _FaceLiveEventModel As SectionFaceAlarmViewModel
    Public Property FaceLiveEventModel As SectionFaceAlarmViewModel
        Get
            Return _FaceLiveEventModel
        End Get
        Set(value As SectionFaceAlarmViewModel)
            _FaceLiveEventModel = value
            OnPropertyChanged("FaceLiveEventModel")
        End Set
    End Property

    Private _PeopleLiveEventModel As SectionPeopleAlarmViewModel
    Public Property PeopleLiveEventModel As SectionPeopleAlarmViewModel
        Get
            Return _PeopleLiveEventModel
        End Get
        Set(value As SectionPeopleAlarmViewModel)
            _PeopleLiveEventModel = value
            OnPropertyChanged("PeopleLiveEventModel")
        End Set
    End Property

    Private _AIVMDLiveEventModel As SectionAIVMDAlarmViewModel
    Public Property AIVMDLiveEventModel As SectionAIVMDAlarmViewModel
        Get
            Return _AIVMDLiveEventModel
        End Get
        Set(value As SectionAIVMDAlarmViewModel)
            _AIVMDLiveEventModel = value
            OnPropertyChanged("AIVMDLiveEventModel")
        End Set
    End Property

    Private _SoundLiveEventModel As SectionSoundAlarmViewModel
    Public Property SoundLiveEventModel As SectionSoundAlarmViewModel
        Get
            Return _SoundLiveEventModel
        End Get
        Set(value As SectionSoundAlarmViewModel)
            _SoundLiveEventModel = value
            OnPropertyChanged("SoundLiveEventModel")
        End Set
    End Property

    Private _OtherLiveEventModel As SectionOtherAlarmViewModel
    Public Property OtherLiveEventModel As SectionOtherAlarmViewModel
        Get
            Return _OtherLiveEventModel
        End Get
        Set(value As SectionOtherAlarmViewModel)
            _OtherLiveEventModel = value
            OnPropertyChanged("OtherLiveEventModel")
        End Set
    End Property

    Private _OccupancyLiveEventModel As SectionOccupancyAlarmViewModel
    Public Property OccupancyLiveEventModel As SectionOccupancyAlarmViewModel
        Get
            Return _OccupancyLiveEventModel
        End Get
        Set(value As SectionOccupancyAlarmViewModel)
            _OccupancyLiveEventModel = value
            OnPropertyChanged("OccupancyLiveEventModel")
        End Set
    End Property

    Private _VehicleLiveEventModel As SectionVehicleAlarmViewModel
    Public Property VehicleLiveEventModel As SectionVehicleAlarmViewModel
        Get
            Return _VehicleLiveEventModel
        End Get
        Set(value As SectionVehicleAlarmViewModel)
            _VehicleLiveEventModel = value
            OnPropertyChanged("VehicleLiveEventModel")
        End Set
    End Property

    Private _AnomalyLiveEventModel As SectionAnomalyAlarmViewModel
    Public Property AnomalyLiveEventModel As SectionAnomalyAlarmViewModel
        Get
            Return _AnomalyLiveEventModel
        End Get
        Set(value As SectionAnomalyAlarmViewModel)
            _AnomalyLiveEventModel = value
            OnPropertyChanged("AnomalyLiveEventModel")
        End Set
    End Property
#End Region

#Region "PastEventFilter"

    ''' <summary>
    ''' Time range model for past-event searches. Notification fires on replacement of the model,
    ''' not on edits inside it.
    ''' </summary>
    Private _SearchTimePastEventModel As DateTimeViewModel
    Public Property SearchTimePastEventModel As DateTimeViewModel
        Get
            Return _SearchTimePastEventModel
        End Get
        Set(value As DateTimeViewModel)
            _SearchTimePastEventModel = value
            OnPropertyChanged("SearchTimePastEventModel")
        End Set
    End Property

    Private _FacePastEventModel As SectionFaceAlarmViewModel
    Public Property FacePastEventModel As SectionFaceAlarmViewModel
        Get
            Return _FacePastEventModel
        End Get
        Set(value As SectionFaceAlarmViewModel)
            _FacePastEventModel = value
            OnPropertyChanged("FacePastEventModel")
        End Set
    End Property

    Private _PeolePastEventModel As SectionPeopleAlarmViewModel
    ''' <summary>
    ''' The public name PeoplePastEventModel differs from its backing field _PeolePastEventModel.
    ''' The notification string uses the public name, which is the one bindings must reference.
    ''' </summary>
    Public Property PeoplePastEventModel As SectionPeopleAlarmViewModel
        Get
            Return _PeolePastEventModel
        End Get
        Set(value As SectionPeopleAlarmViewModel)
            _PeolePastEventModel = value
            OnPropertyChanged("PeoplePastEventModel")
        End Set
    End Property

    Private _VehiclePastEventModel As SectionVehicleAlarmViewModel
    Public Property VehiclePastEventModel As SectionVehicleAlarmViewModel
        Get
            Return _VehiclePastEventModel
        End Get
        Set(value As SectionVehicleAlarmViewModel)
            _VehiclePastEventModel = value
            OnPropertyChanged("VehiclePastEventModel")
        End Set
    End Property

    Private _AIVMDPastEventModel As SectionAIVMDAlarmViewModel
    Public Property AIVMDPastEventModel As SectionAIVMDAlarmViewModel
        Get
            Return _AIVMDPastEventModel
        End Get
        Set(value As SectionAIVMDAlarmViewModel)
            _AIVMDPastEventModel = value
            OnPropertyChanged("AIVMDPastEventModel")
        End Set
    End Property

    Private _SoundPastEventModel As SectionSoundAlarmViewModel
    Public Property SoundPastEventModel As SectionSoundAlarmViewModel
        Get
            Return _SoundPastEventModel
        End Get
        Set(value As SectionSoundAlarmViewModel)
            _SoundPastEventModel = value
            OnPropertyChanged("SoundPastEventModel")
        End Set
    End Property

    Private _OtherPastEventModel As SectionOtherAlarmViewModel
    Public Property OtherPastEventModel As SectionOtherAlarmViewModel
        Get
            Return _OtherPastEventModel
        End Get
        Set(value As SectionOtherAlarmViewModel)
            _OtherPastEventModel = value
            OnPropertyChanged("OtherPastEventModel")
        End Set
    End Property

    Private _OccupancyPastEventModel As SectionOccupancyAlarmViewModel
    Public Property OccupancyPastEventModel As SectionOccupancyAlarmViewModel
        Get
            Return _OccupancyPastEventModel
        End Get
        Set(value As SectionOccupancyAlarmViewModel)
            _OccupancyPastEventModel = value
            OnPropertyChanged("OccupancyPastEventModel")
        End Set
    End Property

    Private _AnomalyPastEventModel As SectionAnomalyAlarmViewModel
    Public Property AnomalyPastEventModel As SectionAnomalyAlarmViewModel
        Get
            Return _AnomalyPastEventModel
        End Get
        Set(value As SectionAnomalyAlarmViewModel)
            _AnomalyPastEventModel = value
            OnPropertyChanged("AnomalyPastEventModel")
        End Set
    End Property

    Private _IsShowPeolePastEventSearch As Boolean
    ''' <summary>
    ''' The property name is spelled IsShowPeolePastEventSearch, and the notification uses the same
    ''' spelling, so bindings must match it exactly.
    ''' </summary>
    Public Property IsShowPeolePastEventSearch As Boolean
        Get
            Return _IsShowPeolePastEventSearch
        End Get
        Set(value As Boolean)
            _IsShowPeolePastEventSearch = value
            OnPropertyChanged("IsShowPeolePastEventSearch")
        End Set
    End Property

    Private _IsShowFacePastEventSearch As Boolean
    ''' <summary>
    ''' Visibility flags for each category's past-event search section. Each one notifies
    ''' independently, so sections appear and disappear one at a time as the flags are set.
    ''' </summary>
    Public Property IsShowFacePastEventSearch As Boolean
        Get
            Return _IsShowFacePastEventSearch
        End Get
        Set(value As Boolean)
            _IsShowFacePastEventSearch = value
            OnPropertyChanged("IsShowFacePastEventSearch")
        End Set
    End Property

    Private _IsShowAIVMDPastEventSearch As Boolean
    Public Property IsShowAIVMDPastEventSearch As Boolean
        Get
            Return _IsShowAIVMDPastEventSearch
        End Get
        Set(value As Boolean)
            _IsShowAIVMDPastEventSearch = value
            OnPropertyChanged("IsShowAIVMDPastEventSearch")
        End Set
    End Property

    Private _IsShowSoundPastEventSearch As Boolean
    Public Property IsShowSoundPastEventSearch As Boolean
        Get
            Return _IsShowSoundPastEventSearch
        End Get
        Set(value As Boolean)
            _IsShowSoundPastEventSearch = value
            OnPropertyChanged("IsShowSoundPastEventSearch")
        End Set
    End Property

    ''' <summary>
    ''' Visibility flags for the occupancy, vehicle and anomaly sections, held as fields with no
    ''' accessor. They start False.
    ''' </summary>
    Private _IsShowOccupancyPastEventSearch As Boolean
    Private _IsShowVehiclePastEventSearch As Boolean
    Private _IsShowAnomalyPastEventSearch As Boolean

    ''' <summary>
    ''' A Boolean field starts False, so the search button state begins disabled until something
    ''' sets it.
    ''' </summary>
    Private _IsEnableSearchButton As Boolean

    ''' <summary>
    ''' Separate flags for the live and past tabs. Both default to False.
    ''' </summary>
    Private _IsShowLastestLiveEventSelect As Boolean
    Private _IsShowLastestPastEventSelect As Boolean

    ''' <summary>
    ''' Thickness is a WPF structure, so each of these margin fields starts as zero on all four
    ''' sides until assigned. Copying one copies its values rather than sharing it.
    ''' </summary>
    Private _SectionFaceEventLiveMargin As Thickness
    Private _SectionPeopleEventLiveMargin As Thickness
    Private _SectionVIVMDEventLiveMargin As Thickness
    Private _SectionSoundEventLiveMargin As Thickness
    Private _SectionOtherEventLiveMargin As Thickness
    Private _ScrollViewerMargin As Thickness
    Private _OccupancyDetectionMargin As Thickness
    Private _SectionVehicleEventLiveMargin As Thickness
    Private _SectionAnomalyEventLiveMargin As Thickness

#End Region

End Class
