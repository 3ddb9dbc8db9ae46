' Tracks which of eight fixed directions (four corners and four edge midpoints) the user has
' checked, and reports that selection both as filter entries and as a list of value strings. Each
' of the eight DirectionItem fields holds a display text from resources, a fixed value string and
' a sort rank from 1 to 8, and the constructor subscribes DirectionItemChecked to each item's
' checked event. Each such event updates ListMovingDirectionItem and then raises
' OnHandleSetDirectionItem with the checked items in rank order. SetDirectionParameter turns the
' same list into value strings, while RestoreDirectionItemFromPreset, ResetDirectionValue and
' UncheckedDirectionItem push check states back onto the items by value. Dispose detaches the
' handlers before releasing the items, and afterwards the properties are Nothing, so no other
' member may be used.
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Windows.Media.Animation

Public Class DirectionSearchViewModel
    Implements INotifyPropertyChanged, IDisposable
#Region "Declare Event"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names are passed as string literals, so renaming a property also means updating the
    ''' matching string in its setter.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Raised at the end of every DirectionItemChecked call, including calls that change nothing.
    ''' The list holds the checked directions in DirectionSort order as new FilterDataItem objects,
    ''' not the items themselves.
    ''' </summary>
    Public Event OnHandleSetDirectionItem(ByVal listItemChanged As List(Of FilterDataItem))
#End Region

