' Defines the data item for a vehicle alarm and its per-image details, along with the face,
' occupancy and "other" sections of an alarm filter, each built on SectionAlarmEvent. In the face
' section, WatchlistItem holds either a placeholder picture with an empty MatchingListId or a
' registered face chosen through ConditionSearchModel, which reports the choice through its
' OnHandleSetWatchlistItem event. CurrentBase64String records the last applied picture, and
' UpdateStatusButton compares it with the new picture, so the watchlist fields must be written
' before UpdateStatusButton runs and CurrentBase64String only after it. Presets are written and
' restored through PastEventUserPresetData. Each Dispose releases the objects this class owns
' before calling the base Dispose.
Imports System.Collections.ObjectModel

''' <summary>
''' Adds vehicle fields to AlarmEventItem. Only ItemContentTooltips and IsShowTooltip raise
''' PropertyChanged, so changing any other property after binding does not refresh the view.
''' </summary>
<Serializable()>
Public Class VehicleAlarmEventItem
    Inherits AlarmEventItem

    ''' <summary>
    ''' Owned by this item: Dispose disposes each entry before dropping the collection.
    ''' </summary>
    Private _ItemContentTooltips As ObservableCollection(Of DetailVehicleMatchingItem)
    Public Property ItemContentTooltips() As ObservableCollection(Of DetailVehicleMatchingItem)
        Get
            Return _ItemContentTooltips
        End Get
        Set(value As ObservableCollection(Of DetailVehicleMatchingItem))
            _ItemContentTooltips = value
            OnPropertyChanged("ItemContentTooltips")
        End Set
    End Property

    Private _IsShowTooltip As Boolean
    Public Property IsShowTooltip() As Boolean
        Get
            Return _IsShowTooltip
        End Get
        Set(value As Boolean)
            _IsShowTooltip = value
            OnPropertyChanged("IsShowTooltip")
        End Set
    End Property

    ''' <summary>
    ''' On Dispose this list is only cleared and set to Nothing; its entries are not disposed.
    ''' </summary>
    Private _Cameras As List(Of CameraSectionItem)
    Public Property Cameras() As List(Of CameraSectionItem)
        Get
            Return _Cameras
        End Get
        Set(value As List(Of CameraSectionItem))
            _Cameras = value
        End Set
    End Property
    Private _MatchingListName As String
    Public Property MatchingListName() As String
        Get
            Return _MatchingListName
        End Get
        Set(value As String)
            _MatchingListName = value
        End Set
    End Property
    Private _Thumbnailkey As String
    Public Property Thumbnailkey() As String
        Get
            Return _Thumbnailkey
        End Get
        Set(value As String)
            _Thumbnailkey = value
        End Set
    End Property

    Private _VehicleType As String
    Public Property VehicleType() As String
        Get
            Return _VehicleType
        End Get
        Set(value As String)
            _VehicleType = value
        End Set
    End Property
    Private _VehicleColor As String
    Public Property VehicleColor() As String
        Get
            Return _VehicleColor
        End Get
        Set(value As String)
            _VehicleColor = value
        End Set
    End Property
    Private _Diretion As String
    Public Property Diretion() As String
        Get
            Return _Diretion
        End Get
        Set(value As String)
            _Diretion = value
        End Set
    End Property
    Private _Other As String
    Public Property Other() As String
        Get
            Return _Other
        End Get
        Set(value As String)
            _Other = value
        End Set
    End Property
    Private _DayNight As String
    Public Property DayNight() As String
        Get
            Return _DayNight
        End Get
        Set(value As String)
            _DayNight = value
        End Set
    End Property

    ''' <summary>
    ''' Owned by this item: Dispose disposes each entry before dropping the list.
    ''' </summary>
    Private _VehicleImageList As List(Of VehicleImageIDAlarm)
    Public Property VehicleImageList() As List(Of VehicleImageIDAlarm)
        Get
            Return _VehicleImageList
        End Get
        Set(value As List(Of VehicleImageIDAlarm))
            _VehicleImageList = value
        End Set
    End Property
    ''' <summary>
    ''' The fields are still Nothing at this point, so both branches run and a new item always
    ''' starts with empty, non-Nothing collections that callers can add to directly. The backing
    ''' field is written so that construction raises no PropertyChanged.
    ''' </summary>
    Public Sub New()
        If _ItemContentTooltips Is Nothing Then
            _ItemContentTooltips = New ObservableCollection(Of DetailVehicleMatchingItem)()
        End If
        If VehicleImageList Is Nothing Then
            VehicleImageList = New List(Of VehicleImageIDAlarm)()
        End If
    End Sub
    ''' <summary>
    ''' Disposes the owned child objects, then clears and drops the lists and strings, and calls the
    ''' base Dispose last. Each list is set to Nothing after use, so a second call skips the list
    ''' steps.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If ItemContentTooltips IsNot Nothing Then
            For Each matchingItem As DetailVehicleMatchingItem In ItemContentTooltips
                matchingItem.Dispose()
            Next
            ' Setting the collection through the property raises PropertyChanged with Nothing, so
            ' bindings release it.
            ItemContentTooltips.Clear()
            ItemContentTooltips = Nothing
        End If
        If Cameras IsNot Nothing Then
            Cameras.Clear()
            Cameras = Nothing
        End If
        If VehicleImageList IsNot Nothing Then
            For Each obj In VehicleImageList
                obj.Dispose()
            Next
            VehicleImageList.Clear()
            VehicleImageList = Nothing
        End If
        Me.MatchingListName = Nothing
        Me.Thumbnailkey = Nothing
        Me.VehicleType = Nothing
        Me.VehicleColor = Nothing
        Me.Diretion = Nothing
        Me.Other = Nothing
        Me.DayNight = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' Holds one image id, its thumbnail key and the vehicle's box (X, Y, width, height). All of these
