' Holds one section's alarm event items and a parallel list of filter entries built from them, and
' tracks which entries are selected so bound UI can show and refresh a filter control.
' AddHandlerForAlarmEventItem subscribes to each item's selection event and rebuilds the filter
' list. From then on, each item selection change sets every filter entry's Selected flag again
' from the checked items. Each selection path takes a SelectedFilterItemCount snapshot and ends in
' OnChangeFilterDataItemList, which sets IsDisplayFilterData (always raising a border refresh) and
' raises OnHandleFilterControlChanged when the selected count no longer equals the snapshot.
' Helper functions convert between base64 text, GDI bitmaps and frozen WPF images, and Dispose
' unsubscribes and disposes the items of both collections.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Media.Imaging

<Serializable()>
Public Class SectionAlarmEvent
    Implements INotifyPropertyChanged, IDisposable

#Region "Events"
    ''' <summary>
    ''' Raised by ReDrawBorderFilterControl with the section's SystemType, which happens on every
    ''' assignment to IsDisplayFilterData.
    ''' </summary>
    <NonSerialized()>
    Public Event OnHandleRefreshBorderBrush(systemType As Constants.SystemType)
    ''' <summary>
    ''' Raised when IsOnFilter actually changes and when AddOrRemoveFilterDataItem runs after a
    ''' selected-count change.
    ''' </summary>
    <NonSerialized()>
    Public Event OnHandleFilterControlChanged()
#End Region

    '------------------------------------------------------------------
