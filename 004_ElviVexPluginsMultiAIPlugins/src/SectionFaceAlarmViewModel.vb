' Backs the face-alarm filter section with the list of chosen filter items (FilterDataAlarmList),
' tab and display flags, and a registered-face search model (ConditionSearchModel). The
' constructor creates the search model and subscribes to its SearchResultCompleted. Each result
' then replaces the item list, sets the no-data and line flags, and re-raises the event to this
' class's own listeners. Items leave the list through RemoveFilterDataItem, the close command or
' ClearImageWatchlist. Properties with backing fields raise PropertyChanged through
' RaisePropertyChanged. Disposal disposes and detaches the search model, after which members that
' read it cannot be used.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.MultiAIPlugins.Entities
Imports ElviVex.Plugins.MultiAIPlugins.Common
Imports System.Text.RegularExpressions
Imports ElviVex.Plugins.MultiAIPlugins.Helpers
Imports System.Linq
Imports ElviVex.Plugins.FaceMatching.Common.Models
Imports ElviVex.Plugins.FaceMatching.Common.ConditionSearch
Imports ElviVex.Plugins.CommonUC.DataModel
Imports ElviVex.Plugins.Enums


Public Class SectionFaceAlarmViewModel : Implements INotifyPropertyChanged : Implements IDisposable