''' are kept as unparsed strings.
''' </summary>
Public Class VehicleImageIDAlarm
    Implements IDisposable

    Private _ImageId As String
    Public Property ImageId() As String
        Get
            Return _ImageId
        End Get
        Set(value As String)
            _ImageId = value
        End Set
    End Property
    Private _ThumbnailKey As String
    Public Property ThumbnailKey() As String
        Get
            Return _ThumbnailKey
        End Get
        Set(value As String)
            _ThumbnailKey = value
        End Set
    End Property

    Private _VehicleCoordinateX As String
    Public Property VehicleCoordinateX() As String
        Get
            Return _VehicleCoordinateX
        End Get
        Set(value As String)
            _VehicleCoordinateX = value
        End Set
    End Property
    Private _VehicleCoordinateY As String
    Public Property VehicleCoordinateY() As String
        Get
            Return _VehicleCoordinateY
        End Get
        Set(value As String)
            _VehicleCoordinateY = value
        End Set
    End Property
    Private _VehicleWidth As String
    Public Property VehicleWidth() As String
        Get
            Return _VehicleWidth
        End Get
        Set(value As String)
            _VehicleWidth = value
        End Set
    End Property
    Private _VehicleHeight As String
    Public Property VehicleHeight() As String
        Get
            Return _VehicleHeight
        End Get
        Set(value As String)
            _VehicleHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Makes repeated Dispose calls do nothing after the first one.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' The class declares no finalizer, so disposing is True on every path shown; a False call
    ''' would only set the flag.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                Me.VehicleCoordinateX = Nothing
                Me.VehicleCoordinateY = Nothing
                Me.VehicleWidth = Nothing
                Me.VehicleHeight = Nothing
                Me.ImageId = Nothing
                Me.ThumbnailKey = Nothing
            End If
            Me._DisposedValue = True
        End If
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has already run, so finalization is no longer needed.
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' Face section of the alarm filter, with two tabs: 0 for the watchlist picture and 1 for alarm
''' categories, as RestorePresetFaceSearch assigns them.
''' </summary>
<Serializable()>
Public Class SectionFaceAlarmViewModel
    Inherits SectionAlarmEvent

    ''' <summary>
    ''' The attribute keeps the event's subscribers out of serialization.
    ''' </summary>
    <NonSerialized()>
    Public Event OnHandleFilterEvent()

    Private _FaceRegisteredItem As FaceRegisteredItem

    ''' <summary>
    ''' Holds the selected face. The placeholder picture gender_unknown_2 with an empty
    ''' MatchingListId means no face is chosen.
    ''' </summary>
    Private _WatchlistItem As AlarmEventItem
    Public Property WatchlistItem() As AlarmEventItem
        Get
            Return _WatchlistItem
        End Get
        Set(value As AlarmEventItem)
            _WatchlistItem = value
            OnPropertyChanged("WatchlistItem")
        End Set
    End Property
    ''' <summary>
    ''' Every assignment raises OnHandleFilterEvent, even when the value is unchanged, so
    ''' subscribers refilter each time.
    ''' </summary>
    Private _SelectedFaceAlarmTab As Integer
    Public Property SelectedFaceAlarmTab() As Integer
        Get
            Return _SelectedFaceAlarmTab
        End Get
        Set(value As Integer)
            _SelectedFaceAlarmTab = value
            OnPropertyChanged("SelectedFaceAlarmTab")
            RaiseEvent OnHandleFilterEvent()
        End Set
    End Property

    ''' <summary>
    ''' Starts on the picture view with the category view hidden.
    ''' </summary>
    Private _IsDisplayFacePicture As Boolean = True
    Public Property IsDisplayFacePicture() As Boolean
        Get
            Return _IsDisplayFacePicture
        End Get
        Set(value As Boolean)
            _IsDisplayFacePicture = value
            OnPropertyChanged("IsDisplayFacePicture")
        End Set
    End Property
    Private _IsDisplayFaceCategory As Boolean = False
    Public Property IsDisplayFaceCategory() As Boolean
        Get
            Return _IsDisplayFaceCategory
        End Get
        Set(value As Boolean)
            _IsDisplayFaceCategory = value
            OnPropertyChanged("IsDisplayFaceCategory")
        End Set
    End Property

    Private _IsBodyContentWatchlist As Boolean
    Public Property IsBodyContentWatchlist() As Boolean
        Get
            Return _IsBodyContentWatchlist
        End Get
        Set(value As Boolean)
            _IsBodyContentWatchlist = value
            OnPropertyChanged("IsBodyContentWatchlist")
        End Set
    End Property
    Private _IsBodyContentCategoryType As Boolean
    Public Property IsBodyContentCategoryType() As Boolean
        Get
            Return _IsBodyContentCategoryType
        End Get
        Set(value As Boolean)
            _IsBodyContentCategoryType = value
            OnPropertyChanged("IsBodyContentCategoryType")
        End Set
    End Property

    ''' <summary>
    ''' Holds the last applied picture and is read by UpdateStatusButton. It raises no change
    ''' notification.
    ''' </summary>
    Private _CurrentBase64String As String = String.Empty
    Public Property CurrentBase64String() As String
        Get
            Return _CurrentBase64String
        End Get
        Set(value As String)
            _CurrentBase64String = value
        End Set
    End Property

    Private _FaceAlarmEventItem As FaceAlarmEventItem
    Public Property FaceAlarmEventItem() As FaceAlarmEventItem
        Get
            Return _FaceAlarmEventItem
        End Get
        Set(value As FaceAlarmEventItem)
            _FaceAlarmEventItem = value
            OnPropertyChanged("FaceAlarmEventItem")
        End Set
    End Property

    ''' <summary>
    ''' Not serialized. This class owns it: it subscribes SetFaceWatchingImage to it and disposes it
    ''' in CreateFaceImageAlarmEvent and ReleaseMemoryObject.
    ''' </summary>
    <NonSerialized()>
    Private _ConditionSearchModel As ConditionSearchViewModel
    Public Property ConditionSearchModel() As ConditionSearchViewModel
        Get
            Return _ConditionSearchModel
        End Get
        Set(value As ConditionSearchViewModel)
            _ConditionSearchModel = value
            OnPropertyChanged("ConditionSearchModel")
        End Set
    End Property

    Public Sub New()
        SectionEventType = Constants.SystemType.Face
    End Sub

    ''' <summary>
    ''' A Nothing list does nothing at all, not even a watchlist reset. Otherwise the method resets
    ''' the watchlist and search model, then rebuilds AlarmEventList with one unchecked item for
    ''' each non-empty name, using the name as both label and value. For example, {"A", "", "A"}
    ''' gives two "A" items, since duplicates are kept.
    ''' </summary>
    Public Sub CreateCategoryTypeFaceAlarmEvent(ByVal alarmEventTypes As List(Of String))

        If alarmEventTypes IsNot Nothing Then
            CreateFaceImageAlarmEvent()
            If Me.AlarmEventList Is Nothing Then
                Me.AlarmEventList = New ObservableCollection(Of AlarmEventItem)()
            End If
            Me.AlarmEventList.Clear()
            For Each alarmEventType As String In alarmEventTypes
                If Not String.IsNullOrEmpty(alarmEventType) Then
                    Me.AlarmEventList.Add(New AlarmEventItem() With {
                           .AlarmType = Constants.SystemType.Face,
                           .IsCheckedEvent = False,
                           .EventItemName = alarmEventType,
                           .EventItemValue = alarmEventType
                                      })
                End If
            Next
            MyBase.AddHandlerForAlarmEventItem()
        End If
    End Sub

    ''' <summary>
    ''' Reads the server's alarm types. The reply is used only when Status is exactly "true"
    ''' (case-sensitive) and the result lists exist. Names come from every entry whose Section
    ''' equals the lower-cased Face enum name, with empty names dropped. If no names are found,
    ''' AlarmEventList is left as it was. Any exception, including one from a Nothing Section or a
    ''' Nothing AlarmTypeNames, is logged and stops the whole update.
    ''' </summary>
    Public Sub GetAlarmType()
        Try
            Dim responserInfo = RequestAPI.GetInstance().GetSystemInfo()
            Dim alarmEventTypes = New List(Of String)()
            If responserInfo IsNot Nothing AndAlso responserInfo.StatusBody IsNot Nothing AndAlso "true".Equals(responserInfo.StatusBody.Status) AndAlso responserInfo.ResultBody IsNot Nothing AndAlso responserInfo.ResultBody.AlarmTypeList IsNot Nothing Then
                Dim alarmTypes = responserInfo.ResultBody.AlarmTypeList
                If alarmTypes IsNot Nothing Then
                    For Each item In alarmTypes
                        If item.Section.Equals(Constants.SystemType.Face.ToString().ToLower()) Then
                            Dim filterItemValueList = item.AlarmTypeNames.Where(Function(x) Not String.IsNullOrEmpty(x)).ToList()
                            If filterItemValueList IsNot Nothing AndAlso filterItemValueList.Any() Then
                                alarmEventTypes.AddRange(filterItemValueList)
                            End If
                        End If
                    Next
                End If
            End If

            If alarmEventTypes.Any() Then
                CreateCategoryTypeFaceAlarmEvent(alarmEventTypes)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces WatchlistItem with the placeholder and makes CurrentBase64String match it. The old
    ''' search model is unhooked before it is disposed so it cannot call back into this object. The
    ''' new model loads its initial registered-face list before the handler is attached.
    ''' </summary>
    Private Sub CreateFaceImageAlarmEvent()
        WatchlistItem = New AlarmEventItem() With {
                    .BitmapWatchlistItem = BitmapToImageSource(My.Resources.gender_unknown_2),
                    .base64Watchlist = ConvertBitmapToBase64(My.Resources.gender_unknown_2),
                    .MatchingListId = String.Empty,
                    .AlarmType = Constants.SystemType.Face
        }
        CurrentBase64String = WatchlistItem.base64Watchlist
        If _ConditionSearchModel IsNot Nothing Then
            RemoveHandler Me._ConditionSearchModel.OnHandleSetWatchlistItem, AddressOf SetFaceWatchingImage
            _ConditionSearchModel.Dispose()
        End If
        _ConditionSearchModel = New ConditionSearchViewModel(Constants.PluginWorkspaceType.EventMonitor, False)
        _ConditionSearchModel.FaceRegisteredSearchResult(False, False) 'get initial list face registered  
        AddHandler Me._ConditionSearchModel.OnHandleSetWatchlistItem, AddressOf SetFaceWatchingImage
    End Sub

    Public Sub RemoveFilterDataItem(ByVal filterDataItem As FilterDataItem)
        MyBase.ClearFilterDataItem(filterDataItem)
    End Sub

    ''' <summary>
    ''' The base reset runs first. UpdateStatusButton then compares the old CurrentBase64String with
    ''' the placeholder: if a face had been chosen, the strings differ and AddOrRemoveFilterDataItem
    ''' runs; if the placeholder was already shown, nothing is toggled.
    ''' </summary>
    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
        WatchlistItem = New AlarmEventItem() With {
                    .base64Watchlist = ConvertBitmapToBase64(My.Resources.gender_unknown_2),
                    .BitmapWatchlistItem = BitmapToImageSource(My.Resources.gender_unknown_2),
                    .MatchingListId = String.Empty,
                    .AlarmType = Constants.SystemType.Face
                    }
        UpdateStatusButton()
        CurrentBase64String = WatchlistItem.base64Watchlist
    End Sub

    ''' <summary>
    ''' Handler for ConditionSearchModel.OnHandleSetWatchlistItem. A Nothing face is ignored.
    ''' </summary>
    Private Sub SetFaceWatchingImage(ByVal faceRegisteredItem As FaceRegisteredItem)
        If faceRegisteredItem IsNot Nothing Then
            SetWatchlistItem(faceRegisteredItem.Base64FaceImage, faceRegisteredItem.MatchingListId)
        End If
    End Sub

    ''' <summary>
    ''' Requires WatchlistItem to be non-Nothing. The fields are updated first so that
    ''' UpdateStatusButton sees the new picture against the old CurrentBase64String. Choosing the
    ''' same face twice therefore toggles the filter item only the first time. The border is redrawn
    ''' last.
    ''' </summary>
    Public Sub SetWatchlistItem(ByVal base64FaceRegisteredItem As String, matchinglistId As String)
        WatchlistItem.MatchingListId = matchinglistId 'String id of face matching list
        WatchlistItem.base64Watchlist = base64FaceRegisteredItem
        WatchlistItem.BitmapWatchlistItem = Base64ToImage(base64FaceRegisteredItem)

        UpdateStatusButton()
        CurrentBase64String = base64FaceRegisteredItem
        ReDrawBorderFilterControl()
    End Sub

    ''' <summary>
    ''' Puts the placeholder back, the same way ResetValueToDefault does, but without the base reset
    ''' or a border redraw. Does nothing if WatchlistItem is Nothing.
    ''' </summary>
    Public Sub ClearImageWatchlist()
        If WatchlistItem IsNot Nothing Then
            WatchlistItem.MatchingListId = String.Empty 'String id of face matching list
            WatchlistItem.base64Watchlist = ConvertBitmapToBase64(My.Resources.gender_unknown_2)
            WatchlistItem.BitmapWatchlistItem = BitmapToImageSource(My.Resources.gender_unknown_2)

            UpdateStatusButton()
            CurrentBase64String = WatchlistItem.base64Watchlist
        End If
    End Sub

    ''' <summary>
    ''' Calls the base AddOrRemoveFilterDataItem only when the picture actually changed. Because
    ''' VB's = on strings treats Nothing and "" as equal, going from Nothing to "" counts as no
    ''' change.
    ''' </summary>
    Private Sub UpdateStatusButton()
        If Not CurrentBase64String = WatchlistItem.base64Watchlist Then
            MyBase.AddOrRemoveFilterDataItem()
        End If
    End Sub
    ''' <summary>
    ''' Runs the registered-face search with False whenever a search model exists; otherwise does
    ''' nothing.
    ''' </summary>
    Public Sub GetFaceMatching(ByVal isSearchButtonClicked As Boolean)
        If ConditionSearchModel IsNot Nothing Then
            ConditionSearchModel.SearchFaceRegistered(False)
        End If
    End Sub

    ''' <summary>
    ''' RemoveHandler followed by AddHandler leaves exactly one subscription, however often this is
    ''' called. The bitmap is rebuilt only when the base64 text exists and the image is missing.
    ''' </summary>
    Public Sub InitFaceAlarmEventPastEventTab()
        MyBase.AddHandlerForAlarmEventItem()
        If ConditionSearchModel IsNot Nothing Then
            RemoveHandler Me.ConditionSearchModel.OnHandleSetWatchlistItem, AddressOf SetFaceWatchingImage
            AddHandler Me.ConditionSearchModel.OnHandleSetWatchlistItem, AddressOf SetFaceWatchingImage
        End If
        If WatchlistItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(WatchlistItem.base64Watchlist) AndAlso WatchlistItem.BitmapWatchlistItem Is Nothing Then
            WatchlistItem.BitmapWatchlistItem = BaseViewModel.Base64ToImage(WatchlistItem.base64Watchlist)
        End If
    End Sub

    Public Sub CancelProcessingSearch()
        If Me.ConditionSearchModel IsNot Nothing Then
            Me.ConditionSearchModel.ClearFaceRegistrationData()
        End If
    End Sub

    ''' <summary>
    ''' The handler is removed before Dispose so the disposed model cannot call
    ''' SetFaceWatchingImage. Both properties are then set to Nothing, which raises PropertyChanged.
    ''' </summary>
    Private Sub ReleaseMemoryObject()
        If Me.WatchlistItem IsNot Nothing Then
            Me.WatchlistItem.Dispose()
            Me.WatchlistItem = Nothing
        End If

        If Me.ConditionSearchModel IsNot Nothing Then
            RemoveHandler Me.ConditionSearchModel.OnHandleSetWatchlistItem, AddressOf SetFaceWatchingImage
            ConditionSearchModel.Dispose()
            ConditionSearchModel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes the current face filter into the preset passed in, whose FacePreset and
    ''' ItemSelectList must already exist. The picture view copies the id and the base64 picture.
    ''' The category view appends the EventItemValue of each selected filter item without clearing
    ''' earlier entries. If neither view is shown, nothing is written.
    ''' </summary>
    Public Sub AddNewPresetFaceSearch(ByRef userPresetData As PastEventUserPresetData)
        If Me.IsDisplayFacePicture Then
            userPresetData.FacePreset.MatChingId = WatchlistItem.MatchingListId
            userPresetData.FacePreset.Base64Watchlist = WatchlistItem.base64Watchlist
        ElseIf Me.IsDisplayFaceCategory Then
            Dim selectedFilterDataItemList = FilterDataAlarmList.Where(Function(x) x.Selected).ToList()
            For Each selectedFilterDataItem In selectedFilterDataItemList
                userPresetData.FacePreset.ItemSelectList.Add(selectedFilterDataItem.EventItemValue)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The tab is derived from the preset: for example, two saved category names give tab 1, and an
    ''' empty list gives tab 0. Setting the tab raises OnHandleFilterEvent. Nothing happens while
    ''' WatchlistItem is Nothing.
    ''' </summary>
    Public Sub RestorePresetFaceSearch(presetData As PastEventUserPresetData)
        If WatchlistItem IsNot Nothing Then
            Me.SelectedFaceAlarmTab = IIf(presetData.FacePreset.ItemSelectList.Count > 0, 1, 0)
            Select Case Me.SelectedFaceAlarmTab
                Case SectionFaceAlarmTab.WatchlistAlarmTab
                    Me.IsDisplayFacePicture = True
                    Me.IsDisplayFaceCategory = False
                    ' The branch is chosen by whether FacePreset.MatchingListId is non-Nothing,
                    ' while the values applied come from MatChingId and Base64Watchlist.
                    If presetData.FacePreset.MatchingListId IsNot Nothing Then
                        Me.IsBodyContentWatchlist = True
                        Me.IsBodyContentCategoryType = False
                        WatchlistItem.MatchingListId = presetData.FacePreset.MatChingId
                        WatchlistItem.base64Watchlist = presetData.FacePreset.Base64Watchlist
                        CurrentBase64String = presetData.FacePreset.Base64Watchlist
                        ' CurrentBase64String was set to the same picture just above, so
                        ' UpdateStatusButton finds no change and the restore does not toggle the
                        ' filter item; only the image and the border are refreshed.
                        SetWatchlistItem(presetData.FacePreset.Base64Watchlist, presetData.FacePreset.MatChingId)
                        PresetFilterItemSelectionChanged(Nothing)
                    Else
                        Me.IsBodyContentWatchlist = False
                        Me.IsBodyContentCategoryType = False
                        WatchlistItem.base64Watchlist = String.Empty
                        If presetData.FacePreset.Base64Watchlist IsNot Nothing Then
                            WatchlistItem.BitmapWatchlistItem = BaseViewModel.Base64ToImage(presetData.FacePreset.Base64Watchlist)
                        End If
                        WatchlistItem.MatchingListId = String.Empty
                    End If
                Case SectionFaceAlarmTab.GeneralAlarmTab
                    Me.IsDisplayFacePicture = False
                    Me.IsDisplayFaceCategory = True
                    ' This tab is picked only when the list has entries, so this test holds
                    ' whenever this case runs. The selection is applied, the watchlist picture is
                    ' cleared, and the filter data is shown.
                    If presetData.FacePreset.ItemSelectList IsNot Nothing AndAlso presetData.FacePreset.ItemSelectList.Count > 0 Then
                        Me.IsBodyContentWatchlist = False
                        Me.IsBodyContentCategoryType = True
                        PresetFilterItemSelectionChanged(presetData.FacePreset.ItemSelectList)
                        WatchlistItem.base64Watchlist = String.Empty
                        WatchlistItem.BitmapWatchlistItem = Nothing
                        WatchlistItem.MatchingListId = String.Empty
                        IsDisplayFilterData = True
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Releases the watchlist item and search model before the base class disposes.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ReleaseMemoryObject()
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' Occupancy section of the alarm filter; the constructor marks it as PeopleCount.
''' </summary>
Public Class SectionOccupancyAlarmViewModel
    Inherits SectionAlarmEvent

    Public Sub New()
        SectionEventType = Constants.SystemType.PeopleCount
    End Sub

    ''' <summary>
    ''' The list and each of its entries must be non-Nothing, or For Each or Equals throws. Only the
    ''' exact, case-sensitive "Occupancy detection" is kept, labelled with the localized
    ''' OccupancyTitle. For example, {"Occupancy detection", "Crowd"} gives one item, and a repeated
    ''' name gives repeated items.
    ''' </summary>
    Public Sub CreateOccupancyAlarmEvent(ByVal alarmEventTypes As List(Of String))
        If Me.AlarmEventList Is Nothing Then
            Me.AlarmEventList = New ObservableCollection(Of AlarmEventItem)()
        End If
        Me.AlarmEventList.Clear()

        For Each alarmEventType As String In alarmEventTypes
            Dim alarmEvent As AlarmEventItem = Nothing
            If alarmEventType.Equals("Occupancy detection") Then
                alarmEvent = New AlarmEventItem() With {
                    .AlarmType = Constants.SystemType.PeopleCount,
                    .IsCheckedEvent = False,
                    .EventItemName = My.Resources.OccupancyTitle,
                    .EventItemValue = "Occupancy detection"
                }
                If alarmEvent IsNot Nothing Then
                    Me.AlarmEventList.Add(alarmEvent)
                End If
            End If
        Next
        ' The base class is called once the rebuilt list holds its items.
        MyBase.AddHandlerForAlarmEventItem()
    End Sub

    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
    End Sub

    Public Sub RemoveFilterDataItem(ByVal filterDataItem As FilterDataItem)
        MyBase.ClearFilterDataItem(filterDataItem)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' "Other" section of the alarm filter. It only sets its type and passes reset, removal and
''' disposal to SectionAlarmEvent.
''' </summary>
<Serializable()>
Public Class SectionOtherAlarmViewModel
    Inherits SectionAlarmEvent

    Public Sub New()
        SectionEventType = Constants.SystemType.Other
    End Sub

    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
    End Sub

    Public Sub RemoveFilterDataItem(ByVal filterDataItem As FilterDataItem)
        MyBase.ClearFilterDataItem(filterDataItem)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
