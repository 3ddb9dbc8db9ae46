' Offers two fixed glasses choices, sunglasses or none, and converts the current selection into
' filter entries for the base feature parameter. The constructor subscribes this object to three
' selection events on each item. A summary change rebuilds FilterDataItemList and hands it to
' DataItemSelectionChanged. A watchlist change stores the first selected value in ItemChanged and
' then defers to the base. Dispose unhooks and disposes the items, then disposes and drops the
' filter entries as well.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Windows

Public Class GlassesParam
    Inherits FeatureParam
#Region "Parameter Common"
    ''' <summary>
    ''' Holds exactly two items, sunglasses then no glasses, each created unselected.
    ''' </summary>
    Private _GlassesList As ObservableCollection(Of GlassesItem)
    <JsonIgnore()>
    Public Property GlassesList As ObservableCollection(Of GlassesItem)
        Get
            Return _GlassesList
        End Get
        Set(ByVal value As ObservableCollection(Of GlassesItem))
            _GlassesList = value
            OnPropertyChanged("GlassesList")
        End Set
    End Property
    Private _FilterDataItemList As List(Of FilterDataItem)
    Public Property FilterDataItemList() As List(Of FilterDataItem)
        Get
            Return _FilterDataItemList
        End Get
        Set(ByVal value As List(Of FilterDataItem))
            _FilterDataItemList = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Me.Similarity = 1
        If _GlassesList Is Nothing Then
            ' The literal ValueRequest strings "yes" and "none" are copied unchanged into
            ' ValueText when filter entries are built.
            _GlassesList = New ObservableCollection(Of GlassesItem)({New GlassesItem With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextSungGlasses, .ValueRequest = "yes"},
                                                                     New GlassesItem With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextNoGlasses, .ValueRequest = "none"}})
        End If

        ' Each item raises its events into this instance. RemoveHandlerGlassesParam undoes these
        ' same three subscriptions.
        For Each item In _GlassesList
            AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
            AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
            AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
        Next

        If _FilterDataItemList Is Nothing Then
            _FilterDataItemList = New List(Of FilterDataItem)()
        End If
    End Sub

    Private Sub RemoveHandlerGlassesParam()
        If _GlassesList IsNot Nothing Then
            ' Handlers are removed before each item is disposed. Clearing the list and setting the
            ' property to Nothing raises PropertyChanged through the setter.
            For index As Integer = 0 To GlassesList.Count - 1
                RemoveHandler GlassesList(index).OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler GlassesList(index).OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler GlassesList(index).OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                GlassesList(index).Dispose()
            Next
            GlassesList.Clear()
            GlassesList = Nothing
        End If
    End Sub
    Public Overrides Sub ItemSummarySelectionChanged()
        If _GlassesList IsNot Nothing Then
            ' The list is rebuilt on every change. With both items selected it holds two entries,
            ' "yes" then "none", in list order, each in the Sunglasses category.
            FilterDataItemList.Clear()
            If _GlassesList.Where(Function(x) x.IsSelect.Value = True).Any() = True Then
                For Each item As GlassesItem In _GlassesList
                    If item.IsSelect = True Then
                        FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = item.DisplayStr,
                                                                           .ValueText = item.ValueRequest,
                                                                           .Category = Constants.FeatureCategory.Sunglasses})
                    End If
                Next
            End If

            ' With no selection, a single placeholder whose ValueText is empty is sent instead, so
            ' the base always receives at least one entry.
            If FilterDataItemList.Count = 0 Then
                FilterDataItemList.Add(New FilterDataItem() With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.Sunglasses})
            End If
            MyBase.DataItemSelectionChanged(FilterDataItemList)
        End If
    End Sub
    Public Overrides Sub WatchlistItemSelectionChanged()
        Me.ItemChanged = String.Empty
        ' Takes only the first selected item. If none is selected, ItemChanged is left as an empty
        ' string.
        Dim item As GlassesItem = GlassesList.FirstOrDefault(Function(x) x.IsSelect = True)
        If item IsNot Nothing Then
            Me.ItemChanged = item.ValueRequest
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub
    Private Sub SelectionOnlyItem(ByVal featureItemType As Constants.FeatureItemType)
        ' Acts only in PeopleWatchlist mode. It deselects the first selected item, with
        ' IsFlagNotRaiseChange set true around the toggle and reset to false afterwards.
        Select Case MyBase.ItemControlType
            Case Constants.ControlParmeterType.PeopleWatchlist
                Dim item As GlassesItem = GlassesList.FirstOrDefault(Function(x) x.IsSelect = True)
                If item IsNot Nothing Then
                    item.IsFlagNotRaiseChange = True
                    item.IsSelect = Not item.IsSelect
                    item.IsFlagNotRaiseChange = False
                End If
        End Select
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandlerGlassesParam()
        ' Unlike the item list, the filter entries are each disposed here before the list is
        ' cleared and set to Nothing. Because RemoveHandlerGlassesParam has already nulled
        ' _GlassesList, a later ItemSummarySelectionChanged call skips its body.
        If FilterDataItemList IsNot Nothing Then
            For Each item In FilterDataItemList
                item.Dispose()
            Next
            FilterDataItemList.Clear()
            FilterDataItemList = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region
End Class
