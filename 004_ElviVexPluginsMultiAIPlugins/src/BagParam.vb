' Holds the bag filter as three fixed choices (bag, backpack, none), each wired to this object
' through three item events. Unlike the age and beard params, it keeps no filter list of its own:
' summary changes go straight to the base implementation. The watchlist path reports the first
' selected choice's ValueRequest in ItemChanged. Dispose detaches and disposes every choice before
' the base cleanup.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json

Public Class BagParam
    Inherits FeatureParam


    Private _BagList As ObservableCollection(Of BagItem)

    <JsonIgnore>
    Public Property BagList As ObservableCollection(Of BagItem)
        Get
            Return _BagList
        End Get
        Set(value As ObservableCollection(Of BagItem))
            _BagList = value
            OnPropertyChanged("BagList")
        End Set
    End Property

    Public Sub New()
        Me.Similarity = 1.0R
        If _BagList Is Nothing Then
            _BagList = New ObservableCollection(Of BagItem) From {
                New BagItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextBag, .ValueRequest = "bag"},
                New BagItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextBackpacks, .ValueRequest = "backpack"},
                New BagItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextNoBag, .ValueRequest = "none"}
            }
        End If

        For Each item In _BagList
            AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
            ' The other-item event goes to SelectionOnlyItem, which deselects the current choice
            ' when the control type is PeopleWatchlist.
            AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
            AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
        Next
    End Sub

    Private Sub RemoveHandlerBagParam()
        If BagList IsNot Nothing Then
            For Each item In BagList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            BagList.Clear()
            BagList = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Defers entirely to the base, so no bag-specific filter entries are built here.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        MyBase.ItemSummarySelectionChanged()

    End Sub

    Public Overrides Sub WatchlistItemSelectionChanged()

        ItemChanged = String.Empty

        ' ItemChanged ends up as "bag", "backpack" or "none", or empty when nothing is selected.
        Dim item = BagList.FirstOrDefault(Function(a) a.IsSelect)
        If item IsNot Nothing Then
            ItemChanged = item.ValueRequest
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    Private Sub SelectionOnlyItem(ByVal featureItemType As Constants.FeatureItemType)
        Select Case MyBase.ItemControlType
            Case Constants.ControlParmeterType.PeopleWatchlist
                Dim otherSelect = BagList.FirstOrDefault(Function(a) a.IsSelect)
                If otherSelect IsNot Nothing Then
                    ' IsFlagNotRaiseChange is held True only while the selected choice is flipped
                    ' to unselected, then cleared.
                    otherSelect.IsFlagNotRaiseChange = True
                    otherSelect.IsSelect = Not otherSelect.IsSelect
                    otherSelect.IsFlagNotRaiseChange = False
                End If

        End Select
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Choices are detached and disposed before the base cleanup runs.
        RemoveHandlerBagParam()
        MyBase.Dispose(disposing)

    End Sub

End Class
