' Holds a three-choice skin setting (light, mid, dark) as a feature parameter and reports the
' chosen item's request value through ItemChanged. The constructor builds the items and attaches
' each one's three selection events to handlers here. Disposal detaches those handlers and
' disposes the items before the base class cleans up. The list is excluded from JSON, so each new
' instance builds it in the constructor.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json

Public Class SkinParam
    Inherits FeatureParam
    Private _SkinList As ObservableCollection(Of SkinItem)
    <JsonIgnore>
    Public Property SkinList As ObservableCollection(Of SkinItem)
        Get
            Return _SkinList
        End Get
        Set(ByVal value As ObservableCollection(Of SkinItem))
            _SkinList = value
            OnPropertyChanged("SkinList")
        End Set
    End Property
    Public Sub New()
        Similarity = 1
        If _SkinList Is Nothing Then
            _SkinList = New ObservableCollection(Of SkinItem)({New SkinItem() With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextSkinLight, .ValueRequest = "light"}, New SkinItem() With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextSkinMiddle, .ValueRequest = "mid"}, New SkinItem() With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextSkinDark, .ValueRequest = "dark"}})
        End If
        For Each item In _SkinList
            AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
            AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
            AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
        Next
    End Sub
    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        ' Only the first selected item counts: selecting dark gives "dark", and with nothing
        ' selected ItemChanged stays empty before the base reacts.
        Dim firstSortDirty = SkinList.FirstOrDefault(Function(a) a.IsSelect = True)
        If firstSortDirty IsNot Nothing Then
            ItemChanged = firstSortDirty.ValueRequest
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub
    Private Sub SelectionOnlyItem(featureItemType As Constants.FeatureItemType)
        ' The item found is selected, so the toggle turns it off, with IsFlagNotRaiseChange held
        ' true only for the flip.
        Dim firstSortOnlyItem = SkinList.FirstOrDefault(Function(a) a.IsSelect = True)
        If firstSortOnlyItem IsNot Nothing Then
            firstSortOnlyItem.IsFlagNotRaiseChange = True
            firstSortOnlyItem.IsSelect = Not firstSortOnlyItem.IsSelect
            firstSortOnlyItem.IsFlagNotRaiseChange = False
        End If
    End Sub
    Public Overrides Sub ItemSummarySelectionChanged()
        MyBase.ItemSummarySelectionChanged()
    End Sub
    Private Sub RemoveHandleSkinParam()
        ' Because the list is set to Nothing at the end, a second call does nothing.
        If SkinList IsNot Nothing Then
            For Each item In SkinList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            SkinList.Clear()
            ' This goes through the property setter, so listeners get a SkinList change
            ' notification.
            SkinList = Nothing
        End If
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Handlers are detached before the base dispose runs.
        RemoveHandleSkinParam()
        MyBase.Dispose(disposing)
    End Sub
End Class
