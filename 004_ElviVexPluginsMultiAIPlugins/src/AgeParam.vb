' Holds the age filter for a feature search as four fixed age bands, each an AgeItem whose
' selection events call back into this object. When a band's selection changes,
' ItemSummarySelectionChanged rebuilds FilterDataItemList from the selected bands and passes it to
' the base DataItemSelectionChanged. The watchlist path instead reports one ValueRequest through
' ItemChanged. The constructor attaches handlers to every band, and Dispose detaches them,
' disposes the bands and the filter entries, and then runs the base cleanup.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json
Imports ElviVex.Plugins

Public Class AgeParam
    Inherits FeatureParam

    Private _AgeList As ObservableCollection(Of AgeItem)
    Private _FilterDataItemList As List(Of FilterDataItem)

    ''' <summary>
    ''' Only this property carries JsonIgnore, so the bands are left out of Newtonsoft.Json output;
    ''' its setter also raises PropertyChanged.
    ''' </summary>
    <JsonIgnore>
    Public Property AgeList As ObservableCollection(Of AgeItem)
        Get
            Return _AgeList
        End Get
        Set(value As ObservableCollection(Of AgeItem))
            _AgeList = value
            OnPropertyChanged("AgeList")
        End Set
    End Property

    ''' <summary>
    ''' Setter raises no change notification, unlike AgeList.
    ''' </summary>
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
        If _AgeList Is Nothing Then
            ' The ValueRequest range text ("0-10", "11-20", "21-60", "61+") is copied into
            ' FilterDataItem.ValueText when a band is selected; DisplayStr comes from the
            ' resources.
            _AgeList = New ObservableCollection(Of AgeItem) From {
                New AgeItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextChildAge, .ValueRequest = "0-10"},
                New AgeItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextYoungAdultAge, .ValueRequest = "11-20"},
                New AgeItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextAdultAge, .ValueRequest = "21-60"},
                New AgeItem With {.IsSelect = False, .DisplayStr = My.Resources.Resources.DisplayTextSeniorAge, .ValueRequest = "61+"}
            }
        End If
        ' Every band reports to this object through three events; RemoveHandlerAgeParam must
        ' detach the same three handlers so disposed bands stop calling back.
        For Each item In _AgeList
            AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
            AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
            AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
        Next

        If _FilterDataItemList Is Nothing Then
            _FilterDataItemList = New List(Of FilterDataItem)
        End If
    End Sub

    Private Sub RemoveHandlerAgeParam()
        If AgeList IsNot Nothing Then
            For Each item In AgeList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            ' Assigning through the AgeList property rather than the field raises PropertyChanged
            ' for AgeList as it becomes Nothing.
            AgeList.Clear()
            AgeList = Nothing
        End If
    End Sub


    Public Overrides Sub ItemSummarySelectionChanged()
        If _AgeList Is Nothing Then Return
        ' The list is cleared and refilled on each change rather than patched. With Child and
        ' Adult selected, it ends with two entries whose ValueText values are "0-10" and "21-60",
        ' in band order.
        FilterDataItemList.Clear()
        If _AgeList.Where(Function(a) a.IsSelect.Value).Any Then
            For Each item In AgeList
                If item.IsSelect Then
                    FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = Constants.FeatureCategory.Age})
                End If
            Next
        End If
        ' With no band selected, the base still receives one entry: an Age-category placeholder
        ' whose ValueText is empty.
        If FilterDataItemList.Count = 0 Then
            FilterDataItemList.Add(New FilterDataItem With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.Age})
        End If
        MyBase.DataItemSelectionChanged(FilterDataItemList)

    End Sub

    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        ' Only the first selected band counts; if none is selected, ItemChanged stays empty when
        ' the base is notified.
        Dim item = AgeList.FirstOrDefault(Function(a) a.IsSelect)
        If item IsNot Nothing Then
            ItemChanged = item.ValueRequest
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    Private Sub OtherItemSelectionChanged(ByVal featureItemType As Constants.FeatureItemType)
        ' Acts only for the PeopleWatchlist control type. The currently selected band is switched
        ' off, and IsFlagNotRaiseChange is held True only while that switch happens; other control
        ' types are left untouched.
        Select Case MyBase.ItemControlType
            Case Constants.ControlParmeterType.PeopleWatchlist
                Dim otherSelect = AgeList.FirstOrDefault(Function(a) a.IsSelect)
                If otherSelect IsNot Nothing Then
                    otherSelect.IsFlagNotRaiseChange = True
                    otherSelect.IsSelect = Not otherSelect.IsSelect
                    otherSelect.IsFlagNotRaiseChange = False
                End If

        End Select
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Bands are detached and disposed first, then the filter entries, and the base Dispose
        ' runs last.
        RemoveHandlerAgeParam()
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