#Region "Notify Property Change"
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    <NonSerialized()>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Properties"
    ''' <summary>
    ''' Assigning a new collection does not move item handlers, so call
    ''' RemoveHandlerForAlarmEventItem before replacing it and AddHandlerForAlarmEventItem after, or
    ''' selection changes stop reaching FilterItemSelectionChanged.
    ''' </summary>
    Public Property AlarmEventList As ObservableCollection(Of AlarmEventItem)
        Get
            Return _AlarmEventList
        End Get
        Set(value As ObservableCollection(Of AlarmEventItem))
            _AlarmEventList = value
            OnPropertyChanged("AlarmEventList")
        End Set
    End Property

    Public Property FilterDataAlarmList As ObservableCollection(Of FilterDataItem)
        Get
            Return _FilterDataAlarmList
        End Get
        Set(value As ObservableCollection(Of FilterDataItem))
            _FilterDataAlarmList = value
            OnPropertyChanged("FilterDataAlarmList")
        End Set
    End Property

    ''' <summary>
    ''' PropertyChanged fires only on a real change, but the border refresh below runs on every
    ''' assignment, including each pass through OnChangeFilterDataItemList.
    ''' </summary>
    Public Property IsDisplayFilterData As Boolean
        Get
            Return _IsDisplayFilterData
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_IsDisplayFilterData, value) Then
                _IsDisplayFilterData = value
                OnPropertyChanged("IsDisplayFilterData")
            End If
            ReDrawBorderFilterControl()
        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged even when the new value equals the old one.
    ''' </summary>
    Public Property FilterBorderThickness As Constants.FilterBorderThicknessStyle

        Get
            Return _FilterBorderThickness
        End Get

        Set(value As Constants.FilterBorderThicknessStyle)
            _FilterBorderThickness = value
            OnPropertyChanged("FilterBorderThickness")
        End Set

    End Property

    ''' <summary>
    ''' Assigning the current value is a no-op: neither PropertyChanged nor
    ''' OnHandleFilterControlChanged is raised.
    ''' </summary>
    Public Property IsOnFilter As Boolean
        Get
            Return _IsOnFilter
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_IsOnFilter, value) Then
                _IsOnFilter = value
                OnPropertyChanged("IsOnFilter")
                RaiseEvent OnHandleFilterControlChanged()
            End If
        End Set
    End Property

    Public Property SectionEventType As Constants.SystemType
        Get
            Return _SectionEventType
        End Get
        Set(value As Constants.SystemType)
            _SectionEventType = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the selected-entry count captured before a selection change;
    ''' OnChangeFilterDataItemList compares the new count against it. Neither this nor
    ''' SectionEventType raises PropertyChanged.
    ''' </summary>
    Public Property SelectedFilterItemCount As Integer
        Get
            Return _SelectedFilterItemCount
        End Get
        Set(value As Integer)
            _SelectedFilterItemCount = value
        End Set
    End Property

#End Region

#Region "Fields"

    Private _AlarmEventList As ObservableCollection(Of AlarmEventItem)
    Private _FilterDataAlarmList As ObservableCollection(Of FilterDataItem)
    Private _IsDisplayFilterData As Boolean
    Private _FilterBorderThickness As Constants.FilterBorderThicknessStyle = Constants.FilterBorderThicknessStyle.Bottom
    Private _IsOnFilter As Boolean
    Private _SectionEventType As Constants.SystemType

    Private _SelectedFilterItemCount As Integer = 0

    Private _DisposedValue As Boolean

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="SectionAlarmEvent"/> class. This constructor initializes the AlarmEventList collection if it is not already initialized.
    ''' </summary>
    Public Sub New()

        ' AlarmEventList starts as an empty collection, but FilterDataAlarmList stays Nothing
        ' until CreateFilterDataAlarmEvent runs, so the methods that test it do nothing before
        ' then.
        If _AlarmEventList Is Nothing Then
            _AlarmEventList = New ObservableCollection(Of AlarmEventItem)()
        End If

    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Converts a base64 string to a BitmapSource.
    ''' </summary>
    ''' <param name="base64">The base64 string representing the image.</param>
    ''' <returns>The converted BitmapSource or null if the conversion failed.</returns>
    Public Function Base64ToImage(ByVal base64 As String) As BitmapSource
        ' Invalid base64 or undecodable image bytes throw inside this block, and the function then
        ' logs and returns Nothing.
        Try
            ' Convert base64 string to byte array
            Dim imageBytes As Byte() = Convert.FromBase64String(base64)

            ' Convert byte array to BitmapImage
            Dim bitmap As BitmapImage = Nothing

            Using ms As New System.IO.MemoryStream(imageBytes)
                bitmap = New BitmapImage()
                bitmap.BeginInit()
                bitmap.StreamSource = ms
                ' OnLoad makes the decoder read the whole stream during EndInit, so the
                ' MemoryStream can be closed at End Using while the bitmap stays usable.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                ' Decodes to a height of 100 pixels; with only the height set, WPF scales the
                ' width to keep the aspect ratio.
                bitmap.DecodePixelHeight = 100
                bitmap.EndInit()
            End Using
            bitmap.Freeze() ' Freeze to allow cross-thread usage

            ' Forces a full blocking collection and finalizer run on every conversion, which adds
            ' to the cost of each call.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()

            Return bitmap
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a Bitmap to a BitmapImage.
    ''' </summary>
    ''' <param name="bitmap">The Bitmap to convert.</param>
    ''' <returns>The converted BitmapImage, or Nothing if the input Bitmap is Nothing or if an exception occurs during conversion.</returns>
    Public Function BitmapToImageSource(bitmap As System.Drawing.Bitmap) As BitmapImage
        If bitmap Is Nothing Then
            Return Nothing
        End If
        Try
            Dim bitmapImage As BitmapImage = Nothing
            Using memory As New MemoryStream()
                ' The caller's bitmap is copied and then disposed here, so the caller must not use
                ' its bitmap after this call; only the copy is encoded.
                Using myBitmap As New System.Drawing.Bitmap(bitmap)
                    bitmap.Dispose()
                    bitmap = Nothing
                    ' PNG is lossless and keeps the alpha channel, so the WPF image matches the
                    ' source pixels.
                    myBitmap.Save(memory, System.Drawing.Imaging.ImageFormat.Png)
                    ' Rewinds the stream after Save left it at the end; without this the decoder
                    ' would start reading past the data.
                    memory.Position = 0
                    bitmapImage = New BitmapImage()
                    bitmapImage.BeginInit()
                    bitmapImage.StreamSource = memory
                    bitmapImage.CacheOption = BitmapCacheOption.OnLoad
                    bitmapImage.EndInit()
                End Using
            End Using
            bitmapImage.Freeze() ' Freeze to allow cross-thread usage

            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()

            Return bitmapImage
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the two conversions above there is no Try, so a Nothing bitmap or a save failure
    ''' propagates to the caller. JPEG is lossy and drops transparency, so decoding the result with
    ''' Base64ToImage does not reproduce the exact pixels.
    ''' </summary>
    Public Function ConvertBitmapToBase64(bmp As System.Drawing.Bitmap) As String
        Dim base64String As String
        Using ms As New System.IO.MemoryStream()
            ' Save image to stream ms
            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            ' Convert image to Base64
            base64String = Convert.ToBase64String(ms.ToArray())
        End Using

        Return base64String
    End Function
    ''' <summary>
    ''' Resets the values to their default settings for all items in the AlarmEventList.
    ''' </summary>
    Public Overridable Sub ResetValueToDefault()
        ' This raises OnHandleFilterControlChanged only when the filter was on. Filter entries'
        ' Selected flags are not touched here.
        IsOnFilter = False

        If AlarmEventList IsNot Nothing Then
            For Each alarmEvent In AlarmEventList
                alarmEvent.IsCheckedEvent = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Overridable so a subclass can redraw its own border instead of, or besides, raising the
    ''' event.
    ''' </summary>
    Public Overridable Sub ReDrawBorderFilterControl()
        RaiseEvent OnHandleRefreshBorderBrush(Me.SectionEventType)
    End Sub

    ''' <summary>
    ''' Adds a handler for each AlarmEventItem's OnHandleSelectionChanged event.
    ''' </summary>
    Public Overridable Sub AddHandlerForAlarmEventItem()
        ' Each call adds another subscription per item, so calling this twice without
        ' RemoveHandlerForAlarmEventItem runs FilterItemSelectionChanged twice per change.
        If AlarmEventList IsNot Nothing Then
            For Each item In AlarmEventList
                AddHandler item.OnHandleSelectionChanged, AddressOf FilterItemSelectionChanged
            Next
        End If
        ' Runs even when AlarmEventList is Nothing; in that case only OnChangeFilterDataItemList
        ' has any effect.
        CreateFilterDataAlarmEvent()
    End Sub

    ''' <summary>
    ''' Removes the handler from the OnHandleSelectionChanged event of all AlarmEventItems in the AlarmEventList.
    ''' </summary>
    Public Sub RemoveHandlerForAlarmEventItem()
        If AlarmEventList IsNot Nothing Then
            For Each item In AlarmEventList
                ' Works with AddressOf because VB delegates to the same method on the same
                ' instance compare equal.
                RemoveHandler item.OnHandleSelectionChanged, AddressOf FilterItemSelectionChanged
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates a filter data alarm event list based on the alarm event list and updates the filter data alarm list.
    ''' </summary>
    Private Sub CreateFilterDataAlarmEvent()

        If AlarmEventList IsNot Nothing Then
            If FilterDataAlarmList Is Nothing Then
                FilterDataAlarmList = New ObservableCollection(Of FilterDataItem)
            End If
            ' Because the list is cleared first, the snapshot below is always 0. Example: two
            ' entries were selected, the list is rebuilt with all entries unselected, 0 equals 0,
            ' and no filter-changed event is raised.
            FilterDataAlarmList.Clear()
            SelectedFilterItemCount = FilterDataAlarmList.Where(Function(a) a.Selected).Count

            For Each alarmItem As AlarmEventItem In AlarmEventList
                ' People and Vehicle entries carry MatchingListId and every other type carries
                ' EventItemValue; later matching uses whichever of the two is non-empty. All new
                ' entries start unselected.
                Select Case alarmItem.AlarmType
                    Case Constants.SystemType.People
                        FilterDataAlarmList.Add(New FilterDataItem() With {.DisplayText = alarmItem.EventItemName, .MatchingListId = alarmItem.MatchingListId, .Selected = False})
                    Case Constants.SystemType.Vehicle
                        FilterDataAlarmList.Add(New FilterDataItem() With {.DisplayText = alarmItem.EventItemName, .MatchingListId = alarmItem.MatchingListId, .Selected = False})
                    Case Else
                        FilterDataAlarmList.Add(New FilterDataItem() With {.DisplayText = alarmItem.EventItemName, .EventItemValue = alarmItem.EventItemValue, .Selected = False})
                End Select
            Next

        End If

        OnChangeFilterDataItemList()
    End Sub

    ''' <summary>
    ''' Filters item selection change and updates filter data item list accordingly.
    ''' </summary>
    Private Sub FilterItemSelectionChanged()
        If FilterDataAlarmList IsNot Nothing Then
            ' Snapshot taken before the Selected flags are set again, so
            ' OnChangeFilterDataItemList can detect a count change.
            SelectedFilterItemCount = FilterDataAlarmList.Where(Function(a) a.Selected).Count

            For Each filterDataItem As FilterDataItem In FilterDataAlarmList
                Dim alarmEventItemList = AlarmEventList.Where(Function(a) a.IsCheckedEvent).ToList
                ' An entry is selected when any checked item shares its non-empty MatchingListId
                ' or its non-empty EventItemValue. Example: a checked item with MatchingListId "A"
                ' selects the entry "A", while an entry with EventItemValue "x" is deselected
                ' unless some checked item also has "x".
                If alarmEventItemList IsNot Nothing AndAlso (alarmEventItemList.Where(Function(a) Not String.IsNullOrEmpty(a.MatchingListId) AndAlso a.MatchingListId.Equals(filterDataItem.MatchingListId)).Any OrElse alarmEventItemList.Where(Function(a) Not String.IsNullOrEmpty(a.EventItemValue) AndAlso a.EventItemValue.Equals(filterDataItem.EventItemValue)).Any) Then
                    filterDataItem.Selected = True
                Else
                    filterDataItem.Selected = False
                End If
            Next

        End If

        OnChangeFilterDataItemList()
    End Sub

    ''' <summary>
    ''' Updates the filter display state and raises OnHandleFilterControlChanged when the selection count changed.
    ''' </summary>
    Private Sub OnChangeFilterDataItemList()

        ' True when at least one entry is selected; a Nothing list gives False.
        IsDisplayFilterData = If(FilterDataAlarmList IsNot Nothing, FilterDataAlarmList.Where(Function(a) a.Selected).Any, False)

        ' Example: snapshot 1, now 2 selected, so the event is raised. If one selection is swapped
        ' for another, the count stays equal and no event is raised.
        If FilterDataAlarmList IsNot Nothing AndAlso SelectedFilterItemCount <> FilterDataAlarmList.Where(Function(a) a.Selected).Count Then AddOrRemoveFilterDataItem()

    End Sub

    ''' <summary>
    ''' Overridable hook; the base version only raises OnHandleFilterControlChanged.
    ''' </summary>
    Public Overridable Sub AddOrRemoveFilterDataItem()
        RaiseEvent OnHandleFilterControlChanged()
    End Sub

    ''' <summary>
    ''' The parameter shadows the type name, so FilterDataItem inside this method means the entry
    ''' passed in. Any list entry or alarm item matching its EventItemValue or MatchingListId is
    ''' cleared.
    ''' </summary>
    Public Overridable Sub ClearFilterDataItem(FilterDataItem As FilterDataItem)

        If FilterDataAlarmList IsNot Nothing Then
            SelectedFilterItemCount = FilterDataAlarmList.Where(Function(a) a.Selected).Count

            For Each filterItemData In FilterDataAlarmList
                If (Not String.IsNullOrEmpty(filterItemData.EventItemValue) AndAlso filterItemData.EventItemValue.Equals(FilterDataItem.EventItemValue)) OrElse (Not String.IsNullOrEmpty(filterItemData.MatchingListId) AndAlso filterItemData.MatchingListId.Equals(FilterDataItem.MatchingListId)) Then
                    filterItemData.Selected = False
                End If
            Next

        End If

        If AlarmEventList IsNot Nothing Then
            For Each alarmEvent In AlarmEventList
                If (Not String.IsNullOrEmpty(alarmEvent.EventItemValue) AndAlso alarmEvent.EventItemValue.Equals(FilterDataItem.EventItemValue)) OrElse (Not String.IsNullOrEmpty(alarmEvent.MatchingListId) AndAlso alarmEvent.MatchingListId.Equals(FilterDataItem.MatchingListId)) Then
                    ' The flag is set only for the duration of the uncheck and reset straight
                    ' after, so it is visible only to whatever the IsCheckedEvent change triggers
                    ' on the item.
                    alarmEvent.FlagNotUpdateFilterDataItem = True
                    alarmEvent.IsCheckedEvent = False
                    alarmEvent.FlagNotUpdateFilterDataItem = False
                End If
            Next
        End If

        ' Compares against the snapshot taken before the deselection, so removing a selected entry
        ' raises OnHandleFilterControlChanged.
        OnChangeFilterDataItemList()
    End Sub

    ''' <summary>
    ''' Empty overridable hook; Dispose does not call it.
    ''' </summary>
    Public Overridable Sub Disposing()

    End Sub
    ''' <summary>
    ''' Does nothing to the items until FilterDataAlarmList exists. A Nothing list unchecks every
    ''' item and deselects every entry, and an item or entry is selected when the list contains its
    ''' MatchingListId or EventItemValue.
    ''' </summary>
    Public Sub PresetFilterItemSelectionChanged(matchingList As List(Of String))
        If FilterDataAlarmList IsNot Nothing Then
            For Each alarmEvent In AlarmEventList
                alarmEvent.IsCheckedEvent = False
                If matchingList IsNot Nothing AndAlso (matchingList.Contains(alarmEvent.MatchingListId) OrElse matchingList.Contains(alarmEvent.EventItemValue)) Then
                    alarmEvent.IsCheckedEvent = True
                Else
                    alarmEvent.IsCheckedEvent = False
                End If
            Next
            For Each filterDataItem As FilterDataItem In FilterDataAlarmList
                filterDataItem.Selected = False
                If matchingList IsNot Nothing AndAlso (matchingList.Contains(filterDataItem.MatchingListId) OrElse matchingList.Contains(filterDataItem.EventItemValue)) Then
                    filterDataItem.Selected = True
                Else
                    filterDataItem.Selected = False
                End If
            Next
        End If

        ' The snapshot is taken after Selected is set, so the counts match and
        ' OnChangeFilterDataItemList only updates IsDisplayFilterData and the border; it raises no
        ' filter-changed event.
        If FilterDataAlarmList IsNot Nothing Then SelectedFilterItemCount = FilterDataAlarmList.Where(Function(a) a.Selected).Count

        OnChangeFilterDataItemList()
    End Sub
#End Region

#Region "DisposeMethod"
    ''' <summary>
    ''' Dispose method. Removes handler for AlarmEventItem and disposes of the AlarmEventList and FilterDataAlarmList.
    ''' </summary>
    ''' <param name="disposing">Boolean value indicating whether to dispose managed resources.</param>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' After the first call, later calls skip all cleanup.
        If Not Me._DisposedValue Then
            If disposing Then
                ' Unsubscribes before disposing the items so no selection change reaches this
                ' object during teardown.
                RemoveHandlerForAlarmEventItem()
                If AlarmEventList IsNot Nothing Then
                    For Each alarmEventItem As AlarmEventItem In AlarmEventList
                        alarmEventItem.Dispose()
                    Next
                    AlarmEventList.Clear()
                    ' Clearing through the property raises PropertyChanged with the collection now
                    ' Nothing.
                    AlarmEventList = Nothing
                End If
                If FilterDataAlarmList IsNot Nothing Then
                    For Each filterDataItem As FilterDataItem In FilterDataAlarmList
                        filterDataItem.Dispose()
                    Next

                    FilterDataAlarmList.Clear()
                    FilterDataAlarmList = Nothing

                End If
            End If

        End If
        ' Marked disposed even when disposing is False, so managed cleanup can never run
        ' afterwards.
        Me._DisposedValue = True
    End Sub

    ''' <summary>
    ''' Disposes the current object by calling the Dispose method with the disposing parameter set to True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(Disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector that no finalization is needed for this instance.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
