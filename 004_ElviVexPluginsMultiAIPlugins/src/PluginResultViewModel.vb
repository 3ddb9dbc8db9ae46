' Holds the bindable state of a search result panel: result groups, cameras, time headers,
' timeline thumbnails, sort and display-mode choices, zoom and export visibility. Most setters
' store the value and raise PropertyChanged so bound views refresh. Changing the selected sort
' item or display mode also raises a parameterless event, so a listener can rerun the search. The
' constructor reads the current user's export permission once and seeds the collections and
' default choices. ShowSearchButtonCenter feeds AllowShowExport, which combines it with that
' permission, and Dispose tears down the owned thumbnails, sort items and menu model.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports ElviVex.Plugins.FaceMatching.Common

Public Class PluginResultViewModel
    Implements IDisposable, INotifyPropertyChanged

#Region "Event"
    ''' <summary>
    ''' Raised from the SortItemSelected setter right after PropertyChanged, on every assignment
    ''' including Nothing, so a handler should read SortItemSelected itself and allow it to be
    ''' empty.
    ''' </summary>
    Public Event OnHandleSearchRecordingBySortItem()
    ''' <summary>
    ''' Raised from the ModeDisplayItemSelected setter after PropertyChanged, on every assignment,
    ''' with no arguments; handlers read ModeDisplayItemSelected to learn the new mode.
    ''' </summary>
    Public Event OnHandleSearchRecordingByModeDisplayItem()
#End Region


#Region "Members"
    Private _ListThumbnailResult As ObservableCollection(Of ThumbnailSearchItem)
    Private _ListCamera As ObservableCollection(Of AICameraInfo)
    Private _ListTimeHeader As ObservableCollection(Of TimeHeader)
    Private _ListFinalThumbnailResult As ObservableCollection(Of ThumbnailModel)
    Private _ResultSearchContent As String
    Private _IsLoadingSearchData As Boolean = False
    Private _ShowSearchButtonCenter As Boolean
    Private _IsDisplayLoadMoreButtonBottom As Boolean = False
    Private _ListSortItems As ObservableCollection(Of SortItem)
    Private _SortItemSelected As SortItem
    Private _ListModeDisplayItems As ObservableCollection(Of ModeDisplayItem)
    Private _ModeDisplayItemSelected As ModeDisplayItem
    ''' <summary>
    ''' Starting zoom level; the constructor leaves it at 7.
    ''' </summary>
    Private _ZoomValue As Integer = 7
    Private _IsScrollResult As Boolean = True
    ''' <summary>
    ''' Read once in the constructor and consulted by every AllowShowExport set, so the permission
    ''' is fixed for the life of this instance.
    ''' </summary>
    Private _IsExportPermission As Boolean
    Private _AllowShowExport As Boolean
    Private _TotalDataResult As Integer
    Private _GallaryWidth As Double
    Private _DetailThumbnailSelectedItem As BaseThumbnail
    Private _PluginMenuModel As PluginMenuViewModel
    Private _ZoomImage As Double
    Private _ResultCount As Integer
    Private _AIThumbnailResultCount As Integer = 0
    Private _TimelineThumbnailSelected As ThumbnailModel
#End Region

