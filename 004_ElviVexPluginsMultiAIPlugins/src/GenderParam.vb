' Offers a fixed pair of selectable gender choices and turns the user's picks into filter entries
' for the base feature parameter. The constructor subscribes this object to three selection events
' on each item. A summary change rebuilds FilterDataItemList and passes it to
' DataItemSelectionChanged. A watchlist change records the first selected value in ItemChanged
' before calling the base. Dispose detaches the handlers, disposes the items and drops the list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Windows

Public Class GenderParam
    Inherits FeatureParam
#Region "Parameter Common"
    ''' <summary>
    ''' Holds exactly two items, male then female, each marked unselected when built. Their
    ''' ValueRequest values come from the Constants.GenderValue names.
    ''' </summary>
    Private _GenderList As ObservableCollection(Of GenderItem)

    <JsonIgnore()>
    Public Property GenderList As ObservableCollection(Of GenderItem)
        Get
            Return _GenderList
        End Get
        Set(ByVal value As ObservableCollection(Of GenderItem))
            _GenderList = value
            OnPropertyChanged("GenderList")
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
        If _GenderList Is Nothing Then
            _GenderList = New ObservableCollection(Of GenderItem)({New GenderItem With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextGenderMale, .ValueRequest = Constants.GenderValue.Male.ToString()},
                                                                    New GenderItem With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextGenderFemale, .ValueRequest = Constants.GenderValue.Female.ToString()}})
        End If

        ' Every item raises its events into this instance, so these subscriptions must be undone
        ' in RemoveHandlerGenderParam before the items are disposed.
        For Each item In _GenderList
            AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
            AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
            AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
        Next

        If _FilterDataItemList Is Nothing Then
            _FilterDataItemList = New List(Of FilterDataItem)()
        End If
    End Sub

    Private Sub RemoveHandlerGenderParam()
        If _GenderList IsNot Nothing Then
            ' Handlers are removed before each item is disposed. Setting GenderList to Nothing
            ' then goes through the setter, which raises PropertyChanged.
            For index As Integer = 0 To GenderList.Count - 1
                RemoveHandler GenderList(index).OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler GenderList(index).OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler GenderList(index).OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                GenderList(index).Dispose()
            Next
            GenderList.Clear()
            GenderList = Nothing
        End If
    End Sub
    Public Overrides Sub ItemSummarySelectionChanged()
        If _GenderList IsNot Nothing Then
            ' The list is rebuilt from scratch on every change. For example, with only Female
            ' selected it holds a single entry whose ValueText is "Female" and whose category is
            ' Gender.
            FilterDataItemList.Clear()
            If _GenderList.Where(Function(x) x.IsSelect.Value = True).Any() = True Then
                For Each item As GenderItem In _GenderList
                    If item.IsSelect = True Then
                        FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = item.DisplayStr,
                                                                           .ValueText = item.ValueRequest,
                                                                           .Category = Constants.FeatureCategory.Gender})
                    End If
                Next
            End If

            ' When nothing is selected, one placeholder with an empty ValueText is added, so the
            ' base never receives an empty list.
            If FilterDataItemList.Count = 0 Then
                FilterDataItemList.Add(New FilterDataItem() With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.Gender})
            End If
            MyBase.DataItemSelectionChanged(FilterDataItemList)
        End If
    End Sub
    Public Overrides Sub WatchlistItemSelectionChanged()
        Me.ItemChanged = String.Empty
        ' Only the first selected item counts here. With no selection, ItemChanged stays an empty
        ' string.
        Dim item As GenderItem = GenderList.FirstOrDefault(Function(x) x.IsSelect = True)
        If item IsNot Nothing Then
            Me.ItemChanged = item.ValueRequest
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub
    Private Sub SelectionOnlyItem(ByVal featureItemType As Constants.FeatureItemType)
        ' Acts only in PeopleWatchlist mode. It clears the first item found selected, with
        ' IsFlagNotRaiseChange raised around the toggle and lowered afterwards.
        Select Case MyBase.ItemControlType
            Case Constants.ControlParmeterType.PeopleWatchlist
                Dim item As GenderItem = GenderList.FirstOrDefault(Function(x) x.IsSelect = True)
                If item IsNot Nothing Then
                    item.IsFlagNotRaiseChange = True
                    item.IsSelect = Not item.IsSelect
                    item.IsFlagNotRaiseChange = False
                End If
        End Select
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The items are unhooked and disposed before the base class runs its own disposal.
        RemoveHandlerGenderParam()
        MyBase.Dispose(disposing)
    End Sub
#End Region
End Class
