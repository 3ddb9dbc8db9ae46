' Holds the beard filter as two fixed choices, beard and no beard, and turns their selection into
' filter entries for the base class. Each choice raises summary, other-item and watchlist events
' that land on this object. The summary path rebuilds FilterDataItemList and passes it to
' DataItemSelectionChanged. The watchlist path puts the first selected ValueRequest in
' ItemChanged, and the other-item path deselects the current choice under PeopleWatchlist. Dispose
' removes the handlers, disposes both choices and all filter entries, then calls the base.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json

Public Class BeardParam
    Inherits FeatureParam

    Private _BeardList As ObservableCollection(Of BeardItem)
    Private _FilterDataItemList As List(Of FilterDataItem)

    ''' <summary>
    ''' Excluded from Newtonsoft.Json output; the setter raises PropertyChanged, which the
    ''' FilterDataItemList setter does not.
    ''' </summary>
    <JsonIgnore>
    Public Property BeardList As ObservableCollection(Of BeardItem)
        Get
            Return _BeardList
        End Get
        Set(value As ObservableCollection(Of BeardItem))
            _BeardList = value
            OnPropertyChanged("BeardList")
        End Set
    End Property

    Public Property FilterDataItemList As List(Of FilterDataItem)
        Get
            Return _FilterDataItemList
        End Get
        Set(value As List(Of FilterDataItem))
            _FilterDataItemList = value
        End Set
    End Property

    Public Sub New()
        Me.Similarity = 1.0R
        If _BeardList Is Nothing Then
            _BeardList = New ObservableCollection(Of BeardItem) From {
                New BeardItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextBeard, .ValueRequest = "yes"},
                New BeardItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextNoBeard, .ValueRequest = "none"}
            }
        End If
        ' The three handlers attached here must match those removed in RemoveHandlerBeardParam.
        For Each item In _BeardList
            AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
            AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
            AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
        Next

        ' The list is created once and then cleared in place on each rebuild, so the base receives
        ' the same instance every time.
        If _FilterDataItemList Is Nothing Then
            _FilterDataItemList = New List(Of FilterDataItem)
        End If
    End Sub

    Private Sub RemoveHandlerBeardParam()
        If BeardList IsNot Nothing Then
            For Each item In BeardList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            BeardList.Clear()
            BeardList = Nothing
        End If
    End Sub

    Public Overrides Sub ItemSummarySelectionChanged()
        If _BeardList Is Nothing Then Return
        ' With both choices selected, the list holds "yes" then "none"; with only No Beard
        ' selected, it holds just "none".
        FilterDataItemList.Clear()
        If _BeardList.Where(Function(a) a.IsSelect.Value).Any Then
            For Each item In _BeardList
                If item.IsSelect Then
                    FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = Constants.FeatureCategory.Beard})
                End If
            Next
        End If
        ' An empty selection still produces one Beard-category entry with an empty ValueText, so
        ' the base never gets an empty list.
        If FilterDataItemList.Count = 0 Then
            FilterDataItemList.Add(New FilterDataItem With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.Beard})
        End If

        MyBase.DataItemSelectionChanged(FilterDataItemList)

    End Sub

    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty

        ' Only the first selected choice is reported; ItemChanged stays empty if none is selected.
        Dim item = BeardList.FirstOrDefault(Function(a) a.IsSelect)
        If item IsNot Nothing Then
            ItemChanged = item.ValueRequest
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    Private Sub SelectionOnlyItem(ByVal featureItemType As Constants.FeatureItemType)
        ' Only under PeopleWatchlist is the selected choice flipped off, with IsFlagNotRaiseChange
        ' set True just around the flip.
        Select Case MyBase.ItemControlType
            Case Constants.ControlParmeterType.PeopleWatchlist
                Dim otherSelect = BeardList.FirstOrDefault(Function(a) a.IsSelect)
                If otherSelect IsNot Nothing Then
                    otherSelect.IsFlagNotRaiseChange = True
                    otherSelect.IsSelect = Not otherSelect.IsSelect
                    otherSelect.IsFlagNotRaiseChange = False
                End If

        End Select
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandlerBeardParam()
        ' Filter entries are disposed one by one before the list is cleared and dropped; this runs
        ' after the choices are gone and before the base Dispose.
        If FilterDataItemList IsNot Nothing Then
            For Each item In FilterDataItemList
                item.Dispose()
            Next
            FilterDataItemList.Clear()
            FilterDataItemList = Nothing
        End If
        MyBase.Dispose(disposing)

    End Sub
End Class