#Region "Property"
    Public Property ListThumbnailResult As ObservableCollection(Of ThumbnailSearchItem)
        Get
            Return _ListThumbnailResult
        End Get
        Set(value As ObservableCollection(Of ThumbnailSearchItem))
            _ListThumbnailResult = value
            OnPropertyChanged("ListThumbnailResult")
        End Set
    End Property

    Public Property ListCamera As ObservableCollection(Of AICameraInfo)
        Get
            Return _ListCamera
        End Get
        Set(value As ObservableCollection(Of AICameraInfo))
            _ListCamera = value
            OnPropertyChanged("ListCamera")
        End Set
    End Property

    Public Property ListTimeHeader As ObservableCollection(Of TimeHeader)
        Get
            Return _ListTimeHeader
        End Get
        Set(value As ObservableCollection(Of TimeHeader))
            _ListTimeHeader = value
            OnPropertyChanged("ListTimeHeader")
        End Set
    End Property

    Public Property ListFinalThumbnailResult As ObservableCollection(Of ThumbnailModel)
        Get
            Return _ListFinalThumbnailResult
        End Get
        Set(value As ObservableCollection(Of ThumbnailModel))
            _ListFinalThumbnailResult = value
            OnPropertyChanged("ListFinalThumbnailResult")
        End Set
    End Property

    Public Property ResultSearchContent As String
        Get
            Return _ResultSearchContent
        End Get
        Set(value As String)
            _ResultSearchContent = value
            OnPropertyChanged("ResultSearchContent")
        End Set
    End Property

    Public Property IsLoadingSearchData As Boolean
        Get
            Return _IsLoadingSearchData
        End Get
        Set(value As Boolean)
            _IsLoadingSearchData = value
            OnPropertyChanged("IsLoadingSearchData")
        End Set
    End Property

    ''' <summary>
    ''' Mirrors the value into AllowShowExport before notifying, so export visibility is recomputed
    ''' each time the centre search button is shown or hidden.
    ''' </summary>
    Public Property ShowSearchButtonCenter As Boolean
        Get
            Return _ShowSearchButtonCenter
        End Get
        Set(value As Boolean)
            _ShowSearchButtonCenter = value
            AllowShowExport = value
            OnPropertyChanged("ShowSearchButtonCenter")
        End Set
    End Property

    Public Property IsDisplayLoadMoreButtonBottom As Boolean
        Get
            Return _IsDisplayLoadMoreButtonBottom
        End Get
        Set(value As Boolean)
            _IsDisplayLoadMoreButtonBottom = value
            OnPropertyChanged("IsDisplayLoadMoreButtonBottom")
        End Set
    End Property


    Public Property ListSortItems As ObservableCollection(Of SortItem)
        Get
            Return _ListSortItems
        End Get
        Set(value As ObservableCollection(Of SortItem))
            _ListSortItems = value
            OnPropertyChanged("ListSortItems")
        End Set
    End Property

    Public Property SortItemSelected As SortItem
        Get
            Return _SortItemSelected
        End Get
        Set(value As SortItem)
            _SortItemSelected = value
            OnPropertyChanged("SortItemSelected")
            ' The setter does not compare old and new values, so assigning the same item again
            ' still raises the event and a new search.
            RaiseEvent OnHandleSearchRecordingBySortItem()
        End Set
    End Property


    Public Property ListModeDisplayItems As ObservableCollection(Of ModeDisplayItem)
        Get
            Return _ListModeDisplayItems
        End Get
        Set(value As ObservableCollection(Of ModeDisplayItem))
            _ListModeDisplayItems = value
            OnPropertyChanged("ListModeDisplayItems")
        End Set
    End Property

    Public Property ModeDisplayItemSelected As ModeDisplayItem
        Get
            Return _ModeDisplayItemSelected
        End Get
        Set(value As ModeDisplayItem)
            _ModeDisplayItemSelected = value
            OnPropertyChanged("ModeDisplayItemSelected")
            RaiseEvent OnHandleSearchRecordingByModeDisplayItem()
        End Set
    End Property

    Public Property ZoomValue As Integer
        Get
            Return _ZoomValue
        End Get
        Set(value As Integer)
            _ZoomValue = value
            OnPropertyChanged("ZoomValue")
        End Set
    End Property

    ''' <summary>
    ''' IsScrollResult and the properties from TotalDataResult to TimelineThumbnailSelected raise no
    ''' PropertyChanged, so a bound view is not told when they change.
    ''' </summary>
    Public Property IsScrollResult As Boolean
        Get
            Return _IsScrollResult
        End Get
        Set(value As Boolean)
            _IsScrollResult = value
        End Set
    End Property

    Public Property AllowShowExport As Boolean
        Get
            Return _AllowShowExport
        End Get
        Set(value As Boolean)
            ' Export is shown only when the incoming value is False and the user has export
            ' permission; for example ShowSearchButtonCenter = False with AllowExport True gives
            ' True, while a True value or no permission gives False.
            If value = False AndAlso _IsExportPermission = True Then
                _AllowShowExport = True
            Else
                _AllowShowExport = False
            End If

            OnPropertyChanged("AllowShowExport")
        End Set
    End Property

    Public Property TotalDataResult As Integer
        Get
            Return _TotalDataResult
        End Get
        Set(value As Integer)
            _TotalDataResult = value
        End Set
    End Property

    Public Property GallaryWidth As Double
        Get
            Return _GallaryWidth
        End Get
        Set(value As Double)
            _GallaryWidth = value
        End Set
    End Property

    Public Property DetailThumbnailSelectedItem As BaseThumbnail
        Get
            Return _DetailThumbnailSelectedItem
        End Get
        Set(value As BaseThumbnail)
            _DetailThumbnailSelectedItem = value
        End Set
    End Property
    Public Property PluginMenuModel As PluginMenuViewModel
        Get
            Return _PluginMenuModel
        End Get
        Set(value As PluginMenuViewModel)
            _PluginMenuModel = value
        End Set
    End Property
    Public Property ZoomImage As Double
        Get
            Return _ZoomImage
        End Get
        Set(value As Double)
            _ZoomImage = value
        End Set
    End Property
    Public Property ResultCount As Integer
        Get
            Return _ResultCount
        End Get
        Set(value As Integer)
            _ResultCount = value
        End Set
    End Property
    Public Property AIThumbnailResultCount As Integer
        Get
            Return _AIThumbnailResultCount
        End Get
        Set(value As Integer)
            _AIThumbnailResultCount = value
        End Set
    End Property
    Public Property TimelineThumbnailSelected As ThumbnailModel
        Get
            Return _TimelineThumbnailSelected
        End Get
        Set(value As ThumbnailModel)
            _TimelineThumbnailSelected = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' currentLoginUser is not read; the user comes from ASM300Service.GetCurrentUser(). Any
    ''' exception is logged and swallowed, leaving the later steps undone, so a failing permission
    ''' read leaves every collection Nothing.
    ''' </summary>
    Public Sub New(currentLoginUser As String)
        Try
            _IsExportPermission = ASM300Service.GetCurrentUser().AllowExport
            ' Fields start as Nothing on a new instance, so each of these checks creates its
            ' collection.
            If _ListThumbnailResult Is Nothing Then
                _ListThumbnailResult = New ObservableCollection(Of ThumbnailSearchItem)
            End If
            If _ListCamera Is Nothing Then
                _ListCamera = New ObservableCollection(Of AICameraInfo)
            End If
            If _ListTimeHeader Is Nothing Then
                _ListTimeHeader = New ObservableCollection(Of TimeHeader)
            End If
            If _ListFinalThumbnailResult Is Nothing Then
                _ListFinalThumbnailResult = New ObservableCollection(Of ThumbnailModel)
            End If

            If _ListSortItems Is Nothing Then
                _ListSortItems = New ObservableCollection(Of SortItem)
                ' Options are added in a fixed order with descending date first; the default at
                ' index 0 goes into the field rather than the property, so no sort event fires
                ' during construction.
                _ListSortItems.Add(New SortItem With {.SortText = String.Format("{0}", My.Resources.Resources.DescendingDateText), .SortType = Constants.SortType.Descending})
                _ListSortItems.Add(New SortItem With {.SortText = String.Format("{0}", My.Resources.Resources.AscendingDateText), .SortType = Constants.SortType.Ascending})
                _ListSortItems.Add(New SortItem With {.SortText = String.Format("{0}", My.Resources.Resources.DisplayTextSimilarity), .SortType = Constants.SortType.Similarity})
                _ListSortItems.Add(New SortItem With {.SortText = My.Resources.Resources.DisplayTextRelevanceSort, .SortType = Constants.SortType.Relevance})
                _SortItemSelected = _ListSortItems(0)
            End If

            If _ListModeDisplayItems Is Nothing Then
                _ListModeDisplayItems = New ObservableCollection(Of ModeDisplayItem)
                _ListModeDisplayItems.Add(New ModeDisplayItem With {.ModeDisplayText = String.Format("{0}", My.Resources.Resources.DisplayItemList), .ModeDisplayType = Constants.ModeDisplayType.List})
                _ListModeDisplayItems.Add(New ModeDisplayItem With {.ModeDisplayText = String.Format("{0}", My.Resources.Resources.DisplayItemTimeline), .ModeDisplayType = Constants.ModeDisplayType.TimeLine})
                ' Setting the field rather than the property keeps
                ' OnHandleSearchRecordingByModeDisplayItem from firing while the object is being
                ' built.
                _ModeDisplayItemSelected = _ListModeDisplayItems(0)
            End If

            ' Created last, so it exists only if every earlier step succeeded.
            PluginMenuModel = New PluginMenuViewModel
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares for a new search: the loading flag notifies, the two counters do not, and
    ''' collections and selections are left untouched.
    ''' </summary>
    Public Sub ResetValue()
        Me.IsLoadingSearchData = False
        Me.TotalDataResult = 0
        Me.ResultCount = 0
    End Sub

#Region "Dispose"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                If DetailThumbnailSelectedItem IsNot Nothing Then
                    DetailThumbnailSelectedItem.Dispose()
                    DetailThumbnailSelectedItem = Nothing
                End If

                If TimelineThumbnailSelected IsNot Nothing Then
                    ' Only the reference is dropped; the timeline thumbnail is not disposed here.
                    TimelineThumbnailSelected = Nothing
                End If

                If ListThumbnailResult IsNot Nothing Then

                    ' Each group disposes its own thumbnails before the collection is cleared;
                    ' assigning Nothing goes through the setter and raises PropertyChanged.
                    For Each item In ListThumbnailResult
                        item.Dispose()
                    Next
                    ListThumbnailResult.Clear()
                    ListThumbnailResult = Nothing
                End If

                If ListSortItems IsNot Nothing Then
                    For Each item In ListSortItems
                        item.Dispose()
                    Next
                    ListSortItems.Clear()
                    ListSortItems = Nothing
                End If

                ' After construction the selected sort item is one of ListSortItems and was
                ' disposed above; SortItem's _DisposedValue guard makes this second call do
                ' nothing. Setting Nothing goes through the setter, which raises
                ' OnHandleSearchRecordingBySortItem during disposal.
                If SortItemSelected IsNot Nothing Then
                    SortItemSelected.Dispose()
                    SortItemSelected = Nothing
                End If

                If PluginMenuModel IsNot Nothing Then
                    PluginMenuModel.Dispose()
                    PluginMenuModel = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so any later call finds the object already disposed
        ' and skips cleanup.
        Me._DisposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "INotifyPropertyChanged Implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Being public, it lets callers raise a change for any property name, including properties
    ''' whose setters do not notify.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region


End Class