#Region "Declare Variable"
    ''' <summary>
    ''' The DirectionValue strings of all eight items must match the Case labels in
    ''' DirectionItemChecked and UpdateStatusDirectionItem exactly, since those methods find items
    ''' by these strings. DirectionSort sets the order of every list this class builds.
    ''' </summary>
    Private _LeftUpDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.LeftUpDirectionValue, .DirectionValue = "upper-left-corner", .DirectionSort = 1}

    ''' <summary>
    ''' Handlers are attached only in the constructor, to the instances the fields hold at that
    ''' moment. An item assigned later through any of these setters is not subscribed, so its checks
    ''' never reach DirectionItemChecked.
    ''' </summary>
    Public Property LeftUpDirectionItem() As DirectionItem
        Get
            Return _LeftUpDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _LeftUpDirectionItem = value
            OnPropertyChanged("LeftUpDirectionItem")
        End Set
    End Property

    Private _LeftDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.LeftDirectionValue, .DirectionValue = "middle-left", .DirectionSort = 2}

    Public Property LeftDirectionItem() As DirectionItem
        Get
            Return _LeftDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _LeftDirectionItem = value
            OnPropertyChanged("LeftDirectionItem")
        End Set
    End Property

    Private _LeftDownDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.LeftDownDirectionValue, .DirectionValue = "lower-left-corner", .DirectionSort = 3}

    Public Property LeftDownDirectionItem() As DirectionItem
        Get
            Return _LeftDownDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _LeftDownDirectionItem = value
            OnPropertyChanged("LeftDownDirectionItem")
        End Set
    End Property

    Private _UpDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.UpDirectionValue, .DirectionValue = "top-middle", .DirectionSort = 4}

    Public Property UpDirectionItem() As DirectionItem
        Get
            Return _UpDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _UpDirectionItem = value
            OnPropertyChanged("UpDirectionItem")
        End Set
    End Property

    Private _DownDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.DownDirectionValue, .DirectionValue = "bottom-middle", .DirectionSort = 5}

    Public Property DownDirectionItem() As DirectionItem
        Get
            Return _DownDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _DownDirectionItem = value
            OnPropertyChanged("DownDirectionItem")
        End Set
    End Property

    Private _RightUpDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.RightUpDirectionValue, .DirectionValue = "upper-right-corner", .DirectionSort = 6}

    Public Property RightUpDirectionItem() As DirectionItem
        Get
            Return _RightUpDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _RightUpDirectionItem = value
            OnPropertyChanged("RightUpDirectionItem")
        End Set
    End Property

    Private _RightDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.RightDirectionValue, .DirectionValue = "middle-right", .DirectionSort = 7}

    Public Property RightDirectionItem() As DirectionItem
        Get
            Return _RightDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _RightDirectionItem = value
            OnPropertyChanged("RightDirectionItem")
        End Set
    End Property

    Private _RightDownDirectionItem As New DirectionItem() With {.DirectionText = My.Resources.RightDownDirectionValue, .DirectionValue = "lower-right-corner", .DirectionSort = 8}

    Public Property RightDownDirectionItem() As DirectionItem
        Get
            Return _RightDownDirectionItem
        End Get
        Set(ByVal value As DirectionItem)
            _RightDownDirectionItem = value
            OnPropertyChanged("RightDownDirectionItem")
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until the first checked event arrives. Items are kept in the order they were
    ''' checked, and readers sort them by DirectionSort. Unlike the item properties, the setter
    ''' raises no PropertyChanged.
    ''' </summary>
    Private _ListMovingDirectionItem As List(Of DirectionItem)

    ''' <summary>
    ''' Public so callers can read or replace the list. SetDirectionParameter and Dispose both read
    ''' it, and Dispose empties it and sets it to Nothing.
    ''' </summary>
    Public Property ListMovingDirectionItem() As List(Of DirectionItem)
        Get
            Return _ListMovingDirectionItem
        End Get
        Set(ByVal value As List(Of DirectionItem))
            _ListMovingDirectionItem = value
        End Set
    End Property

#End Region

#Region "Handle Event"

    Public Sub New()
        AddHandleDirectionItem()
    End Sub

    ''' <summary>
    ''' Appends eight unselected entries in rank order, with ValueText set to each DirectionValue so
    ''' UncheckedDirectionItem can map an entry back to its item. Existing entries are not checked,
    ''' so calling this twice adds sixteen entries.
    ''' </summary>
    Public Sub InitializeFilterDataItem(ByRef filterDataItemList As ObjectModel.ObservableCollection(Of FilterDataItem))
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = LeftUpDirectionItem.DirectionText, .ValueText = LeftUpDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = LeftDirectionItem.DirectionText, .ValueText = LeftDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = LeftDownDirectionItem.DirectionText, .ValueText = LeftDownDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = UpDirectionItem.DirectionText, .ValueText = UpDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = DownDirectionItem.DirectionText, .ValueText = DownDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = RightUpDirectionItem.DirectionText, .ValueText = RightUpDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = RightDirectionItem.DirectionText, .ValueText = RightDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
        filterDataItemList.Add(New FilterDataItem() With {.DisplayText = RightDownDirectionItem.DirectionText, .ValueText = RightDownDirectionItem.DirectionValue, .Selected = False, .IsDirectionItem = True, .ExcludeColorItem = False})
    End Sub

    ''' <summary>
    ''' Every item reports to the same handler, which tells the items apart by the value string
    ''' passed with the event.
    ''' </summary>
    Private Sub AddHandleDirectionItem()
        AddHandler _LeftUpDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        AddHandler _LeftDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        AddHandler _LeftDownDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked

        AddHandler _UpDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        AddHandler _DownDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked

        AddHandler _RightUpDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        AddHandler _RightDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        AddHandler _RightDownDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
    End Sub

    ''' <summary>
    ''' Must run before Dispose sets the properties to Nothing, or the handlers would not be
    ''' removed. Fields that are already Nothing are skipped.
    ''' </summary>
    Private Sub RemoveHandleDirectionItem()
        If _LeftUpDirectionItem IsNot Nothing Then RemoveHandler _LeftUpDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        If _LeftDirectionItem IsNot Nothing Then RemoveHandler _LeftDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        If _LeftDownDirectionItem IsNot Nothing Then RemoveHandler _LeftDownDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked

        If _UpDirectionItem IsNot Nothing Then RemoveHandler _UpDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        If _DownDirectionItem IsNot Nothing Then RemoveHandler _DownDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked

        If _RightUpDirectionItem IsNot Nothing Then RemoveHandler _RightUpDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        If _RightDirectionItem IsNot Nothing Then RemoveHandler _RightDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
        If _RightDownDirectionItem IsNot Nothing Then RemoveHandler _RightDownDirectionItem.OnHandleDirectionItemChecked, AddressOf DirectionItemChecked
    End Sub

    ''' <summary>
    ''' The list is updated inside the Try, but the report after it always runs. If an exception is
    ''' logged, the event still fires with whatever the list holds.
    ''' </summary>
    Private Sub DirectionItemChecked(ByVal directionValue As String, ByVal state As Boolean)
        Try
            ' Created on first use because UpdateSelectionDirectionItem dereferences the list
            ' without checking it for Nothing.
            If (ListMovingDirectionItem Is Nothing) Then
                ListMovingDirectionItem = New List(Of DirectionItem)
            End If

            ' A value that matches no Case leaves the list unchanged, but the event below is still
            ' raised.
            Select Case directionValue
                Case "upper-left-corner"
                    UpdateSelectionDirectionItem(LeftUpDirectionItem, state)

                Case "middle-left"
                    UpdateSelectionDirectionItem(LeftDirectionItem, state)

                Case "lower-left-corner"
                    UpdateSelectionDirectionItem(LeftDownDirectionItem, state)

                Case "top-middle"
                    UpdateSelectionDirectionItem(UpDirectionItem, state)

                Case "bottom-middle"
                    UpdateSelectionDirectionItem(DownDirectionItem, state)

                Case "upper-right-corner"
                    UpdateSelectionDirectionItem(RightUpDirectionItem, state)

                Case "middle-right"
                    UpdateSelectionDirectionItem(RightDirectionItem, state)

                Case "lower-right-corner"
                    UpdateSelectionDirectionItem(RightDownDirectionItem, state)
            End Select
        Catch ex As Exception
            ' The exception is logged and swallowed, so the caller of the item's event never sees
            ' it.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Dim listChangedItem As New List(Of FilterDataItem)
        ' Only items whose IsCheckedDirection is True are reported. For example, if top-middle
        ' (rank 4) and then upper-left-corner (rank 1) are checked, the list holds them in that
        ' order, but the event gets upper-left-corner first and then top-middle.
        For Each item As DirectionItem In ListMovingDirectionItem.OrderBy(Function(a) a.DirectionSort).ToList()
            If (item.IsCheckedDirection = True) Then
                listChangedItem.Add(New FilterDataItem() With {.DisplayText = item.DirectionText, .ValueText = item.DirectionValue, .IsDirectionItem = True})
            End If
        Next

        RaiseEvent OnHandleSetDirectionItem(listChangedItem)
    End Sub

    ''' <summary>
    ''' Keeps ListMovingDirectionItem free of duplicates when adding. The caller must have created
    ''' the list already.
    ''' </summary>
    Private Sub UpdateSelectionDirectionItem(ByVal item As DirectionItem, ByVal state As Boolean)
        If (state = True) Then
            ' Duplicates are detected by DirectionValue, so a second True for the same direction
            ' leaves the list with one entry.
            If (ListMovingDirectionItem.FirstOrDefault(Function(a) a.DirectionValue.Equals(item.DirectionValue)) Is Nothing) Then
                ListMovingDirectionItem.Add(item)
            End If
        Else
            ListMovingDirectionItem.FirstOrDefault(Function(a) a.DirectionValue.Equals(item.DirectionValue))
            ' Removal uses List.Remove on the passed instance. If that instance is not in the
            ' list, the list stays as it is.
            If (item IsNot Nothing) Then
                ListMovingDirectionItem.Remove(item)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the list was never created or is empty. Returns an empty list when
    ''' items are present but none are checked. Otherwise returns the checked value strings in rank
    ''' order, e.g. "upper-left-corner" then "middle-right".
    ''' </summary>
    Public Function SetDirectionParameter() As List(Of String)
        Dim listDirectionPreset As List(Of String) = Nothing

        If (ListMovingDirectionItem IsNot Nothing AndAlso ListMovingDirectionItem.Count > 0) Then
            listDirectionPreset = New List(Of String)
            For Each item As DirectionItem In ListMovingDirectionItem.OrderBy(Function(a) a.DirectionSort).ToList()
                If (item.IsCheckedDirection = True) Then
                    listDirectionPreset.Add(item.DirectionValue)
                End If
            Next
        End If

        Return listDirectionPreset
    End Function

    ''' <summary>
    ''' The strings are DirectionValue strings, the same form SetDirectionParameter returns, so a
    ''' saved list can be passed straight back in. All eight items are unchecked first, so
    ''' directions missing from the preset end up unchecked.
    ''' </summary>
    Public Sub RestoreDirectionItemFromPreset(ByVal directionTextPreset As List(Of String))
        ResetDirectionValue()

        If (directionTextPreset IsNot Nothing) Then
            ' Strings that match no direction fall through UpdateStatusDirectionItem without
            ' effect. A repeated string just sets the same item to True again.
            For Each directionText As String In directionTextPreset
                UpdateStatusDirectionItem(directionText, True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag on the item itself and does not touch ListMovingDirectionItem. That list
    ''' changes only through the checked events the items raise.
    ''' </summary>
    Private Sub UpdateStatusDirectionItem(ByVal item As String, ByVal status As Boolean)
        Select Case item
            Case "upper-left-corner"
                LeftUpDirectionItem.IsCheckedDirection = status
            Case "middle-left"
                LeftDirectionItem.IsCheckedDirection = status
            Case "lower-left-corner"
                LeftDownDirectionItem.IsCheckedDirection = status
            Case "top-middle"
                UpDirectionItem.IsCheckedDirection = status
            Case "bottom-middle"
                DownDirectionItem.IsCheckedDirection = status
            Case "upper-right-corner"
                RightUpDirectionItem.IsCheckedDirection = status
            Case "middle-right"
                RightDirectionItem.IsCheckedDirection = status
            Case "lower-right-corner"
                RightDownDirectionItem.IsCheckedDirection = status
        End Select
    End Sub

    ''' <summary>
    ''' Relies on ValueText holding a DirectionValue, as the entries built in this class do. A
    ''' Nothing argument throws when ValueText is read.
    ''' </summary>
    Public Sub UncheckedDirectionItem(ByVal directionItem As FilterDataItem)
        UpdateStatusDirectionItem(directionItem.ValueText, False)
    End Sub

    ''' <summary>
    ''' Unchecks all eight items. It must not be called after Dispose, because the properties are
    ''' Nothing by then.
    ''' </summary>
    Public Sub ResetDirectionValue()
        LeftUpDirectionItem.IsCheckedDirection = False
        LeftDirectionItem.IsCheckedDirection = False
        LeftDownDirectionItem.IsCheckedDirection = False

        UpDirectionItem.IsCheckedDirection = False
        DownDirectionItem.IsCheckedDirection = False

        RightUpDirectionItem.IsCheckedDirection = False
        RightDirectionItem.IsCheckedDirection = False
        RightDownDirectionItem.IsCheckedDirection = False
    End Sub

#End Region


#Region "Implement IDisposeable"
    Private _DisposedValue As Boolean
    ''' <summary>
    ''' The _DisposedValue guard makes a second call do nothing. Each item is released through its
    ''' property setter, so PropertyChanged fires with the item set to Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Runs first so the handlers are removed while the fields still reference the
                ' items.
                RemoveHandleDirectionItem()
                If (LeftUpDirectionItem IsNot Nothing) Then
                    LeftUpDirectionItem.Dispose()
                    LeftUpDirectionItem = Nothing
                End If
                If (LeftDirectionItem IsNot Nothing) Then
                    LeftDirectionItem.Dispose()
                    LeftDirectionItem = Nothing
                End If
                If (LeftDownDirectionItem IsNot Nothing) Then
                    LeftDownDirectionItem.Dispose()
                    LeftDownDirectionItem = Nothing
                End If

                If (UpDirectionItem IsNot Nothing) Then
                    UpDirectionItem.Dispose()
                    UpDirectionItem = Nothing
                End If
                If (DownDirectionItem IsNot Nothing) Then
                    DownDirectionItem.Dispose()
                    DownDirectionItem = Nothing
                End If

                If (RightUpDirectionItem IsNot Nothing) Then
                    RightUpDirectionItem.Dispose()
                    RightUpDirectionItem = Nothing
                End If
                If (RightDirectionItem IsNot Nothing) Then
                    RightDirectionItem.Dispose()
                    RightDirectionItem = Nothing
                End If
                If (RightDownDirectionItem IsNot Nothing) Then
                    RightDownDirectionItem.Dispose()
                    RightDownDirectionItem = Nothing
                End If

                ' Disposes each item still in the list, empties it and drops it, so
                ' SetDirectionParameter returns Nothing afterwards.
                If (ListMovingDirectionItem IsNot Nothing) Then
                    For Each item As DirectionItem In ListMovingDirectionItem
                        item.Dispose()
                    Next
                    ListMovingDirectionItem.Clear()
                    ListMovingDirectionItem = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later call with True will not release the items.
        _DisposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' The object is already cleaned up at this point, so the runtime is told not to run a
        ' finalizer for it.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