#Region "Private Properties"

    ''' <summary>
    ''' Set at the end of Dispose(Boolean), including the first call, so later calls skip disposal
    ''' of the search model.
    ''' </summary>
    Private _disposed As Boolean
    'private property notify change
    Private _isShowLine As Boolean
    Private _isGroupByCamera As Boolean
    ''' <summary>
    ''' Both icons start collapsed. The watchlist icon starts SemiBold and the category icon Normal.
    ''' </summary>
    Private _isVisiableIconWatchList As Visibility = Visibility.Collapsed
    Private _isVisiableIconCategory As Visibility = Visibility.Collapsed
    Private _fontWeightIconWatchList As FontWeight = FontWeights.SemiBold
    Private _fontWeightIconCategory As FontWeight = FontWeights.Normal
    Private _comboTitle As String
    Private _isVisibiliyNoData As Visibility = Visibility.Collapsed

    ''' <summary>
    ''' Backing field for IsOnFilter, which the control sets to True every time it opens the filter
    ''' popup.
    ''' </summary>
    Private _isOnFilter As Boolean
    Private _selectedFaceClientRegistered As FaceRegisteredSearchViewModel

#End Region

#Region "Constructure"
    ''' <summary>
    ''' Creates an empty filter list, the close-item command, the category sources and the search
    ''' model.
    ''' </summary>
    Public Sub New()
        Me.FilterDataAlarmList = New ObservableCollection(Of FilterDataItem)()
        Me.CommandCloseItemSelect = New DelegateCommand(AddressOf CloseItemSelectExecute, AddressOf CanCloseItemSelectExecute)

        Me.FaceAlarmCategoryTypeItemSources = Constants.GetFaceAlarmCategoryTypeItemSources()

        ' Indexes element 0, so GetFaceAlarmCategoryTypeItemSources must return at least one entry
        ' or construction throws.
        SelectedFaceAlarmCategoryTypeItem = FaceAlarmCategoryTypeItemSources(0)

        Me.ConditionSearchModel = New FaceRegisteredSearchViewModel
        ' Links search completion to OnSearchResultCompleted; this handler is what fills
        ' FilterDataAlarmList after a search.
        AddHandler Me.ConditionSearchModel.SearchResultCompleted, AddressOf OnSearchResultCompleted
    End Sub
#End Region

#Region "Delegate"

    ''' <summary>
    ''' Re-raised after every search with the error text and the result list exactly as the search
    ''' model passed them.
    ''' </summary>
    Public Delegate Sub SearchResultCompletedEventHandler(ByVal error_info As String, ByVal result_info As ObservableCollection(Of FilterDataItem))
    Public Event SearchResultCompleted As SearchResultCompletedEventHandler

    Public Delegate Sub OnHandleDetectionFaceRegisteredEventHandler(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    ''' <summary>
    ''' This event will use for turn on or turn off border filter item
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnHandleUpdateBorderBrushColor As OnHandleDetectionFaceRegisteredEventHandler

#End Region

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Swaps in a new collection rather than editing the old one, so bindings must be told through
    ''' PropertyChanged.
    ''' </summary>
    Private Sub OnSearchResultCompleted(ByVal error_info As String, ByVal result_info As ObservableCollection(Of FilterDataItem))
        ' A Nothing result becomes an empty collection, so an empty or missing result always shows
        ' the no-data text and hides the line.
        Me.FilterDataAlarmList = If(result_info, New ObservableCollection(Of FilterDataItem)())
        RaisePropertyChanged("FilterDataAlarmList")
        If Me.FilterDataAlarmList Is Nothing OrElse Me.FilterDataAlarmList.Count = 0 Then
            Me.IsVisibiliyNoData = Visibility.Visible
            IsShowLine = False
        Else
            Me.IsVisibiliyNoData = Visibility.Collapsed
            IsShowLine = True
        End If
        ' Forwards the original result_info, which can still be Nothing even though the list now
        ' holds an empty collection.
        RaiseEvent SearchResultCompleted(error_info, result_info)
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Plain auto-property: replacing the collection raises no PropertyChanged unless the caller
    ''' raises it, as OnSearchResultCompleted does.
    ''' </summary>
    Public Property FilterDataAlarmList As ObservableCollection(Of FilterDataItem)
    ''' <summary>
    ''' Stored as an Integer and compared with SectionFaceAlarmTab values by the control.
    ''' </summary>
    Public Property SelectedFaceAlarmTab As Integer

    Public ReadOnly Property DisplayTextLimit As String
        Get
            Return My.Resources.ShowLimitFilterRecordCountText
        End Get
    End Property
    ''' <summary>
    ''' Reads the limit from the search model, so it needs ConditionSearchModel to be set, which no
    ''' longer holds after Dispose.
    ''' </summary>
    Public ReadOnly Property DisplayTextLimitCount As String
        Get
            Return ConditionSearchModel.SearchLimitAlarmRowCount
        End Get
    End Property

    Public Property SelectedFaceClientRegistered As FaceRegisteredSearchViewModel
        Get
            Return _selectedFaceClientRegistered
        End Get
        Set(ByVal value As FaceRegisteredSearchViewModel)
            _selectedFaceClientRegistered = value
            RaisePropertyChanged("SelectedFaceClientRegistered")
        End Set
    End Property
    ''' <summary>
    ''' Contain list face category types to show on ui before select
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FaceAlarmCategoryTypeItemSources As List(Of FieldDisplayInfo)

    Public Property ConditionSearchModel As FaceRegisteredSearchViewModel

    Public Property SelectedFaceAlarmCategoryTypeItem As FieldDisplayInfo
    ''' <summary>
    ''' Use for view popup client face registered
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsBodyContentWatchlist As Boolean

    Public Property IsBodyContentCategoryType As Boolean

    ''' <summary>
    ''' Tab handlers set these two flags as opposites. Neither raises PropertyChanged.
    ''' </summary>
    Public Property IsDisplayFacePicture As Boolean
    Public Property IsDisplayFaceCategory As Boolean
    Public Property NoDataVisibility As Visibility
    ''' <summary>
    ''' Ensure visibility icon watchlist
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsVisiabilityIconWatchList As Visibility
        Get
            Return _isVisiableIconWatchList
        End Get
        Set(ByVal value As Visibility)
            _isVisiableIconWatchList = value
            RaisePropertyChanged("IsVisiabilityIconWatchList")
        End Set
    End Property
    ''' <summary>
    ''' Ensure visibility icon category
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsVisiabilityIconCategory As Visibility
        Get
            Return _isVisiableIconCategory
        End Get
        Set(ByVal value As Visibility)
            _isVisiableIconCategory = value
            RaisePropertyChanged("IsVisiabilityIconCategory")
        End Set
    End Property
    ''' <summary>
    ''' Ensure font weight of icon watchlist
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FontWeightIconWatchList As FontWeight
        Get
            Return _fontWeightIconWatchList
        End Get
        Set(ByVal value As FontWeight)
            _fontWeightIconWatchList = value
            RaisePropertyChanged("FontWeightIconWatchList")
        End Set
    End Property
    ''' <summary>
    ''' Ensure font weight of icon catagory
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FontWeightIconCategory As FontWeight
        Get
            Return _fontWeightIconCategory
        End Get
        Set(ByVal value As FontWeight)
            _fontWeightIconCategory = value
            RaisePropertyChanged("FontWeightIconCategory")
        End Set
    End Property
    ''' <summary>
    ''' Get or set combo title face alarm
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ComboTitle As String
        Get
            Return _comboTitle
        End Get
        Set(ByVal value As String)
            _comboTitle = value
            RaisePropertyChanged("ComboTitle")
        End Set
    End Property
    ''' <summary>
    ''' Get or set visibility no data 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsVisibiliyNoData As Visibility
        Get
            Return _isVisibiliyNoData
        End Get
        Set(ByVal value As Visibility)
            _isVisibiliyNoData = value
            RaisePropertyChanged("IsVisibiliyNoData")
        End Set
    End Property

    ''' <summary>
    ''' Ensure display line or no display line at top filter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsShowLine As Boolean
        Get
            Return _isShowLine
        End Get
        Set(ByVal value As Boolean)
            _isShowLine = value
            RaisePropertyChanged("IsShowLine")
        End Set
    End Property
    ''' <summary>
    ''' Get or set data is group by camera
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsGroupByCamera As Boolean
        Get
            Return _isGroupByCamera
        End Get
        Set(ByVal value As Boolean)
            _isGroupByCamera = value
            RaisePropertyChanged("IsGroupByCamera")
        End Set
    End Property
    ''' <summary>
    ''' Ensure data is filtering by setting property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsOnFilter As Boolean
        Get
            Return _isOnFilter
        End Get
        Set(ByVal value As Boolean)
            _isOnFilter = value
            RaisePropertyChanged("IsOnFilter")
        End Set
    End Property

#End Region

#Region "Commands"

    Public Property CommandCloseItemSelect As ICommand

#End Region

    ''' <summary>
    ''' Same as LoadFilterWhenNoSelection.
    ''' </summary>
    Public Sub ClearSelectedFaceAlarm()
        LoadFilterWhenNoSelection()
    End Sub
    ''' <summary>
    ''' Clear all image watchlist
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearImageWatchlist()
        ' Collects matches first, because removing from an ObservableCollection while enumerating
        ' it throws InvalidOperationException. Only items with IsSearchDataItem set are removed.
        Dim _removeList As New List(Of FilterDataItem)()
        For Each filterData In FilterDataAlarmList
            If filterData.IsSearchDataItem Then
                _removeList.Add(filterData)
            End If
        Next

        For Each filterData In _removeList
            FilterDataAlarmList.Remove(filterData)
        Next
        RaisePropertyChanged("FilterDataAlarmList")
    End Sub

    ''' <summary>
    ''' Get default option name (ALL Cam...) that will be loaded before user select each camera for monitoring
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetDefaultCamSelectOptionName() As String
        ' Always returns the shared constant; no per-instance state is consulted.
        Dim _defaultCamSelectOptionName As String = Constants.DEFAULT_FILTER_SEARCH_RESULT_NAME

        Return _defaultCamSelectOptionName
    End Function

    ''' <summary>
    ''' Empties the existing collection in place, so bindings see removal notifications. The no-data
    ''' visibility is left as it was.
    ''' </summary>
    Public Sub LoadFilterWhenNoSelection()
        Me.FilterDataAlarmList.Clear()
        IsShowLine = False
    End Sub
    ''' <summary>
    ''' Remove deleted filter item when customer click delelte button for each filter item in list
    ''' </summary>
    ''' <param name="filterSelectDeleted"></param>
    ''' <remarks></remarks>
    Public Sub RemoveFilterDataItem(ByVal filterSelectDeleted As FilterDataItem)
        ' A Nothing item, a Nothing list or an item not in the list is skipped without error.
        If filterSelectDeleted IsNot Nothing Then
            If FilterDataAlarmList IsNot Nothing Then
                If FilterDataAlarmList.Contains(filterSelectDeleted) Then
                    FilterDataAlarmList.Remove(filterSelectDeleted)
                End If
            End If
        End If

        ' Always refreshes the command's CanExecute state, whether or not anything was removed.
        CommandCloseItemSelect.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Raise the border event with True on opening and False on closing, always for the FaceSearch
    ''' item type.
    ''' </summary>
    Public Sub OpenPopupDetectionFaceRegistered()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.FaceSearch)
    End Sub
    ''' <summary>
    ''' This method will use when face popup is closing
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClosePopupDetectionFaceRegistered()
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.FaceSearch)
    End Sub

    ''' <summary>
    ''' Hands cancellation to the search model. The control calls this when the mouse leaves the
    ''' popup.
    ''' </summary>
    Public Sub CancelProcessingSearch()
        Me.ConditionSearchModel.CancelProcessingSearch()
    End Sub

    Private Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The command parameter must be a FilterDataItem or Nothing; any other type makes the cast
    ''' throw InvalidCastException.
    ''' </summary>
    Private Sub CloseItemSelectExecute(ByVal obj As Object)
        Me.RemoveFilterDataItem(CType(obj, FilterDataItem))
    End Sub

    ''' <summary>
    ''' The close command is always enabled.
    ''' </summary>
    Private Function CanCloseItemSelectExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

#Region "IDisposable"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ' Disposes the search model and clears the reference; members that read
                ' ConditionSearchModel afterwards will fail.
                If Me.ConditionSearchModel IsNot Nothing Then
                    Me.ConditionSearchModel.Dispose()
                    Me.ConditionSearchModel = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so any later call skips disposal of the search model.
        Me._disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
