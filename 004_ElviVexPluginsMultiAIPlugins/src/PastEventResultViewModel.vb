' Holds the bindable state of a past-event search result panel: result counts, load-more and
' centered search button flags, export availability, list or timeline display mode, camera and
' time-header collections, alarm results and per-column sort arrow flags. Three public methods
' only raise matching events and leave the actual search to subscribers. The search-button method
' is held back until IsLoaded is set. Setting ShowSearchButtonCenter also drives AllowShowExport
' and the OnHandleShowMenuReport event, and AllowShowExport depends on an export permission read
' once from the current user in the constructor. Most setters raise OnPropertyChanged, inherited
' from AlarmParam, so bound views refresh.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports VMS_Win_AI.LanguageManager
Imports ASM300PluginSDK
Imports ElviVex.Plugins.FaceMatching.Common
Imports Newtonsoft.Json
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Public Class PastEventResultViewModel
    Inherits AlarmParam

#Region "EventHandle"

#Region "EventHandle"
    ''' <summary>
    ''' The three search events are raised only through the methods below. OnHandleShowMenuReport is
    ''' raised only from the ShowSearchButtonCenter setter, and it carries the negation of the new
    ''' value.
    ''' </summary>
    Public Event OnHandleSearchAlarmByLoadMoreButton()
    Public Event OnHandleSearchAlarmByScrollChanged()
    Public Event OnHandleSearchAlarmBySearchButton()
    Public Event OnHandleShowMenuReport(isShow As Boolean)

    ''' <summary>
    ''' This method and SearchAlarmByScrollChanged raise their events unconditionally, unlike
    ''' SearchAlarmBySearchButton.
    ''' </summary>
    Public Sub SearchAlarmByLoadMoreButton()
        RaiseEvent OnHandleSearchAlarmByLoadMoreButton()
    End Sub

    Public Sub SearchAlarmByScrollChanged()
        RaiseEvent OnHandleSearchAlarmByScrollChanged()
    End Sub

    ''' <summary>
    ''' Does nothing until IsLoaded has been set True. Nothing in this class sets it, so until the
    ''' owner does, search-button requests are silently dropped.
    ''' </summary>
    Public Sub SearchAlarmBySearchButton()
        If IsLoaded Then
            RaiseEvent OnHandleSearchAlarmBySearchButton()
        End If
    End Sub
#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' Backing field for IsShowFaceEnable, declared apart from its property; a class-level Dim
    ''' makes it Private.
    ''' </summary>
    Dim _IsShowFaceEnable As Boolean = False

    Private _ResultCount As Integer
    Public Property ResultCount As Integer
        Get
            Return _ResultCount
        End Get
        Set(value As Integer)
            _ResultCount = value
            OnPropertyChanged("ResultCount")
        End Set
    End Property

    ''' <summary>
    ''' This setter raises no change notification, so a binding to TotalResultCount will not refresh
    ''' when it changes; the constructor starts it at 0.
    ''' </summary>
    Private _TotalResultCount As Integer
    Public Property TotalResultCount As Integer
        Get
            Return _TotalResultCount
        End Get
        Set(value As Integer)
            _TotalResultCount = value
        End Set
    End Property

    Private _IsDisplayLoadmoreButton As Boolean
    Public Property IsDisplayLoadMoreButton As Boolean
        Get
            Return _IsDisplayLoadmoreButton
        End Get
        Set(value As Boolean)
            _IsDisplayLoadmoreButton = value
            OnPropertyChanged("IsDisplayLoadMoreButton")
        End Set
    End Property

    Private _ShowSearchButtonCenter As Boolean
    Public Property ShowSearchButtonCenter As Boolean
        Get
            Return _ShowSearchButtonCenter
        End Get
        Set(value As Boolean)
            _ShowSearchButtonCenter = value
            OnPropertyChanged("ShowSearchButtonCenter")
            ' Changing the centered button also recomputes export availability and notifies the
            ' report menu. For example, True gives AllowShowExport False and
            ' OnHandleShowMenuReport(False). False gives OnHandleShowMenuReport(True), and
            ' AllowShowExport becomes equal to the user's export permission.
            AllowShowExport = value
            RaiseEvent OnHandleShowMenuReport(Not value)
        End Set
    End Property

    Private _ResultSearchContent As String
    Public Property ResultSearchContent As String
        Get
            Return _ResultSearchContent
        End Get
        Set(value As String)
            _ResultSearchContent = value
            OnPropertyChanged("ResultSearchContent")
        End Set
    End Property

    Private _AllowShowExport As Boolean
    Public Property AllowShowExport As Boolean
        Get
            Return _AllowShowExport
        End Get
        Set(value As Boolean)
            ' The incoming value is inverted and gated by permission. The stored flag is True only
            ' when False is passed and the user may export, and any True input stores False. So
            ' reading the property back does not return the value that was set.
            If value = False AndAlso _IsExportPermission = True Then
                _AllowShowExport = True
            Else
                _AllowShowExport = False
            End If

            OnPropertyChanged("AllowShowExport")
        End Set
    End Property

    Public Property IsShowFaceEnable As Boolean
        Get
            Return _IsShowFaceEnable
        End Get
        Set(value As Boolean)
            _IsShowFaceEnable = value
            OnPropertyChanged("IsShowFaceEnable")
        End Set
    End Property

    ''' <summary>
    ''' Starts Visible, while IsActiveTimeline ends Collapsed after construction.
    ''' </summary>
    Dim _IsActiveReportControl As System.Windows.Visibility = System.Windows.Visibility.Visible
    Public Property IsActiveReportControl As System.Windows.Visibility
        Get
            Return _IsActiveReportControl
        End Get
        Set(value As System.Windows.Visibility)
            _IsActiveReportControl = value
            OnPropertyChanged("IsActiveReportControl")
        End Set
    End Property

    Dim _IsActiveTimeline As Visibility
    Public Property IsActiveTimeline As Visibility
        Get
            Return _IsActiveTimeline
        End Get
        Set(value As Visibility)
            _IsActiveTimeline = value
            OnPropertyChanged("IsActiveTimeline")
        End Set
    End Property

    Private _ModeDisplayItemSelected As ModeDisplayItem
    Public Property ModeDisplayItemSelected As ModeDisplayItem
        Get
            Return _ModeDisplayItemSelected
        End Get
        Set(value As ModeDisplayItem)
            _ModeDisplayItemSelected = value
            OnPropertyChanged("ModeDisplayItemSelected")
        End Set
    End Property

    Private _ListModeDisplayItems As ObservableCollection(Of ModeDisplayItem)
    Public Property ListModeDisplayItems As ObservableCollection(Of ModeDisplayItem)
        Get
            Return _ListModeDisplayItems
        End Get
        Set(value As ObservableCollection(Of ModeDisplayItem))
            _ListModeDisplayItems = value
            OnPropertyChanged("ListModeDisplayItems")
        End Set
    End Property

    Private _ModeDisplayType As ModeDisplayType
    Public Property ModeDisplayType As ModeDisplayType
        Get
            Return _ModeDisplayType
        End Get
        Set(value As ModeDisplayType)
            _ModeDisplayType = value
            OnPropertyChanged("ModeDisplayType")
        End Set
    End Property

    Private _ListCamera As ObservableCollection(Of AICameraInfo)
    Public Property ListCamera As ObservableCollection(Of AICameraInfo)
        Get
            Return _ListCamera
        End Get
        Set(value As ObservableCollection(Of AICameraInfo))
            _ListCamera = value
            OnPropertyChanged("ListCamera")
        End Set
    End Property


    Private _ListTimeHeader As ObservableCollection(Of TimeHeader)
    Public Property ListTimeHeader As ObservableCollection(Of TimeHeader)
        Get
            Return _ListTimeHeader
        End Get
        Set(value As ObservableCollection(Of TimeHeader))
            _ListTimeHeader = value
            OnPropertyChanged("ListTimeHeader")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, the same position as the List entry the constructor selects.
    ''' </summary>
    Private _ModeDisplayIndex As Integer = 0
    Public Property ModeDisplayIndex As Integer
        Get
            Return _ModeDisplayIndex
        End Get
        Set(value As Integer)
            _ModeDisplayIndex = value
            OnPropertyChanged("ModeDisplayIndex")
        End Set
    End Property

    Private _ListAlarmModelResult As ObservableCollection(Of AlarmlModel)
    Public Property ListAlarmModelResult As ObservableCollection(Of AlarmlModel)
        Get
            Return _ListAlarmModelResult
        End Get
        Set(value As ObservableCollection(Of AlarmlModel))
            _ListAlarmModelResult = value
            OnPropertyChanged("ListAlarmModelResult")
        End Set
    End Property

    ''' <summary>
    ''' The setters of IsResultDataSuccess, IsLoaded and TotalAIAlarm raise no change notification,
    ''' like TotalResultCount.
    ''' </summary>
    Private _IsResultDataSuccess As Boolean
    Public Property IsResultDataSuccess As Boolean
        Get
            Return _IsResultDataSuccess
        End Get
        Set(value As Boolean)
            _IsResultDataSuccess = value
        End Set
    End Property

    Private _IsLoaded As Boolean = False
    Public Property IsLoaded As Boolean
        Get
            Return _IsLoaded
        End Get
        Set(value As Boolean)
            _IsLoaded = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Object and starting as a boxed Integer 0, so readers must convert it before doing
    ''' arithmetic.
    ''' </summary>
    Private _TotalAIAlarm As Object = 0
    Public Property TotalAIAlarm As Object
        Get
            Return _TotalAIAlarm
        End Get
        Set(value As Object)
            _TotalAIAlarm = value
        End Set
    End Property

    ''' <summary>
    ''' Public auto-property despite its underscore name; the constructor sets it to the event
    ''' monitor view model passed in.
    ''' </summary>
    Public Property _EventMonitorViewModel As EventMonitorViewModel
    ''' <summary>
    ''' Export permission of the user who is current at construction. Only the AllowShowExport
    ''' setter reads it, so later permission changes are not picked up.
    ''' </summary>
    Dim _IsExportPermission As Boolean

    ''' <summary>
    ''' The up/down arrow flags come in pairs for camera, event, date and similarity. All start
    ''' False and each setter notifies on its own, so setting one flag leaves its partner unchanged.
    ''' </summary>
    Private _IsOpenIconArrowUpCamera As Boolean = False
    Public Property IsOpenIconArrowUpCamera As Boolean
        Get
            Return _IsOpenIconArrowUpCamera
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowUpCamera = value
            OnPropertyChanged("IsOpenIconArrowUpCamera")
        End Set
    End Property

    Private _IsOpenIconArrowDownCamera As Boolean = False
    Public Property IsOpenIconArrowDownCamera As Boolean
        Get
            Return _IsOpenIconArrowDownCamera
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowDownCamera = value
            OnPropertyChanged("IsOpenIconArrowDownCamera")
        End Set
    End Property

    Private _IsOpenIconArrowUpEvent As Boolean = False
    Public Property IsOpenIconArrowUpEvent As Boolean
        Get
            Return _IsOpenIconArrowUpEvent
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowUpEvent = value
            OnPropertyChanged("IsOpenIconArrowUpEvent")
        End Set
    End Property

    Private _IsOpenIconArrowDownEvent As Boolean = False
    Public Property IsOpenIconArrowDownEvent As Boolean
        Get
            Return _IsOpenIconArrowDownEvent
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowDownEvent = value
            OnPropertyChanged("IsOpenIconArrowDownEvent")
        End Set
    End Property

    Private _IsOpenIconArrowUpDate As Boolean = False
    Public Property IsOpenIconArrowUpDate As Boolean
        Get
            Return _IsOpenIconArrowUpDate
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowUpDate = value
            OnPropertyChanged("IsOpenIconArrowUpDate")
        End Set
    End Property

    Private _IsOpenIconArrowDownDate As Boolean = False
    Public Property IsOpenIconArrowDownDate As Boolean
        Get
            Return _IsOpenIconArrowDownDate
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowDownDate = value
            OnPropertyChanged("IsOpenIconArrowDownDate")
        End Set
    End Property

    Private _IsOpenIconArrowUpSimilarity As Boolean = False
    Public Property IsOpenIconArrowUpSimilarity As Boolean
        Get
            Return _IsOpenIconArrowUpSimilarity
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowUpSimilarity = value
            OnPropertyChanged("IsOpenIconArrowUpSimilarity")
        End Set
    End Property

    Private _IsOpenIconArrowDownSimilarity As Boolean = False
    Public Property IsOpenIconArrowDownSimilarity As Boolean
        Get
            Return _IsOpenIconArrowDownSimilarity
        End Get
        Set(value As Boolean)
            _IsOpenIconArrowDownSimilarity = value
            OnPropertyChanged("IsOpenIconArrowDownSimilarity")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The export permission is read before anything can set ShowSearchButtonCenter or
    ''' AllowShowExport, because the AllowShowExport setter depends on it.
    ''' </summary>
    Public Sub New(eventMonitorViewModel As EventMonitorViewModel)
        ResultCount = 0
        TotalResultCount = 0

        IsActiveTimeline = Visibility.Visible

        _EventMonitorViewModel = eventMonitorViewModel

        ' Puts a new list built from the server's camera info into the inherited CameraInfoList.
        ' The argument, its CameraServerItem and the CameraInfoList must all be non-null, or
        ' construction throws.
        CameraInfoList = eventMonitorViewModel.CameraServerItem.CameraInfoList.ToList()

        _IsExportPermission = ASM300Service.GetCurrentUser().AllowExport

        'Init Mode Display Items
        If ListModeDisplayItems Is Nothing Then
            ListModeDisplayItems = New ObservableCollection(Of ModeDisplayItem)()
            ListModeDisplayItems.Add(New ModeDisplayItem With {.ModeDisplayText = $"{My.Resources.DisplayItemList}", .ModeDisplayType = Constants.ModeDisplayType.List})
            ListModeDisplayItems.Add(New ModeDisplayItem With {.ModeDisplayText = $"{My.Resources.DisplayItemTimeline}", .ModeDisplayType = Constants.ModeDisplayType.TimeLine})
            ModeDisplayItemSelected = ListModeDisplayItems(0)
        End If

        ' The timeline is made Visible earlier and Collapsed here, so a new instance ends with it
        ' hidden, matching List as the selected mode. Each assignment raises a change
        ' notification.
        IsActiveTimeline = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Clears the search summary text, which raises its change notification, before the base class
    ''' disposes its own state.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ResultSearchContent = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
