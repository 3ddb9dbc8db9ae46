' Backs a vehicle watchlist setup screen: it loads the server's vehicle matching lists into
' VehicleItems, mirrors the selected item into bindable edit properties, and writes edits back
' onto that item. Selecting an item runs SelectedChangeItem, which fills the edit properties while
' IsCheckedChangeData is False so that loading does not count as an edit. After that, the edit
' setters call SetPropertiesChangeForItemSelected to copy their value onto the item and set
' IsChangedData. Camera check events, VehicleParam type and color events and thumbnail attribute
' lookups also feed the selected item. SaveDataChanged validates the items, sends queued
' deletions, posts new lists and updates edited ones, then reports counts. Dispose detaches the
' handlers added in the constructor and releases the camera model and VehicleParam.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class VehiclewatchlistViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public so other code can raise notifications for this view model. Every setter here passes
    ''' its own property name as a literal string, so renaming a property means changing that string
    ''' too.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#Region "Private Properties"
    ''' <summary>
    ''' Upper bound for Remarks. The Remarks setter shows the limit message and keeps only this many
    ''' characters, so a 260-character remark becomes its first 250 characters.
    ''' </summary>
    Private Const RemarkMaxLength = 250
    ''' <summary>
    ''' Items removed from VehicleItems that await deletion on the server. RemoveVehicleWachlistItem
    ''' appends to it, and DeleteItemVehicleWatchlist drains and clears it during SaveDataChanged.
    ''' Items without a MatchingListId are dropped there without a server call.
    ''' </summary>
    Private DeleteVehicleDataItems As List(Of VehicleWatchlistItem) = Nothing
    ''' <summary>
    ''' While False, edits to the bindable properties are still copied onto the selected item but do
    ''' not set IsChangedData. SelectedChangeItem turns it off while it loads an item's values and
    ''' back on at the end. ChangeDataForItemSelected assigns its current value to IsChangedData
    ''' directly.
    ''' </summary>
    Private IsCheckedChangeData As Boolean = True
    ''' <summary>
    ''' Last attribute row built or reused by CreateNewFeatureItemAttribute. ReleaseMemoryObject
    ''' disposes it.
    ''' </summary>
    Dim _AttributeItem As AttributeItem
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Watchlist items shown in the list. GetVehicleMatchingFromServer fills it, sorted by
    ''' MatchingListName, and AddOrCopyWatchlistItem extends it.
    ''' </summary>
    Public Property VehicleItems As ObservableCollection(Of VehicleWatchlistItem)
        Get
            Return _VehicleItems
        End Get
        Set(value As ObservableCollection(Of VehicleWatchlistItem))
            _VehicleItems = value
            OnPropertyChanged("VehicleItems")
        End Set
    End Property
    Private _VehicleItems As ObservableCollection(Of VehicleWatchlistItem)

    Public Property VehicleItemSelected As VehicleWatchlistItem
        Get
            Return _VehicleItemSelected
        End Get
        Set(value As VehicleWatchlistItem)
            _VehicleItemSelected = value
            OnPropertyChanged("VehicleItemSelected")
            ' Notifies first, then loads the new item into the edit properties through
            ' SelectedChangeItem. Assigning Nothing clears the edit fields and disables the
            ' feature area.
            SelectedChangeItem(_VehicleItemSelected)
        End Set
    End Property
    Private _VehicleItemSelected As VehicleWatchlistItem

    Public Property VehicleParam As VehicleParam
        Get
            Return _VehicleParam
        End Get
        Set(value As VehicleParam)
            _VehicleParam = value
            OnPropertyChanged("VehicleParam")
            ' Reassigning VehicleParam reuses the Color key, so it rewrites the selected item's
            ' DayNight from the current IsColorImageOnly.
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.Color)
        End Set
    End Property
    Private _VehicleParam As VehicleParam
    ''' <summary>
    ''' Visible only while a real sample image sits on an unsaved item. The thumbnail setter and
    ''' SaveDataChanged switch it.
    ''' </summary>
    Public Property VisibilityClearMenu As Visibility
        Get
            Return _VisibilityClearMenu
        End Get
        Set(value As Visibility)
            _VisibilityClearMenu = value
            OnPropertyChanged("VisibilityClearMenu")
        End Set
    End Property
    Private _VisibilityClearMenu As Visibility

    Public Property IsEnableMatching As Boolean
        Get
            Return _IsEnableMatching
        End Get
        Set(value As Boolean)
            _IsEnableMatching = value
            OnPropertyChanged("IsEnableMatching")
            ' Stored on the item as MatchingStatus text: True gives "enable", False gives
            ' "disable".
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsEnableMatching)
        End Set
    End Property
    Private _IsEnableMatching As Boolean


    Public Property WatchListName As String
        Get
            Return _WatchListName
        End Get
        Set(value As String)
            ' Names longer than 64 characters show the limit message and are cut to 64.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > 64 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistRemarkExceedMessage, My.Resources.Resources.MenuPluginSetup, Constants.MessageLayoutType.OKLayout), False, True)
                value = value.Substring(0, 64)
            End If
            _WatchListName = value
            OnPropertyChanged("WatchListName")
            ' Writes the name to both MatchingListName, which CreateBodyContentRequest sends to
            ' the server, and VehicleWatchlistName, which the list, the save checks and
            ' RemoveVehicleWachlistItem use.
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.WatchListName)
        End Set
    End Property
    Private _WatchListName As String

    ''' <summary>
    ''' Set True by ParseFeatureItemAttribute when the thumbnail lookup yields neither type nor
    ''' color and the NoAttribute placeholder row is shown. It is not copied to the item.
    ''' </summary>
    Public Property IsItalic As Boolean
        Get
            Return _IsItalic
        End Get
        Set(value As Boolean)
            _IsItalic = value
            OnPropertyChanged("IsItalic")
        End Set
    End Property
    Private _IsItalic As Boolean

    Public Property IsColorImageOnly As Boolean
        Get
            Return _IsColorImageOnly
        End Get
        Set(value As Boolean)
            _IsColorImageOnly = value
            OnPropertyChanged("IsColorImageOnly")
            ' Stored on the item as DayNight: True gives the monochrome parameter name, False
            ' gives the color one.
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.Color)
        End Set
    End Property
    Private _IsColorImageOnly As Boolean

    Public Property AlarmSensitivityValue As Integer
        Get
            Return _AlarmSensitivityValue
        End Get
        Set(value As Integer)
            _AlarmSensitivityValue = value
            OnPropertyChanged("AlarmSensitivityValue")
            ' Stored in the item's Similarity text. CreateBodyContentRequest later turns it into
            ' "high", "low" or "middle".
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.Similarity)
        End Set
    End Property
    Private _AlarmSensitivityValue As Integer

    Public Property IsCheckedExpiredDate As Boolean
        Get
            Return _IsCheckedExpiredDate
        End Get
        Set(value As Boolean)
            _IsCheckedExpiredDate = value
            ' Turning the expiry on with no date fills in a default two days ahead. This goes
            ' through ExpiredDate's setter, so the item receives the date before it receives the
            ' flag.
            If _IsCheckedExpiredDate AndAlso Not ExpiredDate.HasValue Then
                ExpiredDate = DateTime.Now.AddDays(2)
            End If

            OnPropertyChanged("IsCheckedExpiredDate")
            ' The expiry and delete keys also recompute the item's DeleteType through
            ' SetDeleteTypeForItemSelected.
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsCheckExpiredDate)
        End Set
    End Property
    Private _IsCheckedExpiredDate As Boolean

    Public Property ExpiredDate As Date?
        Get
            Return _ExpiredDate
        End Get
        Set(value As Date?)
            _ExpiredDate = value
            OnPropertyChanged("ExpiredDate")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.ExpiredDate)
        End Set
    End Property
    Private _ExpiredDate As Date?

    Public Property IsDisableMatching As Boolean
        Get
            Return _IsDisableMatching
        End Get
        Set(value As Boolean)
            _IsDisableMatching = value
            OnPropertyChanged("IsDisableMatching")
            ' Drives DeleteType: True makes the item's DeleteType "stop-matching", False makes it
            ' "physical".
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsDisableMatching)
        End Set
    End Property
    Private _IsDisableMatching As Boolean

    Public Property IsDeleteRegistration As Boolean
        Get
            Return _IsDeleteRegistration
        End Get
        Set(value As Boolean)
            _IsDeleteRegistration = value
            OnPropertyChanged("IsDeleteRegistration")
            ' Only copied to IsDeleteRegistrationItem. DeleteType follows IsDisableMatching, not
            ' this flag.
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsDeleteRegis)
        End Set
    End Property
    Private _IsDeleteRegistration As Boolean

    Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > RemarkMaxLength Then ' id : 53450
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistRemarkExceedMessage, My.Resources.Resources.VehicleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout), False, True)
                value = value.Substring(0, RemarkMaxLength)
            End If
            _Remarks = value
            OnPropertyChanged("Remarks")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.Remarks)
        End Set
    End Property
    Private _Remarks As String
    Public Property ImageVehicleThumbnail As ImageSource
        Get
            Return _ImageVehicleThumbnail
        End Get
        Set(value As ImageSource)
            _ImageVehicleThumbnail = value
            ' Setting Nothing leaves VisibilityClearMenu unchanged. Any other value must be a
            ' BitmapImage for the casts below and in IsDisableButton.
            If value IsNot Nothing Then
                ' Both placeholder resources are converted and compared byte for byte with the new
                ' image. The clear menu therefore shows only for an image that matches neither
                ' placeholder.
                Dim origimage As Byte() = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegisterRev))
                Dim newimage As Byte() = Utilities.ToBytes(CType(value, BitmapImage))
                Dim origimage1 As Byte() = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister))
                ' The clear menu appears only for a real sample on an item with no MatchingListId
                ' (never saved, or a copy carrying an empty id). A saved item keeps it hidden.
                If Not Enumerable.SequenceEqual(origimage, newimage) AndAlso Not Enumerable.SequenceEqual(origimage1, newimage) AndAlso
                    (VehicleItemSelected Is Nothing OrElse String.IsNullOrEmpty(VehicleItemSelected.MatchingListId)) Then
                    VisibilityClearMenu = Visibility.Visible
                Else
                    VisibilityClearMenu = Visibility.Collapsed
                End If
            End If
            OnPropertyChanged("ImageVehicleThumbnail")
            ' IsDisableButton is derived from this image, so its binding is refreshed here.
            OnPropertyChanged("IsDisableButton")
        End Set
    End Property
    Private _ImageVehicleThumbnail As ImageSource

    ''' <summary>
    ''' True when there is no thumbnail or when it equals one of the two placeholder images, meaning
    ''' no real vehicle sample is loaded. It is recomputed on every read by converting and comparing
    ''' the images.
    ''' </summary>
    Public ReadOnly Property IsDisableButton As Boolean
        Get
            If ImageVehicleThumbnail Is Nothing Then
                Return True
            Else
                Dim origimage1 As Byte() = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegisterRev))
                Dim origimage2 As Byte() = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister))
                Dim newimage As Byte() = Utilities.ToBytes(CType(ImageVehicleThumbnail, BitmapImage))
                If Enumerable.SequenceEqual(newimage, origimage1) OrElse
                    Enumerable.SequenceEqual(newimage, origimage2) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public Property CameraVehicleWatchlistModel As CameraSearchViewModel
        Get
            Return _CameraVehicleWatchlistModel
        End Get
        Set(value As CameraSearchViewModel)
            ' The constructor stores here the object returned by Utilities.DeepCopy for the
            ' passed-in model, then trims its camera and map lists.
            _CameraVehicleWatchlistModel = value
            OnPropertyChanged("CameraVehicleWatchlistModel")
        End Set
    End Property
    Private _CameraVehicleWatchlistModel As CameraSearchViewModel
    Public Property IsChangedData As Boolean
        Get
            Return _IsChangedData
        End Get
        Set(value As Boolean)
            _IsChangedData = value
            ' Only items already on the server (non-empty MatchingListId) switch to Edit.
            ' New and copied items keep their AddNew mark, so the save still posts them as additions.
            If _IsChangedData AndAlso VehicleItemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(VehicleItemSelected.MatchingListId) Then
                VehicleItemSelected.ModifiedTextType = Constants.ModifiedType.Edit
            End If

            OnPropertyChanged("IsChangedData")
        End Set
    End Property
    Private _IsChangedData As Boolean
    Public Property IsEnableFeatureItem As Boolean
        Get
            Return _IsEnableFeatureItem
        End Get
        Set(value As Boolean)
            _IsEnableFeatureItem = value
            OnPropertyChanged("IsEnableFeatureItem")

            ' Enabling or disabling the feature area also sets IsEdited on every vehicle type and
            ' color entry of VehicleParam.
            SetForegroundTextAll(_IsEnableFeatureItem)
        End Set
    End Property
    Private _IsEnableFeatureItem As Boolean

    Public Property RelationThumbnailParam As RelationThumbnailParam
        Get
            Return _RelationThumbnailParam
        End Get
        Set(value As RelationThumbnailParam)
            _RelationThumbnailParam = value
            OnPropertyChanged("RelationThumbnailParam")
        End Set
    End Property
    Private _RelationThumbnailParam As RelationThumbnailParam
    ''' <summary>
    ''' Attribute rows shown for the current sample. SelectedChangeItem copies them from the item,
    ''' and ParseFeatureItemAttribute rebuilds them and copies them back.
    ''' </summary>
    Public Property VehicleAttributes As ObservableCollection(Of AttributeItem)
        Get
            Return _VehicleAttributes
        End Get
        Set(value As ObservableCollection(Of AttributeItem))
            _VehicleAttributes = value
            OnPropertyChanged("VehicleAttributes")
        End Set
    End Property
    Private _VehicleAttributes As ObservableCollection(Of AttributeItem)

    Public Property IsHasVehicleAttribute As Boolean
        Get
            Return _IsHasVehicleAttribute
        End Get
        Set(value As Boolean)
            _IsHasVehicleAttribute = value
            OnPropertyChanged("IsHasVehicleAttribute")
        End Set
    End Property
    ''' <summary>
    ''' Starts True. ParseFeatureItemAttribute and ClearImageVehicleThumbnail set it False, and
    ''' DeselectAllFeatureItem sets it back to True.
    ''' </summary>
    Private _IsHasVehicleAttribute As Boolean = True


    ''' <summary>
    ''' Plain storage. Unlike the properties above, this one and the scroll flags below raise no
    ''' PropertyChanged, so a binding is not told when they change.
    ''' </summary>
    Public Property SelectedFilterItemCount As Integer
        Get
            Return _SelectedFilterItemCount
        End Get
        Set(value As Integer)
            _SelectedFilterItemCount = value
        End Set
    End Property

    Private _SelectedFilterItemCount As Integer = 0


    Public Property StopParentScrollMapContainer As Boolean
        Get
            Return _StopParentScrollMapContainer
        End Get
        Set(value As Boolean)
            _StopParentScrollMapContainer = value
        End Set
    End Property

    Private _StopParentScrollMapContainer As Boolean = True


    Public Property StopParentScrollCameraList As Boolean
        Get
            Return _StopParentScrollCameraList
        End Get
        Set(value As Boolean)
            _StopParentScrollCameraList = value
        End Set
    End Property

    Private _StopParentScrollCameraList As Boolean = True

    Public Property StopParentScrollMapList As Boolean
        Get
            Return _StopParentScrollMapList
        End Get
        Set(value As Boolean)
            _StopParentScrollMapList = value
        End Set
    End Property

    Private _StopParentScrollMapList As Boolean = True


    Public Property ColorIgnored As String
        Get
            Return _ColorIgnored
        End Get
        Set(value As String)
            _ColorIgnored = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to a resource text and likewise raises no change notification.
    ''' </summary>
    Private _ColorIgnored As String = My.Resources.Resources.VehicleNoteText


#End Region


    ''' <summary>
    ''' Sets defaults on backing fields directly so that no setter runs, then creates VehicleParam
    ''' and hooks its change event. When a camera model is given, it keeps only cameras that support
    ''' vehicles and maps holding one of them, and hooks their events. It finally loads the
    ''' watchlists from the server.
    ''' </summary>
    Public Sub New(cameraVehicleWatchlist As CameraSearchViewModel)
        ' A new instance starts with both fields Nothing, so these checks always create the
        ' collections.
        If _VehicleItems Is Nothing Then
            _VehicleItems = New ObservableCollection(Of VehicleWatchlistItem)
        End If

        If DeleteVehicleDataItems Is Nothing Then
            DeleteVehicleDataItems = New List(Of VehicleWatchlistItem)
        End If

        DeleteVehicleDataItems.Clear()

        ' No item is selected yet, so this only resets the flag and raises its notification.
        IsChangedData = False
        ' Set Default value
        _AlarmSensitivityValue = 1
        _ExpiredDate = DateTime.Now.AddDays(2)
        _IsDisableMatching = True
        ' The thumbnail starts as the VehicleRegister placeholder, which IsDisableButton treats as
        ' no sample.
        _ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister)
        ' Create Model
        AddHandleFeatureItem()
        If cameraVehicleWatchlist IsNot Nothing Then
            CameraVehicleWatchlistModel = CType(Utilities.DeepCopy(cameraVehicleWatchlist), CameraSearchViewModel)
            ' Start Fix ID 44695
            CameraVehicleWatchlistModel.IsExpandMapContainer = False
            CameraVehicleWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Both
            ' End 
            CameraVehicleWatchlistModel.CreateCameraSupportedList(Constants.PluginWorkspaceType.VehicleWatchlistMenu, Constants.SystemType.Vehicle)

            CameraVehicleWatchlistModel.TotalCameraSelected = 0

            ' Get Only Camera Supported
            Dim lstCameraInfoSupported As List(Of CameraViewModel) = GetOnlySupportedTypeForCamera(CameraVehicleWatchlistModel.CameraInfoList)

            CameraVehicleWatchlistModel.CameraInfoList = New ObservableCollection(Of CameraViewModel)(lstCameraInfoSupported)
            ' Example: of cameras A, B and C, if only B's Capability contains "vehicle", then only
            ' B stays in CameraInfoList and the available text ends in "(1)".
            CameraVehicleWatchlistModel.AvailableCameraText = String.Format("{0} ({1})", My.Resources.Resources.DisplayTextAvailableCameras, _CameraVehicleWatchlistModel.CameraInfoList.Count)
            Dim lstCameraTemp As List(Of CameraViewModel) = New List(Of CameraViewModel)
            ' Each remaining camera's check event goes to MenuMapCameraItemChecked, so checking a
            ' camera edits the selected item's camera list. RemoveHandleFeatureItem detaches these
            ' same handlers.
            For Each camera In _CameraVehicleWatchlistModel.CameraInfoList
                AddHandler camera.OnHandleMenuMapCameraItemChecked, AddressOf MenuMapCameraItemChecked
                lstCameraTemp.Add(camera)
            Next

            ' Handlers on SupportedCameraList only mark the data as changed.
            For Each item In _CameraVehicleWatchlistModel.SupportedCameraList
                AddHandler item.OnHandleSetDislayNumberCameraSelect, AddressOf SetIsChangeData
            Next

            ' Must run after CameraInfoList is filtered, because the map list is trimmed to maps
            ' containing one of those cameras.
            LoadMapItemByCamera(lstCameraTemp)
            _CameraVehicleWatchlistModel.SetDisplayNumberCameraSelect(True)
        End If

        ' Runs even without a camera model. A failed or empty response leaves VehicleItems empty.
        GetVehicleMatchingFromServer()
    End Sub

    ''' <summary>
    ''' Get only supported for camera
    ''' </summary>
    Public Function GetOnlySupportedTypeForCamera(ByVal CameraInfoList As ObservableCollection(Of CameraViewModel)) As List(Of CameraViewModel)
        Dim lstCameraSupported As List(Of CameraViewModel) = New List(Of CameraViewModel)
        If CameraInfoList Is Nothing Then
            Return lstCameraSupported
        End If

        For Each cameraItem In CameraInfoList
            If cameraItem.Capability IsNot Nothing Then
                ' The test uses the lowercased enum name, "vehicle".
                If cameraItem.Capability.Contains(Constants.SystemType.Vehicle.ToString.ToLower) Then
                    lstCameraSupported.Add(cameraItem)
                End If
            End If
        Next
        Return lstCameraSupported
    End Function

    ''' <summary>
    ''' Keeps each map once, as soon as any of its cameras is in lstCameraInfo. Example: a map with
    ''' cameras A and B where only B is supported is kept, and a map holding only unsupported
    ''' cameras is dropped. Does nothing when there is no map list.
    ''' </summary>
    Private Sub LoadMapItemByCamera(ByVal lstCameraInfo As List(Of CameraViewModel))
        If _CameraVehicleWatchlistModel.MaplocationItemList Is Nothing Then
            Exit Sub
        End If
        Dim lstMap As List(Of MapItemViewModel) = New List(Of MapItemViewModel)
        For Each mapItem In _CameraVehicleWatchlistModel.MaplocationItemList
            For Each mapCameraItem In mapItem.CameraItems
                Dim cameraItem As CameraViewModel = lstCameraInfo.FirstOrDefault(Function(a) a.CameraId.Equals(mapCameraItem.CameraId))
                If cameraItem IsNot Nothing Then
                    lstMap.Add(mapItem)
                    Exit For
                End If
            Next
        Next
        _CameraVehicleWatchlistModel.MaplocationItemList = New ObservableCollection(Of MapItemViewModel)(lstMap)
    End Sub

    ''' <summary>
    ''' Creates a fresh VehicleParam for the vehicle watchlist control and routes its item-changed
    ''' event to ChangeDataForItemSelected. It writes the backing field, so no Color key is written
    ''' to an item.
    ''' </summary>
    Private Sub AddHandleFeatureItem()
        _VehicleParam = New VehicleParam With {.ItemControlType = Constants.ControlParmeterType.VehicleWatchlist}
        AddHandler _VehicleParam.OnHandleItemChanged, AddressOf ChangeDataForItemSelected
    End Sub
    ''' <summary>
    ''' Undoes the constructor's handlers, then disposes the camera model and sets it to Nothing.
    ''' Because Dispose calls this before ReleaseMemoryObject, ReleaseMemoryObject then skips the
    ''' camera model. Errors are logged, not rethrown.
    ''' </summary>
    Private Sub RemoveHandleFeatureItem()
        Try
            RemoveHandler _VehicleParam.OnHandleItemChanged, AddressOf ChangeDataForItemSelected
            If _CameraVehicleWatchlistModel IsNot Nothing Then
                For Each cameraItem In _CameraVehicleWatchlistModel.CameraInfoList
                    RemoveHandler cameraItem.OnHandleMenuMapCameraItemChecked, AddressOf MenuMapCameraItemChecked
                Next

                For Each item In _CameraVehicleWatchlistModel.SupportedCameraList
                    RemoveHandler item.OnHandleSetDislayNumberCameraSelect, AddressOf SetIsChangeData
                Next
                CameraVehicleWatchlistModel.Dispose()
                CameraVehicleWatchlistModel = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Copies VehicleParam's current type, color and exclude choice onto the selected item.
    ''' IsChangedData takes the value of IsCheckedChangeData, so an event raised during
    ''' SelectedChangeItem sets it to False rather than leaving it as it was.
    ''' </summary>
    Private Sub ChangeDataForItemSelected()
        If VehicleItemSelected IsNot Nothing Then
            VehicleItemSelected.VehicleType = VehicleParam.ItemChanged
            VehicleItemSelected.VehicleColor = VehicleParam.ItemColorChanged
            VehicleItemSelected.ExcludeVehicleColorSelect = VehicleParam.ColorExcludedValue
            IsChangedData = IsCheckedChangeData
        End If
    End Sub

    ''' <summary>
    ''' Sets the selected item's type and color to valueChanged and its exclude choice to
    ''' excludeValue, and drops its sample image, image list and attributes. With no selection it
    ''' does nothing.
    ''' </summary>
    Private Sub ResetFeatureItem(ByVal valueChanged As String, ByVal excludeValue As String)
        Try
            If VehicleItemSelected IsNot Nothing Then
                VehicleItemSelected.VehicleType = valueChanged
                VehicleItemSelected.VehicleColor = valueChanged
                VehicleItemSelected.ExcludeVehicleColorSelect = excludeValue
                VehicleItemSelected.Base64ItemVehicleWatchlist = Nothing
                VehicleItemSelected.VehicleImageList = Nothing
                VehicleItemSelected.VehicleAttributes = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Maps a property key to the field of the selected item that mirrors it. With no selection
    ''' nothing is written and IsChangedData is untouched. The four expiry and delete keys also
    ''' recompute DeleteType, and IsChangedData is set only outside SelectedChangeItem's loading
    ''' phase.
    ''' </summary>
    Private Sub SetPropertiesChangeForItemSelected(ByVal properties As String)
        If VehicleItemSelected IsNot Nothing Then
            Dim isExpiredDate As Boolean = False
            Select Case properties
                Case Constants.WatchListPropertiesChange.WatchListName
                    VehicleItemSelected.MatchingListName = _WatchListName
                    VehicleItemSelected.VehicleWatchlistName = _WatchListName
                Case Constants.WatchListPropertiesChange.IsEnableMatching
                    VehicleItemSelected.MatchingStatus = IIf(_IsEnableMatching, "enable", "disable")
                Case Constants.WatchListPropertiesChange.Color
                    VehicleItemSelected.DayNight = IIf(_IsColorImageOnly, Constants.ColorImageOnlyParameter.monochrome.ToString(), Constants.ColorImageOnlyParameter.color.ToString())
                Case Constants.WatchListPropertiesChange.Similarity
                    VehicleItemSelected.Similarity = _AlarmSensitivityValue
                Case Constants.WatchListPropertiesChange.IsCheckExpiredDate
                    VehicleItemSelected.IsExpiredDateItem = _IsCheckedExpiredDate
                    isExpiredDate = True
                Case Constants.WatchListPropertiesChange.ExpiredDate
                    VehicleItemSelected.ExpireDate = IIf(_ExpiredDate.HasValue = False, Nothing, _ExpiredDate)
                    isExpiredDate = True
                Case Constants.WatchListPropertiesChange.IsDisableMatching
                    VehicleItemSelected.IsDisableMatchingItem = _IsDisableMatching
                    isExpiredDate = True
                Case Constants.WatchListPropertiesChange.IsDeleteRegis
                    VehicleItemSelected.IsDeleteRegistrationItem = _IsDeleteRegistration
                    isExpiredDate = True
                Case Constants.WatchListPropertiesChange.Remarks
                    VehicleItemSelected.Remarks = _Remarks
            End Select

            If isExpiredDate Then
                SetDeleteTypeForItemSelected()
            End If

            If IsCheckedChangeData Then
                IsChangedData = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' DeleteType is chosen from IsDisableMatchingItem alone: True gives "stop-matching" and False
    ''' gives "physical", whatever IsDeleteRegistrationItem holds.
    ''' </summary>
    Private Sub SetDeleteTypeForItemSelected()
        If VehicleItemSelected IsNot Nothing Then
            If VehicleItemSelected.IsDisableMatchingItem Then
                VehicleItemSelected.DeleteType = "stop-matching"
            Else
                VehicleItemSelected.DeleteType = "physical"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the selected item's Cameras list in step with a camera check box, matching on the
    ''' CameraID and SrvId pair. Unchecking removes the matching entry, and checking adds one only
    ''' if it is absent, so repeated events add no duplicates. IsChangedData is set only when the
    ''' list actually changes, and the event is ignored when nothing is selected.
    ''' </summary>
    Private Sub MenuMapCameraItemChecked(ByVal cameraId As String, ByVal srvID As String, ByVal value As Boolean)
        Try
            If VehicleItemSelected IsNot Nothing Then
                If VehicleItemSelected.Cameras Is Nothing Then
                    VehicleItemSelected.Cameras = New List(Of CameraSectionItem)
                End If
                If Not value Then
                    Dim cameraItem As CameraSectionItem = VehicleItemSelected.Cameras.FirstOrDefault(Function(a) a.CameraID.Equals(cameraId) AndAlso a.SrvId.Equals(srvID))
                    If cameraItem IsNot Nothing Then
                        VehicleItemSelected.Cameras.Remove(cameraItem)
                        IsChangedData = True
                    End If
                Else
                    Dim cameraInfo As CameraSectionItem = New CameraSectionItem With {.CameraID = cameraId, .SrvId = srvID}
                    Dim cameraItem As CameraSectionItem = VehicleItemSelected.Cameras.FirstOrDefault(Function(a) a.CameraID.Equals(cameraInfo.CameraID) AndAlso a.SrvId.Equals(cameraInfo.SrvId))
                    If cameraItem Is Nothing Then
                        VehicleItemSelected.Cameras.Add(cameraInfo)
                        IsChangedData = True
                    End If
                End If

            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' The argument is ignored; any call marks the data as changed.
    ''' </summary>
    Public Sub SetIsChangeData(ByVal isLoaded As Boolean)
        IsChangedData = True
    End Sub

    ''' <summary>
    ''' Pushes the item's type, color and exclude choice into VehicleParam's lists. Matching on
    ''' ValueRequest ignores case, so type "Truck" selects an entry whose ValueRequest is "truck".
    ''' With isDeselectAll True or no item, every entry ends up unselected.
    ''' </summary>
    Private Sub UpdateApperanceBySelectedItem(ByVal itemSelected As VehicleWatchlistItem, ByVal isDeselectAll As Boolean)
        Try
            ' Start reset Vehicle Type
            For Each vehicleItem As VehicleTypeItem In VehicleParam.VehicleTypeList
                ' Each IsSelect assignment is bracketed by IsFlagNotRaiseChange, which is set
                ' before and cleared after, so the flag is True only while this method applies the
                ' selection.
                vehicleItem.IsFlagNotRaiseChange = True
                vehicleItem.IsSelect = IIf((itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.VehicleType) AndAlso vehicleItem.ValueRequest.ToLower.Equals(itemSelected.VehicleType.ToLower)) AndAlso isDeselectAll = False, True, False)
                vehicleItem.IsFlagNotRaiseChange = False
            Next
            ' End 

            ' Start reset Vehicle Color
            For Each vehicleItem As VehicleColorItem In VehicleParam.VehicleColorList
                vehicleItem.IsFlagNotRaiseChange = True
                vehicleItem.IsSelect = IIf((itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.VehicleColor) AndAlso vehicleItem.ValueRequest.ToLower.Equals(itemSelected.VehicleColor.ToLower)) AndAlso isDeselectAll = False, True, False)
                vehicleItem.IsFlagNotRaiseChange = False
            Next
            ' End 
            VehicleParam.IsFlagNotChangeData = True
            ' Exclusion is on only for the exact, case-sensitive text "yes".
            VehicleParam.IsExcluded = IIf((itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.ExcludeVehicleColorSelect) AndAlso "yes".Equals(itemSelected.ExcludeVehicleColorSelect)) AndAlso isDeselectAll = False, True, False)
            VehicleParam.IsFlagNotChangeData = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces VehicleItems with the server's vehicle matching lists, sorted by MatchingListName.
    ''' The response must report Status "true" and carry a MatchingList, or the current items are
    ''' left untouched. ModifiedTextType is not assigned here.
    ''' </summary>
    Private Sub GetVehicleMatchingFromServer()
        Try
            Dim objectRequest = New GetMatchingRequest()
            Dim objectResponse = RequestAPI.GetInstance().GetVehicleWatchlist(objectRequest)

            If objectResponse Is Nothing OrElse objectResponse.StatusBody Is Nothing OrElse Not "true".Equals(objectResponse.StatusBody.Status) Then
                Return
            End If

            If objectResponse.ResultBody Is Nothing OrElse objectResponse.ResultBody.MatchingList Is Nothing Then
                Return
            End If
            If VehicleItems Is Nothing Then
                VehicleItems = New ObservableCollection(Of VehicleWatchlistItem)
            End If
            VehicleItems.Clear()
            objectResponse.ResultBody.MatchingList = objectResponse.ResultBody.MatchingList.OrderBy(Function(a) a.MatchingListName).ToList
            For Each item In objectResponse.ResultBody.MatchingList
                Dim peopleMatchingItem As VehicleWatchlistItem = New VehicleWatchlistItem
                With peopleMatchingItem
                    ' A list without a name is shown under its matching_list_id.
                    .VehicleWatchlistName = If(Not String.IsNullOrEmpty(item.MatchingListName), item.MatchingListName, item.matching_list_id)
                    .MatchingListId = item.matching_list_id
                    .MatchingListName = item.MatchingListName
                    .VehicleColor = item.VehicleColor
                    .VehicleType = item.VehicleType
                    .ExcludeVehicleColorSelect = item.ExcludeVehicleColorSelect
                    .DayNight = item.DayNight
                    .Cameras = item.Cameras
                    .Remarks = item.Remarks
                    .Similarity = item.Similarity
                    If Not String.IsNullOrEmpty(item.ThumbnailKey) Then
                        ' The thumbnail is fetched during loading, with one
                        ' GetThumbnailImageToBase64 call for each item that has a ThumbnailKey.
                        peopleMatchingItem.Base64ItemVehicleWatchlist = ResponseWrapper.GetThumbnailImageToBase64(item.ThumbnailKey)
                    End If
                    .MatchingStatus = item.MatchingStatus
                    .DeleteType = item.DeleteType

                    ' Parsed server time is shown in local time as short date plus short time.
                    ' Text that does not parse leaves ExpireDate unset.
                    If Not String.IsNullOrEmpty(item.ExpireDate) Then
                        Dim datetimeAsUTC As DateTime
                        If DateTime.TryParse(item.ExpireDate, datetimeAsUTC) Then
                            Dim dateTimeFormat As DateTime = DateTime.Parse(item.ExpireDate)
                            Dim localTime As DateTime = dateTimeFormat.ToLocalTime()
                            .ExpireDate = String.Concat(localTime.ToShortDateString, " ", localTime.ToShortTimeString)
                        End If

                    End If


                    ' Each known DeleteType sets exactly one of the two flags. Any other value
                    ' leaves both flags as the new item's defaults.
                    Select Case .DeleteType
                        Case "physical"
                            .IsDeleteRegistrationItem = True
                            .IsDisableMatchingItem = False
                        Case "stop-matching"
                            .IsDisableMatchingItem = True
                            .IsDeleteRegistrationItem = False
                    End Select

                    ' Any ExpireDate text that is not Nothing, even empty text, switches the
                    ' expiry flag on.
                    .IsExpiredDateItem = If(item.ExpireDate Is Nothing, False, True)
                End With
                VehicleItems.Add(peopleMatchingItem)
            Next
        Catch ex As Exception
            ' An exception keeps the items added so far and is only logged.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Copies each image entry and fetches its thumbnail when it has a ThumbnailKey. An empty
    ''' thumbnail result leaves Base64ThumbnailResponse unset. A Nothing input gives an empty list,
    ''' and any exception is logged and returns an empty list rather than a partial one.
    ''' </summary>
    Private Function CreateImageIdListResult(ByVal imageIdListResult As List(Of VehicleImageItemResponse)) As List(Of VehicleImageItem)
        Dim imageIdList As List(Of VehicleImageItem) = New List(Of VehicleImageItem)

        Try

            If imageIdListResult Is Nothing Then
                Return imageIdList
            End If

            For Each imageIdItem In imageIdListResult
                Dim imageIdResult As VehicleImageItem = New VehicleImageItem With
                    {
                    .ImageId = imageIdItem.ImageId,
                    .VehicleCoordinateX = imageIdItem.VehicleCoordinateX,
                    .VehicleCoordinateY = imageIdItem.VehicleCoordinateY,
                    .VehicleHeight = imageIdItem.VehicleHeight,
                    .VehicleWidth = imageIdItem.VehicleWidth,
                    .ThumbnailKey = imageIdItem.ThumbnailKey
                    }

                If Not String.IsNullOrEmpty(imageIdItem.ThumbnailKey) Then
                    Dim thumbnailImage As String = ResponseWrapper.GetThumbnailImageToBase64(imageIdResult.ThumbnailKey)
                    If Not String.IsNullOrEmpty(thumbnailImage) Then
                        imageIdResult.Base64ThumbnailResponse = thumbnailImage
                    End If
                End If

                imageIdList.Add(imageIdResult)
            Next

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            imageIdList.Clear()
        End Try

        Return imageIdList
    End Function

    ''' <summary>
    ''' Builds the add or update body from one item. Cameras are copied into fresh CameraSectionItem
    ''' objects, and optional fields are sent only when set. Any exception is logged and yields
    ''' Nothing, which SaveDataChanged treats as a skip for that item.
    ''' </summary>
    Private Function CreateBodyContentRequest(ByVal item As VehicleWatchlistItem) As SetMatchingRequest
        Dim objectBodyRequest As SetMatchingRequest = Nothing
        Try
            objectBodyRequest = New SetMatchingRequest()
            objectBodyRequest.SectionVehicle = New SectionVehicleSetRequest()
            objectBodyRequest.SectionVehicle.MatchingListName = item.MatchingListName

            If item.Cameras IsNot Nothing AndAlso item.Cameras.Count > 0 Then
                objectBodyRequest.SectionVehicle.Cameras = New List(Of CameraSectionItem)
                For Each cameraObject In item.Cameras
                    Dim cameraItem As CameraSectionItem = New CameraSectionItem
                    cameraItem.CameraID = cameraObject.CameraID
                    cameraItem.SrvId = cameraObject.SrvId
                    objectBodyRequest.SectionVehicle.Cameras.Add(cameraItem)
                Next
            End If


            Dim expiredDateNew = New DateTime
            ' The expiry is sent only when the flag is on and the text parses. It is converted to
            ' UTC and written as yyyy-MM-dd HH:mm with en-US formatting, so a local 15:30 in a
            ' zone two hours ahead of UTC is sent as 13:30.
            If item.IsExpiredDateItem AndAlso DateTime.TryParse(item.ExpireDate, expiredDateNew) Then
                objectBodyRequest.SectionVehicle.ExpireDate = expiredDateNew.ToUniversalTime.ToString("yyyy-MM-dd HH:mm", New CultureInfo("en-US"))
            End If
            objectBodyRequest.SectionVehicle.DeleteType = item.DeleteType
            objectBodyRequest.SectionVehicle.MatchingStatus = item.MatchingStatus
            objectBodyRequest.SectionVehicle.MatchingStatus = item.MatchingStatus

            If Not String.IsNullOrEmpty(item.Base64ItemVehicleWatchlist) Then
                objectBodyRequest.SectionVehicle.Image = item.Base64ItemVehicleWatchlist
            End If

            If Not String.IsNullOrEmpty(item.VehicleType) Then
                objectBodyRequest.SectionVehicle.VehicleType = item.VehicleType.ToLower
            End If

            ' The exclude choice is sent only together with a color.
            If Not String.IsNullOrEmpty(item.VehicleColor) Then
                objectBodyRequest.SectionVehicle.VehicleColor = item.VehicleColor
                objectBodyRequest.SectionVehicle.ExcludeVehicleColorSelect = item.ExcludeVehicleColorSelect
            End If

            If Not String.IsNullOrEmpty(item.DayNight) Then
                objectBodyRequest.SectionVehicle.DayNight = item.DayNight
            End If

            ' Similarity holds numeric text and is compared with each enum value's numeric form
            ' from ToString("d"). A value matching neither High nor Low, Nothing included, is sent
            ' as "middle".
            Dim similarityValueText As String = "middle"
            Select Case item.Similarity
                Case Constants.SimilarityType.High.ToString("d")
                    similarityValueText = "high"
                Case Constants.SimilarityType.Low.ToString("d")
                    similarityValueText = "low"
            End Select

            objectBodyRequest.SectionVehicle.Similarity = similarityValueText
            objectBodyRequest.SectionVehicle.Remarks = item.Remarks

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            objectBodyRequest = Nothing
        End Try


        Return objectBodyRequest
    End Function

    ''' <summary>
    ''' Sends one delete for each queued item that has a MatchingListId and counts the outcomes
    ''' through the ByRef arguments. The queue is cleared afterwards whatever the results, so a
    ''' failed delete is not sent again on a later save.
    ''' </summary>
    Private Sub DeleteItemVehicleWatchlist(ByRef intDeleteSuccess As Integer, ByRef intDeleteFailure As Integer)
        If DeleteVehicleDataItems IsNot Nothing Then
            For Each vehicleItem In DeleteVehicleDataItems
                If Not String.IsNullOrEmpty(vehicleItem.MatchingListId) Then
                    Dim deleteMatchingResponse As DeleteMatchingResponse = RequestAPI.GetInstance().DeleteMatchingList(Constants.SystemType.Vehicle.ToString.ToLower(), vehicleItem.MatchingListId)
                    If deleteMatchingResponse IsNot Nothing AndAlso deleteMatchingResponse.StatusBody IsNot Nothing AndAlso "true".Equals(deleteMatchingResponse.StatusBody.Status) Then
                        intDeleteSuccess = intDeleteSuccess + 1
                    Else
                        intDeleteFailure = intDeleteFailure + 1
                    End If
                End If
            Next
            DeleteVehicleDataItems.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Accepts numeric text or the words "low" and "high". Examples: "3" gives 3, "low" gives 0,
    ''' "high" gives 2, and any other text, such as "middle", gives 1.
    ''' </summary>
    Private Function GetSimilarityValue(ByVal similarityValue As String) As Integer
        Dim intValue As Integer
        If Integer.TryParse(similarityValue, intValue) Then
            Return intValue
        End If

        Dim similarityValueDefault As Integer = 1
        Select Case similarityValue
            Case "low"
                similarityValueDefault = 0
            Case "high"
                similarityValueDefault = 2
        End Select
        Return similarityValueDefault
    End Function

    ''' <summary>
    ''' Puts every edit property back to its default through the setters, so with an item still
    ''' selected those defaults are also written onto it. With isDeleteItem the name is cleared as
    ''' well. Type and color entries are then deselected twice: first with IsFlagNotRaiseChange set,
    ''' then by plain assignment. Both similarities return to 1.0.
    ''' </summary>
    Public Sub DeselectAllFeatureItem(ByVal itemSelected As VehicleWatchlistItem, Optional isDeleteItem As Boolean = False)
        Try
            If isDeleteItem Then
                WatchListName = String.Empty
            End If

            IsEnableMatching = False
            IsColorImageOnly = False
            AlarmSensitivityValue = 1
            IsCheckedExpiredDate = False
            ExpiredDate = DateTime.Now.AddDays(2)
            IsDisableMatching = True
            IsDeleteRegistration = False
            Remarks = String.Empty
            VehicleAttributes = Nothing
            IsHasVehicleAttribute = True
            ' An item with no id gets the VehicleRegisterRev placeholder. Every other case,
            ' including no item, gets VehicleRegister.
            If itemSelected IsNot Nothing AndAlso String.IsNullOrEmpty(itemSelected.MatchingListId) Then
                ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegisterRev)
            Else
                ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister)
            End If


            UpdateApperanceBySelectedItem(itemSelected, True)
            ' Clears type and color on the selected item, sets exclusion to "no" and drops its
            ' images and attributes. With no selection it does nothing.
            ResetFeatureItem(Nothing, "no")

            For Each item In Me.VehicleParam.VehicleTypeList
                item.IsSelect = False
            Next

            For Each item In Me.VehicleParam.VehicleColorList
                item.IsSelect = False
            Next

            Me.VehicleParam.VehicleTypeSimilarity = 1.0
            Me.VehicleParam.VehicleColorSimilarity = 1.0
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a new item, or a copy of watchistItem when one is given, and selects it. A new item
    ''' starts with the defaults below and every camera of the filtered list checked. A copy keeps
    ''' the source's settings and cameras under a new name.
    ''' </summary>
    Public Sub AddOrCopyWatchlistItem(Optional ByVal watchistItem As VehicleWatchlistItem = Nothing)
        Try
            If VehicleItems Is Nothing Then
                Return
            End If

            ' Count > 11 refuses once 12 items exist: the limit message shows and nothing is
            ' added. With 11 items the new one becomes the 12th.
            If (VehicleItems.Count > 11) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistItemExceedMessage, My.Resources.Resources.VehicleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout), False, True)
                Return
            End If

            Dim vehicleItem As VehicleWatchlistItem = Nothing

            ' Example: with 3 items the probe name is the resource text followed by "04". The
            ' number of names containing it is passed with the item count to
            ' Utilities.GenerateVehicleWatchlistName, which supplies the final name.
            Dim newWatchlistName As String = String.Format("{0} {1}", My.Resources.Resources.SuspiciousVehicleWatchlistName, (VehicleItems.Count + 1).ToString.PadLeft(2, "0"c))
            Dim numberCopiedWatchlist As Integer = VehicleItems.Where(Function(a) a.VehicleWatchlistName.Contains(newWatchlistName)).Count
            newWatchlistName = Utilities.GenerateVehicleWatchlistName(VehicleItems.Count, numberCopiedWatchlist)

            If watchistItem IsNot Nothing Then
                vehicleItem = CType(Utilities.DeepCopy(watchistItem), VehicleWatchlistItem)
                vehicleItem.MatchingListName = newWatchlistName
                vehicleItem.VehicleWatchlistName = newWatchlistName
                ' An empty id makes SaveDataChanged post the copy as a new list.
                vehicleItem.MatchingListId = String.Empty
            Else
                ' Do action add new item
                vehicleItem = New VehicleWatchlistItem With {.VehicleWatchlistName = newWatchlistName,
                    .MatchingStatus = "enable",
                    .DayNight = Constants.ColorImageOnlyParameter.color.ToString,
                    .Similarity = 1,
                    .ExpireDate = DateTime.Now.AddDays(2),
                    .IsExpiredDateItem = False,
                    .IsDisableMatchingItem = True,
                    .Remarks = String.Empty}

                ' Checks every camera left after the constructor's filtering. SelectedChangeItem
                ' later matches these entries by CameraID and SrvId to tick the boxes.
                For Each cameraItem In CameraVehicleWatchlistModel.CameraInfoList
                    Dim cameraInfo As CameraSectionItem = New CameraSectionItem With {.CameraID = cameraItem.CameraId, .SrvId = cameraItem.SrvId}
                    vehicleItem.Cameras.Add(cameraInfo)
                Next
            End If
            ' Set before selecting the item. SelectedChangeItem resets a mark that was Nothing on
            ' entry, and the IsChangedData setter never replaces AddNew on an item without an id.
            vehicleItem.ModifiedTextType = Constants.ModifiedType.AddNew
            VehicleItems.Add(vehicleItem)
            ' Selecting runs SelectedChangeItem, which loads the item into the edit fields.
            ' IsChangedData is then set so the addition can be saved.
            VehicleItemSelected = vehicleItem
            IsChangedData = True

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the item by both VehicleWatchlistName and MatchingListId, queues it for deletion at
    ''' the next save and removes it from the list. Clearing the selection then runs
    ''' SelectedChangeItem(Nothing), which also sets IsChangedData. A Nothing argument or no match
    ''' does nothing.
    ''' </summary>
    Public Sub RemoveVehicleWachlistItem(ByVal item As VehicleWatchlistItem)
        If item Is Nothing Then
            Return
        End If

        Try
            If VehicleItems IsNot Nothing Then
                ' String.Equals treats two Nothing ids as equal, so unsaved items are told apart
                ' by name.
                Dim watchlistItem As VehicleWatchlistItem = VehicleItems.FirstOrDefault(Function(a) a.VehicleWatchlistName.Equals(item.VehicleWatchlistName) AndAlso String.Equals(a.MatchingListId, item.MatchingListId))
                If watchlistItem IsNot Nothing Then
                    DeleteVehicleDataItems.Add(watchlistItem)
                    VehicleItems.Remove(watchlistItem)
                    VehicleItemSelected = Nothing
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Validates every item, then sends deletions, additions and updates in that order, and shows
    ''' one summary. A failed check shows its message and returns before anything is sent, leaving
    ''' IsChangedData as it was. After the sends IsChangedData is cleared even when some calls
    ''' failed.
    ''' </summary>
    Public Sub SaveDataChanged()
        Try
            Dim intDeleteSuccess As Integer = 0
            Dim intDeleteFailure As Integer = 0
            Dim intAddSuccess As Integer = 0
            Dim intAddFailure As Integer = 0
            Dim intUpdateSuccess As Integer = 0
            Dim intUpdateFailure As Integer = 0

            If VehicleItems IsNot Nothing Then
                ' Check if WatchListName blank, cannot apply
                If VehicleItems.Where(Function(a) String.IsNullOrEmpty(a.VehicleWatchlistName.Trim)).Any Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistItemMatchingNameBlankMessage, My.Resources.Resources.VehicleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout), False, True)
                    Return
                End If

                ' Check if Cameras blank or uncheck -> Show popup
                Dim lstNoCameraWatchlist As List(Of String) = VehicleItems.Where(Function(x) x.Cameras Is Nothing OrElse x.Cameras.Count = 0).Select(Function(x) x.VehicleWatchlistName).ToList
                If lstNoCameraWatchlist IsNot Nothing AndAlso lstNoCameraWatchlist.Count > 0 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", lstNoCameraWatchlist), My.Resources.Resources.VehicleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect), False, True)
                    Return
                End If

                ' Third check: an edited item, meaning one whose ModifiedTextType is set and not
                ' None, needs a vehicle type or a color. Unedited items are not checked.
                Dim lstNoFeatureWatchlist As List(Of String) = VehicleItems.Where(Function(a) Not String.IsNullOrEmpty(a.ModifiedTextType) AndAlso Not a.ModifiedTextType.Equals(Constants.ModifiedType.None.ToString("d")) AndAlso String.IsNullOrEmpty(a.VehicleType) AndAlso String.IsNullOrEmpty(a.VehicleColor)).Select(Function(x) x.VehicleWatchlistName).ToList
                If lstNoFeatureWatchlist IsNot Nothing AndAlso lstNoFeatureWatchlist.Count > 0 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", lstNoFeatureWatchlist), My.Resources.Resources.VehicleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoFeaturesSelect), False, True)
                    Return
                End If

                ' Deletions are sent before the loop over the remaining items.
                DeleteItemVehicleWatchlist(intDeleteSuccess, intDeleteFailure)

                For Each item In VehicleItems
                    ' Only items marked as changed are sent. A Nothing body from
                    ' CreateBodyContentRequest skips the item without counting it.
                    If Not String.IsNullOrEmpty(item.ModifiedTextType) AndAlso Not item.ModifiedTextType.Equals(Constants.ModifiedType.None.ToString("d")) Then
                        Dim objectBodyRequest As SetMatchingRequest = CreateBodyContentRequest(item)
                        If objectBodyRequest IsNot Nothing Then
                            ' No MatchingListId means the list is not on the server yet, so it is
                            ' posted as new. On success the returned id is stored, which turns
                            ' later saves of that item into updates.
                            If String.IsNullOrEmpty(item.MatchingListId) Then
                                ' Add new Matching List
                                Dim objectResponse As SetMatchingResponse = RequestAPI.GetInstance().SetMatchingList(objectBodyRequest)
                                If objectResponse IsNot Nothing AndAlso objectResponse.StatusBody IsNot Nothing AndAlso "true".Equals(objectResponse.StatusBody.Status) Then
                                    item.MatchingListId = objectResponse.ResultBody.MatchingListID
                                    item.ModifiedTextType = Constants.ModifiedType.None
                                    intAddSuccess = intAddSuccess + 1 ' Add Success
                                    VisibilityClearMenu = Visibility.Collapsed
                                Else
                                    ' A failed add keeps its Add mark, so it is sent again on the
                                    ' next save. A failed update keeps its mark and is sent
                                    ' again next time.
                                    item.ModifiedTextType = Constants.ModifiedType.Add
                                    intAddFailure = intAddFailure + 1 ' Add Failure
                                End If
                            Else
                                ' Update exist Matching List
                                Dim objectResponse As SetMatchingResponse = CType(RequestAPI.GetInstance().UpdateMatchingList(objectBodyRequest, item.MatchingListId), SetMatchingResponse)
                                If objectResponse IsNot Nothing AndAlso objectResponse.StatusBody IsNot Nothing AndAlso "true".Equals(objectResponse.StatusBody.Status) Then
                                    item.ModifiedTextType = Constants.ModifiedType.None
                                    intUpdateSuccess = intUpdateSuccess + 1 ' Update Success
                                    VisibilityClearMenu = Visibility.Collapsed
                                Else
                                    intUpdateFailure = intUpdateFailure + 1 ' Update Failure
                                End If
                            End If
                        End If
                    End If
                Next
                ' A saved selected item with no sample image gets the VehicleRegister placeholder,
                ' and the thumbnail setter then hides the clear menu. Otherwise the menu is hidden
                ' directly.
                If (VehicleItemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(VehicleItemSelected.MatchingListId) AndAlso VehicleItemSelected.Base64ItemVehicleWatchlist Is Nothing) Then
                    ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister)
                Else
                    VisibilityClearMenu = Visibility.Collapsed
                End If
            End If

            ' Each nonzero counter adds one line, in the order add, update, delete. Example: two
            ' successful adds and one failed delete give an add-success line and a delete-failure
            ' line. When every counter is zero no message is shown.
            Dim summaryMessage As String = String.Empty
            If intAddSuccess > 0 Then
                summaryMessage = summaryMessage & String.Format(My.Resources.Resources.AddItemsSuccessMessage, intAddSuccess) & Environment.NewLine
            End If

            If intAddFailure > 0 Then
                summaryMessage = summaryMessage & String.Format(My.Resources.Resources.AddItemsFailureMessage, intAddFailure) & Environment.NewLine
            End If

            If intUpdateSuccess > 0 Then
                summaryMessage = summaryMessage & String.Format(My.Resources.Resources.UpdateItemsSuccessMessage, intUpdateSuccess) & Environment.NewLine
            End If

            If intUpdateFailure > 0 Then
                summaryMessage = summaryMessage & String.Format(My.Resources.Resources.UpdateItemsFailureMessage, intUpdateFailure) & Environment.NewLine
            End If

            If intDeleteSuccess > 0 Then
                summaryMessage = summaryMessage & String.Format(My.Resources.Resources.DeleteItemsSuccessMessage, intDeleteSuccess) & Environment.NewLine
            End If

            If intDeleteFailure > 0 Then
                summaryMessage = summaryMessage & String.Format(My.Resources.Resources.DeleteItemsFailureMessage, intDeleteFailure)
            End If

            If Not String.IsNullOrEmpty(summaryMessage) Then
                Utilities.ShowMessageBox(New MessageBoxUI(summaryMessage, My.Resources.Resources.VehicleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.ReopenEventMonitorMessage, False) With {.SizeToContent = SizeToContent.Height}, False, True)
            End If

            IsChangedData = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Loads item into the edit properties. IsCheckedChangeData is off during the load, so the
    ''' setters copy values onto the item without counting as an edit. Nothing instead resets all
    ''' fields through DeselectAllFeatureItem, disables the feature area and marks the data as
    ''' changed.
    ''' </summary>
    Public Sub SelectedChangeItem(ByVal item As VehicleWatchlistItem)
        Try
            ' Before either branch, collapses the map container and empties the shown attributes.
            If _CameraVehicleWatchlistModel IsNot Nothing Then
                _CameraVehicleWatchlistModel.IsExpandMapContainer = False
            End If

            If VehicleAttributes IsNot Nothing Then
                VehicleAttributes.Clear()
            End If

            If item IsNot Nothing Then

                IsCheckedChangeData = False
                IsEnableFeatureItem = True
                WatchListName = item.VehicleWatchlistName

                ' Similarity text goes through GetSimilarityValue, and empty text falls back to 1.
                If Not String.IsNullOrEmpty(item.Similarity) Then
                    AlarmSensitivityValue = GetSimilarityValue(item.Similarity)
                Else
                    AlarmSensitivityValue = 1
                End If


                ' Set before ExpiredDate because the flag's setter may fill in a two-day default,
                ' which the item's own date then replaces. An item date that does not parse leaves
                ' ExpiredDate as Nothing.
                IsCheckedExpiredDate = item.IsExpiredDateItem

                If Not String.IsNullOrEmpty(item.ExpireDate) AndAlso DateTime.TryParse(item.ExpireDate, item.ExpireDate) Then
                    ExpiredDate = item.ExpireDate
                Else
                    ExpiredDate = Nothing
                End If

                IsDisableMatching = item.IsDisableMatchingItem
                IsDeleteRegistration = item.IsDeleteRegistrationItem
                ' Recomputes DeleteType from the freshly loaded IsDisableMatching, independent of
                ' the IsCheckedChangeData gate.
                SetDeleteTypeForItemSelected()

                If item.VehicleAttributes IsNot Nothing Then
                    VehicleAttributes = New ObservableCollection(Of AttributeItem)(item.VehicleAttributes)
                End If

                ' The first image of VehicleImageList, when there is one, becomes the item's
                ' sample and replaces any stored one.
                If item.VehicleImageList IsNot Nothing AndAlso item.VehicleImageList.Count > 0 Then
                    item.Base64ItemVehicleWatchlist = item.VehicleImageList.FirstOrDefault.Base64ThumbnailResponse
                End If

                If Not String.IsNullOrEmpty(item.Base64ItemVehicleWatchlist) Then
                    ImageVehicleThumbnail = BaseViewModel.Base64ToImage(item.Base64ItemVehicleWatchlist)
                Else
                    ' Without a sample the placeholder depends on the id: VehicleRegisterRev for
                    ' an unsaved item, VehicleRegister for a saved one.
                    If String.IsNullOrEmpty(item.MatchingListId) Then
                        ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegisterRev)
                    Else
                        ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister)
                    End If
                End If

                IsEnableMatching = IIf("enable".Equals(item.MatchingStatus), True, False)

                Remarks = item.Remarks
                ' Any DayNight other than the color parameter name, Nothing included, turns
                ' color-image-only on.
                IsColorImageOnly = IIf(Constants.ColorImageOnlyParameter.color.ToString.Equals(item.DayNight), False, True)

                ' Remembers whether the item had no modification mark on entry. Any mark set while
                ' loading is then removed at the end, so a freshly loaded item stays unmarked.
                Dim flgSetZeroIsChanged = False
                If item.ModifiedTextType Is Nothing Then
                    flgSetZeroIsChanged = True
                End If
                If Me.CameraVehicleWatchlistModel IsNot Nothing AndAlso Me.CameraVehicleWatchlistModel.CameraInfoList IsNot Nothing Then
                    If item.Cameras IsNot Nothing Then
                        ' Each camera box is checked exactly when the item lists its CameraID and
                        ' SrvId pair. With no camera list, every box is cleared.
                        For Each cameraItem In Me.CameraVehicleWatchlistModel.CameraInfoList
                            Dim cameraCheckItem As CameraSectionItem = item.Cameras.FirstOrDefault(Function(a) a.CameraID.Equals(cameraItem.CameraId) AndAlso a.SrvId.Equals(cameraItem.SrvId))
                            If cameraCheckItem IsNot Nothing Then
                                cameraItem.IsChecked = True
                            Else
                                cameraItem.IsChecked = False
                            End If
                        Next
                    Else
                        For Each cameraItem In Me.CameraVehicleWatchlistModel.CameraInfoList
                            cameraItem.IsChecked = False
                        Next
                    End If

                End If
                If flgSetZeroIsChanged Then
                    item.ModifiedTextType = Nothing
                End If
                ' Type and color entries are updated after the cameras, and edits start counting
                ' again only after that.
                UpdateApperanceBySelectedItem(item, False)
                IsCheckedChangeData = True
                If _CameraVehicleWatchlistModel IsNot Nothing Then
                    _CameraVehicleWatchlistModel.SetDisplayNumberCameraSelect(False)
                End If
            Else
                ' The selection is already Nothing here, so the defaults are not written onto any
                ' item.
                DeselectAllFeatureItem(item, True)

                IsEnableFeatureItem = False
                If _CameraVehicleWatchlistModel IsNot Nothing Then
                    _CameraVehicleWatchlistModel.TotalCameraSelected = 0
                End If

                IsChangedData = True
            End If


        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Copies the feature area's enabled state to every type and color entry through IsEdited.
    ''' Skipped when VehicleParam is Nothing.
    ''' </summary>
    Private Sub SetForegroundTextAll(ByVal isEdited As Boolean)
        If Me.VehicleParam IsNot Nothing Then
            For Each item In Me.VehicleParam.VehicleTypeList
                item.IsEdited = isEdited
            Next

            For Each item In Me.VehicleParam.VehicleColorList
                item.IsEdited = isEdited
            Next
        End If
    End Sub
    ''' <summary>
    ''' Disposes VehicleParam, the camera model and the last attribute row, sets each to Nothing,
    ''' and drops the thumbnail. Dispose calls this after RemoveHandleFeatureItem, so by then the
    ''' camera model has already been released.
    ''' </summary>
    Private Sub ReleaseMemoryObject()
        If Me.VehicleParam IsNot Nothing Then
            Me.VehicleParam.Dispose()
            Me.VehicleParam = Nothing
        End If

        ImageVehicleThumbnail = Nothing
        If CameraVehicleWatchlistModel IsNot Nothing Then
            CameraVehicleWatchlistModel.Dispose()
            CameraVehicleWatchlistModel = Nothing
        End If

        If _AttributeItem IsNot Nothing Then
            _AttributeItem.Dispose()
            _AttributeItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Applies a thumbnail attribute response. Each non-empty type or color value first clears that
    ''' list's selection, then selects the entry whose ValueRequest matches it. It is also recorded
    ''' as a vehicle_type or vehicle_color attribute for ParseFeatureItemAttribute. Any exception,
    ''' including one from a Nothing response, is only logged.
    ''' </summary>
    Public Sub ParseAttributeThumbnailItem(ByVal attributeItem As VehicleAttributeResponseItem)
        Try
            Dim attributes As List(Of HighScoreAttribute) = New List(Of HighScoreAttribute)
            If Not String.IsNullOrEmpty(attributeItem.VehicleTypeList) Then
                For Each item In Me.VehicleParam.VehicleTypeList
                    item.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.VehicleParam.VehicleTypeList.Cast(Of FeatureItem).ToList, attributeItem.VehicleTypeList)
                attributes.Add(New HighScoreAttribute With {.AttributeItem = "vehicle_type", .AttributeValue = attributeItem.VehicleTypeList})
            End If

            If Not String.IsNullOrEmpty(attributeItem.VehicleColorList) Then
                For Each item In Me.VehicleParam.VehicleColorList
                    item.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.VehicleParam.VehicleColorList.Cast(Of FeatureItem).ToList, attributeItem.VehicleColorList)
                attributes.Add(New HighScoreAttribute With {.AttributeItem = "vehicle_color", .AttributeValue = attributeItem.VehicleColorList})
            End If

            ParseFeatureItemAttribute(attributes)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the single vehicle attribute row from the collected attributes and stores a copy of
    ''' the shown rows on the selected item. When neither type nor color yields data, an italic
    ''' NoAttribute placeholder row is shown instead.
    ''' </summary>
    Private Sub ParseFeatureItemAttribute(ByVal attributes As List(Of HighScoreAttribute))
        Try
            If VehicleAttributes Is Nothing Then
                VehicleAttributes = New ObservableCollection(Of AttributeItem)()
            End If

            IsItalic = False

            If attributes Is Nothing Then
                Return
            End If

            Dim vehicleItem As AttributeItem = Nothing

            Dim highScoreVehicleType As HighScoreAttribute = attributes.Where(Function(x) x.AttributeItem = "vehicle_type").FirstOrDefault
            Dim highScoreVehicleColor As HighScoreAttribute = attributes.Where(Function(x) x.AttributeItem = "vehicle_color").FirstOrDefault
            vehicleItem = CreateNewFeatureItemAttribute(highScoreVehicleType, highScoreVehicleColor, My.Resources.Resources.DisplayTextVehicle)
            If vehicleItem IsNot Nothing Then
                VehicleAttributes.Add(vehicleItem)
            Else
                IsItalic = True
                vehicleItem = New AttributeItem With {.FeatureItemTitle = My.Resources.Resources.NoAttribute}
                VehicleAttributes.Add(vehicleItem)
            End If

            If VehicleAttributes Is Nothing OrElse VehicleAttributes.Count = 0 Then
                IsHasVehicleAttribute = False
            End If
            VehicleItemSelected.VehicleAttributes = New ObservableCollection(Of AttributeItem)(VehicleAttributes)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Reuses the row whose title contains featureTitle, or makes one titled with a trailing colon,
    ''' and fills it. Type data, when present, replaces the row's text. A color is written only when
    ''' the row has no color content yet, so an earlier color is kept. Returns Nothing when neither
    ''' was written, for example for a reused colored row with no type, and also after a logged
    ''' exception.
    ''' </summary>
    Private Function CreateNewFeatureItemAttribute(ByVal highScoreVehicleType As HighScoreAttribute, ByVal highScoreVehicleColor As HighScoreAttribute, ByVal featureTitle As String) As AttributeItem
        Try
            Dim isNoAttributes As Boolean = True
            _AttributeItem = Nothing

            _AttributeItem = VehicleAttributes.FirstOrDefault(Function(a) a.FeatureItemTitle.Contains(featureTitle))
            If _AttributeItem Is Nothing Then
                _AttributeItem = New AttributeItem With {.FeatureItemTitle = String.Format("{0}:", featureTitle)}
            End If


            If highScoreVehicleType IsNot Nothing Then
                _AttributeItem.FeatureItemText = highScoreVehicleType.AttributeValue
                _AttributeItem.FeatureItemType = highScoreVehicleType.AttributeItem
                _AttributeItem.FeatureItemTypeValueRequest = highScoreVehicleType.AttributeValue
                isNoAttributes = False
            End If

            If highScoreVehicleColor IsNot Nothing Then
                If _AttributeItem.FeatureItemColor Is Nothing OrElse _AttributeItem.FeatureItemColor.Content Is Nothing Then
                    Select Case highScoreVehicleColor.AttributeItem
                        Case "vehicle_color"
                            Dim vehicleColor = highScoreVehicleColor.AttributeValue
                            ' Server color names are mapped to System.Drawing color names for
                            ' BrushConverter; for example, red becomes OrangeRed and purple
                            ' becomes DarkViolet. A value not listed is passed to BrushConverter
                            ' unchanged.
                            Select Case highScoreVehicleColor.AttributeValue
                                Case Constants.ColorValue.black.ToString
                                    vehicleColor = System.Drawing.Color.Black.Name
                                Case Constants.ColorValue.brown.ToString
                                    vehicleColor = System.Drawing.Color.SaddleBrown.Name
                                Case Constants.ColorValue.blue.ToString
                                    vehicleColor = System.Drawing.Color.Blue.Name
                                Case Constants.ColorValue.gray.ToString
                                    vehicleColor = System.Drawing.Color.Gray.Name
                                Case Constants.ColorValue.green.ToString
                                    vehicleColor = System.Drawing.Color.Green.Name
                                Case Constants.ColorValue.orange.ToString
                                    vehicleColor = System.Drawing.Color.Orange.Name
                                Case Constants.ColorValue.purple.ToString
                                    vehicleColor = System.Drawing.Color.DarkViolet.Name
                                Case Constants.ColorValue.pink.ToString
                                    vehicleColor = System.Drawing.Color.HotPink.Name
                                Case Constants.ColorValue.yellow.ToString
                                    vehicleColor = System.Drawing.Color.Yellow.Name
                                Case Constants.ColorValue.white.ToString
                                    vehicleColor = System.Drawing.Color.White.Name
                                Case Constants.ColorValue.red.ToString
                                    vehicleColor = System.Drawing.Color.OrangeRed.Name
                            End Select
                            ' The color is shown as one ColorSelection swatch inside a horizontal
                            ' WrapPanel, hosted by the row's ContentControl, which is created when
                            ' missing.
                            Dim displayColor As New WrapPanel() With {.Orientation = Orientation.Horizontal}
                            Dim currentColor As New ColorSelection() With {.BG = New BrushConverter().ConvertFrom(vehicleColor)}
                            displayColor.Children.Add(currentColor)
                            If _AttributeItem.FeatureItemColor Is Nothing Then
                                _AttributeItem.FeatureItemColor = New ContentControl()
                            End If
                            _AttributeItem.FeatureItemColor.Content = displayColor
                            _AttributeItem.FeatureItemColorValueRequest = highScoreVehicleColor.AttributeValue
                    End Select

                    isNoAttributes = False
                End If
            End If

            If (isNoAttributes) Then
                Return Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            _AttributeItem = Nothing
        End Try
        Return _AttributeItem
    End Function

    ''' <summary>
    ''' Selects the first entry whose ValueRequest equals attributeValue, ignoring case. With no
    ''' match, the list stays as the caller left it.
    ''' </summary>
    Private Sub UpdateFilterItemSearch(ByVal lstFeatureItem As List(Of FeatureItem), ByVal attributeValue As String)
        Dim item As FeatureItem = lstFeatureItem.FirstOrDefault(Function(a) a.ValueRequest.ToLower.Equals(attributeValue.ToLower))
        If item IsNot Nothing Then
            item.IsSelect = True
        End If
    End Sub

    ''' <summary>
    ''' Drops the sample image: the item's base64 image, image list and attributes are cleared, and
    ''' no attribute block is shown. The placeholder follows the id, with VehicleRegisterRev for
    ''' unsaved items. It does not set IsChangedData itself.
    ''' </summary>
    Public Sub ClearImageVehicleThumbnail()
        ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister)
        VehicleAttributes = Nothing
        IsHasVehicleAttribute = False
        If VehicleItemSelected IsNot Nothing Then
            VehicleItemSelected.Base64ItemVehicleWatchlist = Nothing

            VehicleItemSelected.VehicleImageList = Nothing
            VehicleItemSelected.VehicleAttributes = Nothing
            If String.IsNullOrEmpty(VehicleItemSelected.MatchingListId) Then
                ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegisterRev)
            Else
                ImageVehicleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.Resources.VehicleRegister)
            End If
        End If

    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' _DisposedValue makes a second call a no-op. The flag is set even when disposing is
        ' False.
        If Not _DisposedValue Then
            If disposing Then
                ' Disposes every listed item before dropping the collection.
                If VehicleItems IsNot Nothing Then
                    For Each watchlistItem In VehicleItems
                        watchlistItem.Dispose()
                    Next
                    VehicleItems.Clear()
                    VehicleItems = Nothing
                End If


                ' Clearing the selection runs SelectedChangeItem(Nothing), which resets the edit
                ' fields.
                If VehicleItemSelected IsNot Nothing Then
                    VehicleItemSelected.Dispose()
                    VehicleItemSelected = Nothing
                End If

                ' With no selection left, these setters write nothing to an item.
                WatchListName = Nothing
                ExpiredDate = Nothing
                Remarks = Nothing
                ImageVehicleThumbnail = Nothing
                ' Handlers are detached before ReleaseMemoryObject disposes VehicleParam and the
                ' camera model.
                RemoveHandleFeatureItem()
                ReleaseMemoryObject()
            End If
        End If
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    ''' <summary>
    ''' As an Async Sub it cannot be awaited by the caller, so every exception is caught and logged
    ''' here. It asks RequestAPI for the attributes of the whole relation thumbnail, from 0,0 with
    ''' size Vehicle1Width by Vehicle1Height. The shown attributes are cleared first, and the single
    ''' response is passed to ParseAttributeThumbnailItem.
    ''' </summary>
    Public Async Sub SetAttributeThumbnailItem(ByVal relationThumbnailItem As VehicleRelationThumbnailItem)
        Try
            Dim objectRequestThumbnail As ThumbnailAttributeRequest = New ThumbnailAttributeRequest()
            objectRequestThumbnail.RequestType = "vehicle"
            objectRequestThumbnail.Base64Image = relationThumbnailItem.Base64RelationThumbnaiItem
            objectRequestThumbnail.CoordinateX = 0
            objectRequestThumbnail.CoordinateY = 0
            objectRequestThumbnail.Width = relationThumbnailItem.Vehicle1Width
            objectRequestThumbnail.Height = relationThumbnailItem.Vehicle1Height


            ' Reset attribute request
            If VehicleAttributes IsNot Nothing Then
                VehicleAttributes.Clear()
            End If

            Dim thumbnailResponse As ConcurrentBag(Of VehicleAttributeResponseItem) = New ConcurrentBag(Of VehicleAttributeResponseItem)

            Dim attributeResponseItem As VehicleAttributeResponseItem = Await RequestAPI.GetInstance().GetVehicleAttributeThumbnail(objectRequestThumbnail)
            ' A Nothing response is still added, so the bag always holds one entry and
            ' ParseAttributeThumbnailItem receives it unchanged.
            thumbnailResponse.Add(attributeResponseItem)

            If thumbnailResponse IsNot Nothing AndAlso thumbnailResponse.Count > 0 Then
                ParseAttributeThumbnailItem(thumbnailResponse.ToList.FirstOrDefault)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

End Class
