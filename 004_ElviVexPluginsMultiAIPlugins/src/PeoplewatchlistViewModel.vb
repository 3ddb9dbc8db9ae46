' A view model for a people-watchlist setup screen. It loads matching lists from the server into
' PeopleItems, mirrors the selected item into bindable fields, and writes edits in those fields
' back into that item. SelectedChangeItem fills the fields while IsCheckedChangeData is False, so
' the setters copy values into the item without raising IsChangedData. Edits made after that go
' through SetPropertiesChangeForItemSelected, or arrive from the attribute parameter objects
' through ChangeDataForItemSelected, and mark the data changed. SaveDataChanged validates every
' item, sends queued deletions, then creates items that have no id and updates stamped ones.
' Dispose detaches the event handlers before it disposes the parameter objects and the camera
' model.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
''' <summary>
''' Owns the eight attribute parameter objects, a deep copy of the camera model and the items in
''' PeopleItems. Dispose disposes all of them, so an item taken from PeopleItems should not be used
''' after the view model is disposed.
''' </summary>
Public Class PeoplewatchlistViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Remarks longer than this are cut after a message box. For example, a 300-character remark
    ''' keeps only its first 250 characters, and those are what get copied into the selected item.
    ''' </summary>
    Private Const RemarkMaxLength As Integer = 250
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names are passed as literal strings. Renaming a property without changing its
    ''' string here leaves bindings to it without refresh notifications.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Items removed with RemovePeopleWachlistItem wait here until SaveDataChanged calls
    ''' DeleteItemPeopleWatchlist. Only entries with a MatchingListId reach the server, and the list
    ''' is emptied after each pass whether the deletions succeeded or not.
    ''' </summary>
    Private DeletePeopleDataItems As List(Of PeopleWatchlistItem) = Nothing
    ''' <summary>
    ''' Gate for change tracking. SelectedChangeItem sets it False while it copies an item into the
    ''' fields, so the write-back in each setter does not set IsChangedData. It starts True, so
    ''' edits made outside loading are counted.
    ''' </summary>
    Private IsCheckedChangeData As Boolean = True

    Private _PeopleItems As ObservableCollection(Of PeopleWatchlistItem)
    Public Property PeopleItems() As ObservableCollection(Of PeopleWatchlistItem)
        Get
            Return _PeopleItems
        End Get
        Set(value As ObservableCollection(Of PeopleWatchlistItem))
            _PeopleItems = value
            OnPropertyChanged("PeopleItems")
        End Set
    End Property

    Private _peopleItemSelected As PeopleWatchlistItem
    ''' <summary>
    ''' Setting this property notifies the view and then calls SelectedChangeItem. Every selection,
    ''' including Nothing, reloads all bound fields, and selecting Nothing also resets them and sets
    ''' IsChangedData.
    ''' </summary>
    Public Property PeopleItemSelected As PeopleWatchlistItem
        Get
            Return _peopleItemSelected
        End Get
        Set(value As PeopleWatchlistItem)
            _peopleItemSelected = value
            OnPropertyChanged("PeopleItemSelected")
            SelectedChangeItem(_peopleItemSelected)
        End Set
    End Property

    Private _GenderParam As GenderParam
    Public Property GenderParam() As GenderParam
        Get
            Return _GenderParam
        End Get
        Set(value As GenderParam)
            _GenderParam = value
            OnPropertyChanged("GenderParam")
        End Set
    End Property

    Private _AgeParam As AgeParam
    Public Property AgeParam() As AgeParam
        Get
            Return _AgeParam
        End Get
        Set(value As AgeParam)
            _AgeParam = value
            OnPropertyChanged("AgeParam")
        End Set
    End Property

    Private _HairParam As HairParam
    Public Property HairParam() As HairParam
        Get
            Return _HairParam
        End Get
        Set(value As HairParam)
            _HairParam = value
            OnPropertyChanged("HairParam")
        End Set
    End Property

    Private _UpperParam As UpperParam
    Public Property UpperParam() As UpperParam
        Get
            Return _UpperParam
        End Get
        Set(value As UpperParam)
            _UpperParam = value
            OnPropertyChanged("UpperParam")
        End Set
    End Property

    Private _LowerParam As LowerParam
    Public Property LowerParam() As LowerParam
        Get
            Return _LowerParam
        End Get
        Set(value As LowerParam)
            _LowerParam = value
            OnPropertyChanged("LowerParam")
        End Set
    End Property

    Private _GlassesParam As GlassesParam
    Public Property GlassesParam() As GlassesParam
        Get
            Return _GlassesParam
        End Get
        Set(value As GlassesParam)
            _GlassesParam = value
            OnPropertyChanged("GlassesParam")
        End Set
    End Property

    Private _BeardParam As BeardParam
    Public Property BeardParam() As BeardParam
        Get
            Return _BeardParam
        End Get
        Set(value As BeardParam)
            _BeardParam = value
            OnPropertyChanged("BeardParam")
        End Set
    End Property

    Private _MaskParam As MaskParam
    Public Property MaskParam() As MaskParam
        Get
            Return _MaskParam
        End Get
        Set(value As MaskParam)
            _MaskParam = value
            OnPropertyChanged("MaskParam")
        End Set
    End Property

    Private _IsEnableMatching As Boolean
    Public Property IsEnableMatching() As Boolean
        Get
            Return _IsEnableMatching
        End Get
        Set(value As Boolean)
            _IsEnableMatching = value
            OnPropertyChanged("IsEnableMatching")
            ' The selected item's MatchingStatus becomes "enable" when this is True and "disable"
            ' otherwise.
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsEnableMatching)
        End Set
    End Property

    Private _WatchListName As String
    Public Property WatchListName() As String
        Get
            Return _WatchListName
        End Get
        Set(value As String)
            ' Null or empty names pass through unchanged. A name over 64 characters shows a
            ' warning and is cut to its first 64 characters before it is stored and copied into
            ' MatchingListName and PeopleWatchlistName.
            If Not String.IsNullOrEmpty(value) Then
                If value.Length > 64 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistNameExceedMessage, My.Resources.MenuPluginSetup, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    value = value.Substring(0, 64)
                End If
            End If
            _WatchListName = value
            OnPropertyChanged("WatchListName")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.WatchListName)
        End Set
    End Property

    Private _IsColorImageOnly As Boolean
    Public Property IsColorImageOnly() As Boolean
        Get
            Return _IsColorImageOnly
        End Get
        Set(value As Boolean)
            _IsColorImageOnly = value
            OnPropertyChanged("IsColorImageOnly")
            ' True is written to the item's DayNight as the monochrome parameter name, and False
            ' as the color name.
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.Color)
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, the middle step. GetSimilarityValue turns the server's "low", "middle" and
    ''' "high" into 0, 1 and 2, and DeselectAllFeatureItem resets the value to 1.
    ''' </summary>
    Private _AlarmSensitivityValue As Integer = 1
    Public Property AlarmSensitivityValue() As Integer
        Get
            Return _AlarmSensitivityValue
        End Get
        Set(value As Integer)
            _AlarmSensitivityValue = value
            OnPropertyChanged("AlarmSensitivityValue")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.Similarity)
        End Set
    End Property

    Private _IsCheckedExpiredDate As Boolean
    Public Property IsCheckedExpiredDate() As Boolean
        Get
            Return _IsCheckedExpiredDate
        End Get
        Set(value As Boolean)
            _IsCheckedExpiredDate = value
            ' Checking the box when there is no date fills in a date two days ahead. That goes
            ' through the ExpiredDate setter, so the item receives the date and a recomputed
            ' DeleteType before IsCheckExpiredDate is written back.
            If _IsCheckedExpiredDate Then
                If Not ExpiredDate.HasValue Then
                    ExpiredDate = DateTime.Now.AddDays(2)
                End If
            End If
            OnPropertyChanged("IsCheckedExpiredDate")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsCheckExpiredDate)
        End Set
    End Property

    ''' <summary>
    ''' The initializer runs when the view model is constructed, so the default is two days after
    ''' construction, not two days after the box is checked.
    ''' </summary>
    Private _ExpiredDate As DateTime? = DateTime.Now.AddDays(2)
    Public Property ExpiredDate() As DateTime?
        Get
            Return _ExpiredDate
        End Get
        Set(value As DateTime?)
            _ExpiredDate = value
            OnPropertyChanged("ExpiredDate")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.ExpiredDate)
        End Set
    End Property

    ''' <summary>
    ''' Starts True, matching IsDisableMatchingItem = True on new items from AddOrCopyWatchlistItem,
    ''' so a new item's DeleteType starts as "stop-matching".
    ''' </summary>
    Private _IsDisableMatching As Boolean = True
    Public Property IsDisableMatching() As Boolean
        Get
            Return _IsDisableMatching
        End Get
        Set(value As Boolean)
            _IsDisableMatching = value
            OnPropertyChanged("IsDisableMatching")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsDisableMatching)
        End Set
    End Property

    Private _IsDeleteRegistration As Boolean
    Public Property IsDeleteRegistration() As Boolean
        Get
            Return _IsDeleteRegistration
        End Get
        Set(value As Boolean)
            _IsDeleteRegistration = value
            OnPropertyChanged("IsDeleteRegistration")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.IsDeleteRegis)
        End Set
    End Property

    ''' <summary>
    ''' True when there is no thumbnail or the thumbnail is one of the two placeholder bitmaps. Both
    ''' placeholders are re-encoded with Utilities.ToBytes on every read and compared byte by byte
    ''' with SequenceEqual, so only an image whose bytes differ from both placeholders enables the
    ''' button.
    ''' </summary>
    Public ReadOnly Property IsDisableButton As Boolean
        Get
            If ImagePeopleThumbnail Is Nothing Then
                Return True
            Else
                Dim outputImageBytes = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegisterRev))
                Dim outputImageThumbnailBytes = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister))

                ' The thumbnail must be a BitmapImage at this point, because CType throws
                ' InvalidCastException for any other ImageSource type.
                Dim bytes As Byte() = Utilities.ToBytes(CType(ImagePeopleThumbnail, BitmapImage))
                If (System.Linq.Enumerable.SequenceEqual(bytes, outputImageBytes) OrElse System.Linq.Enumerable.SequenceEqual(bytes, outputImageThumbnailBytes)) Then
                    Return True
                End If
                Return False
            End If
        End Get
    End Property

    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            ' Same rule as WatchListName, but the limit is RemarkMaxLength: an over-long remark
            ' shows a warning and is truncated. Null or empty values are stored as they are.
            If Not String.IsNullOrEmpty(value) Then

                If (value.Length > RemarkMaxLength) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistRemarkExceedMessage, My.Resources.PeopleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    value = value.Substring(0, RemarkMaxLength)
                End If
            End If
            _Remarks = value
            OnPropertyChanged("Remarks")
            SetPropertiesChangeForItemSelected(Constants.WatchListPropertiesChange.Remarks)
        End Set
    End Property

    ''' <summary>
    ''' Starts as the plain placeholder. IsDisableButton treats this bitmap as "no image".
    ''' </summary>
    Private _ImagePeopleThumbnail As ImageSource = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister)
    Public Property ImagePeopleThumbnail() As ImageSource
        Get
            Return _ImagePeopleThumbnail
        End Get
        Set(value As ImageSource)
            _ImagePeopleThumbnail = value
            ' The clear menu is shown only for a real image, meaning bytes that match neither
            ' placeholder, and only while no item is selected or the selected item has no
            ' MatchingListId. For example, a new unsaved item with a photo shows it, and a saved
            ' item with a photo hides it. Setting Nothing leaves the visibility as it was.
            If value Is Nothing = False Then
                Dim imageOutputByte = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegisterRev))
                Dim outputImageByte = Utilities.ToBytes(CType(value, BitmapImage))
                Dim outputImageThumbnailBytes = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister))
                If (Not (System.Linq.Enumerable.SequenceEqual(imageOutputByte, outputImageByte) OrElse System.Linq.Enumerable.SequenceEqual(outputImageThumbnailBytes, outputImageByte))) Then
                    If PeopleItemSelected Is Nothing OrElse String.IsNullOrEmpty(PeopleItemSelected.MatchingListId) Then
                        VisibilityClearMenu = Visibility.Visible
                    Else
                        VisibilityClearMenu = Visibility.Collapsed
                    End If
                Else
                    VisibilityClearMenu = Visibility.Collapsed
                End If
            End If
            OnPropertyChanged("ImagePeopleThumbnail")
            ' IsDisableButton is computed from the thumbnail, so it has to be re-read whenever the
            ' thumbnail changes.
            OnPropertyChanged("IsDisableButton")
        End Set
    End Property

    Private _VisibilityClearMenu As Visibility
    Public Property VisibilityClearMenu() As Visibility
        Get
            Return _VisibilityClearMenu
        End Get
        Set(value As Visibility)
            _VisibilityClearMenu = value
            OnPropertyChanged("VisibilityClearMenu")
        End Set
    End Property

    ''' <summary>
    ''' Holds a deep copy of the caller's camera model, filtered to people-capable cameras.
    ''' Check-box changes here stay out of the caller's model. RemoveHandleFeatureItem and
    ''' ReleaseMemoryObject dispose it.
    ''' </summary>
    Private _CameraPeopleWatchlistModel As CameraSearchViewModel
    Public Property CameraPeopleWatchlistModel() As CameraSearchViewModel
        Get
            Return _CameraPeopleWatchlistModel
        End Get
        Set(value As CameraSearchViewModel)
            _CameraPeopleWatchlistModel = value
            OnPropertyChanged("CameraPeopleWatchlistModel")
        End Set
    End Property

    Private _IsChangedData As Boolean
    Public Property IsChangedData() As Boolean
        Get
            Return _IsChangedData
        End Get
        Set(value As Boolean)
            _IsChangedData = value
            ' Only items already stored on the server (non-empty MatchingListId) are stamped
            ' Edit. New or copied items keep their AddNew stamp, so SaveDataChanged still
            ' creates them with SetMatchingList instead of updating them.
            If _IsChangedData AndAlso PeopleItemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(PeopleItemSelected.MatchingListId) Then
                PeopleItemSelected.ModifiedTextType = CInt(Constants.ModifiedType.Edit)
            End If
            OnPropertyChanged("IsChangedData")
        End Set
    End Property
    Private _IsEnableFeatureItem As Boolean
    Public Property IsEnableFeatureItem() As Boolean
        Get
            Return _IsEnableFeatureItem
        End Get
        Set(value As Boolean)
            _IsEnableFeatureItem = value
            OnPropertyChanged("IsEnableFeatureItem")
            ' Only the gender, age, glasses and beard lists receive the IsEdited flag; see
            ' SetForegroundTextAll.
            SetForegroundTextAll(_IsEnableFeatureItem)
        End Set
    End Property
    ''' <summary>
    ''' Plain auto properties that raise no PropertyChanged, so a binding sees only their values at
    ''' the time it reads them.
    ''' </summary>
    Public Property StopParentScrollMapContainer As Boolean = True
    Public Property StopParentScrollCameraList As Boolean = True
    Public Property StopParentScrollMapList As Boolean = True

    Private _RelationThumbnailParam As RelationThumbnailParam
    Public Property RelationThumbnailParam() As RelationThumbnailParam
        Get
            Return _RelationThumbnailParam
        End Get
        Set(value As RelationThumbnailParam)
            _RelationThumbnailParam = value
            OnPropertyChanged("RelationThumbnailParam")
        End Set
    End Property

    ''' <summary>
    ''' Starts True. ParseFeatureItemAttribute sets it False when an attribute analysis produced no
    ''' rows, and ClearImagePeopleThumbnail and DeselectAllFeatureItem set it back to True.
    ''' </summary>
    Private _IsHasPeopleAttribute As Boolean = True
    Public Property IsHasPeopleAttribute() As Boolean
        Get
            Return _IsHasPeopleAttribute
        End Get
        Set(value As Boolean)
            _IsHasPeopleAttribute = value
            OnPropertyChanged("IsHasPeopleAttribute")
        End Set
    End Property

    Private _PeopleAttributes As ObservableCollection(Of AttributeItem)
    Public Property PeopleAttributes() As ObservableCollection(Of AttributeItem)
        Get
            Return _PeopleAttributes
        End Get
        Set(value As ObservableCollection(Of AttributeItem))
            _PeopleAttributes = value
            OnPropertyChanged("PeopleAttributes")
        End Set
    End Property

    ''' <summary>
    ''' Construction order matters. The collections and change flag are set up first, then the
    ''' attribute parameters are created and hooked. Next the camera copy is filtered and its
    ''' handlers attached, the map list is filtered to the remaining cameras, and finally the
    ''' watchlist is loaded synchronously from the server. IsChangedData = False runs while nothing
    ''' is selected, so it stamps no item.
    ''' </summary>
    Public Sub New(cameraPeopleWatchlist As CameraSearchViewModel)
        ' Both fields start as Nothing, so construction creates fresh collections here and the
        ' deletion queue begins empty.
        If _PeopleItems Is Nothing Then
            _PeopleItems = New ObservableCollection(Of PeopleWatchlistItem)
        End If
        If DeletePeopleDataItems Is Nothing Then
            DeletePeopleDataItems = New List(Of PeopleWatchlistItem)
        End If
        DeletePeopleDataItems.Clear()
        IsChangedData = False
        AddHandleFeatureItem()
        'load camera filter
        If (Not cameraPeopleWatchlist Is Nothing) Then
            ' Deep-copied so that resetting the counters, replacing the camera list and changing
            ' check boxes do not affect the model passed in.
            Me.CameraPeopleWatchlistModel = Utilities.DeepCopy(cameraPeopleWatchlist)
            Me.CameraPeopleWatchlistModel.IsExpandMapContainer = False
            Me.CameraPeopleWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Both
            ' Builds the supported-camera list for the people watchlist workspace. The
            ' selected-camera counter is then reset to zero, because no watchlist item is selected
            ' yet.
            Me.CameraPeopleWatchlistModel.CreateCameraSupportedList(Constants.PluginWorkspaceType.PeopleWatchlistMenu, Constants.SystemType.People)
            Me.CameraPeopleWatchlistModel.TotalCameraSelected = 0
            'Get only supported type for people case
            Dim lstCamera As List(Of CameraViewModel) = GetOnlySupportedTypeForCamera(Me.CameraPeopleWatchlistModel.CameraInfoList)
            Me.CameraPeopleWatchlistModel.CameraInfoList = New ObservableCollection(Of CameraViewModel)(lstCamera)
            ' Shows the count after filtering. For example, with three people-capable cameras the
            ' text reads as the resource text followed by " (3)".
            Me.CameraPeopleWatchlistModel.AvailableCameraText = String.Format("{0} ({1})", My.Resources.DisplayTextAvailableCameras, _CameraPeopleWatchlistModel.CameraInfoList.Count)
            Dim lstCameraInfo As New List(Of CameraViewModel)
            For Each cam In _CameraPeopleWatchlistModel.CameraInfoList
                ' Each camera's map check box is routed to MenuMapCameraItemChecked, which adds or
                ' removes that camera on the selected item. lstCameraInfo collects the same
                ' cameras to filter the map locations.
                AddHandler cam.OnHandleMenuMapCameraItemChecked, AddressOf MenuMapCameraItemChecked
                lstCameraInfo.Add(cam)
            Next
            For Each sp In _CameraPeopleWatchlistModel.SupportedCameraList
                ' Changes in the displayed selected-camera number mark the data changed.
                ' SetIsChangeData ignores its argument.
                AddHandler sp.OnHandleSetDislayNumberCameraSelect, AddressOf SetIsChangeData
            Next
            LoadMapItemByCamera(lstCameraInfo)
            _CameraPeopleWatchlistModel.SetDisplayNumberCameraSelect(True)
        End If
        ' Runs last and blocks until the request returns. If the request fails, the exception is
        ' logged and PeopleItems stays empty.
        GetPeopleMatchingFromServer()
    End Sub
    ''' <summary>
    ''' Returns a new list. It is empty when the input is Nothing. It keeps, in input order, each
    ''' camera whose Capability contains the lowercased people system type name; cameras with no
    ''' capability are skipped.
    ''' </summary>
    Public Function GetOnlySupportedTypeForCamera(CameraInfoList As ObservableCollection(Of CameraViewModel)) As List(Of CameraViewModel)
        Dim lstCamera As New List(Of CameraViewModel)
        If (CameraInfoList Is Nothing) Then
            Return lstCamera
        End If
        For Each cam In CameraInfoList
            If Not cam.Capability Is Nothing Then
                If (cam.Capability.Contains(Constants.SystemType.People.ToString.ToLower())) Then
                    lstCamera.Add(cam)
                End If
            End If
        Next
        Return lstCamera
    End Function
    ''' <summary>
    ''' Keeps each map location that has at least one camera in lstCameraInfo. Exit For stops at the
    ''' first match, so a location holding cameras A and B, with only B in the list, is added once.
    ''' If the location list is Nothing, nothing is replaced.
    ''' </summary>
    Private Sub LoadMapItemByCamera(lstCameraInfo As List(Of CameraViewModel))
        If _CameraPeopleWatchlistModel.MaplocationItemList IsNot Nothing Then
            Dim filteredMapItem As New List(Of MapItemViewModel)
            For Each item As MapItemViewModel In _CameraPeopleWatchlistModel.MaplocationItemList
                For Each itemMap As MapCameraItem In item.CameraItems
                    If (Not lstCameraInfo.FirstOrDefault(Function(a As CameraViewModel)
                                                             Return a.CameraId.Equals(itemMap.CameraId)
                                                         End Function) Is Nothing) Then
                        filteredMapItem.Add(item)
                        Exit For
                    End If
                Next
            Next
            _CameraPeopleWatchlistModel.MaplocationItemList = New ObservableCollection(Of MapItemViewModel)(filteredMapItem)
        End If
    End Sub

    ''' <summary>
    ''' Writes the backing fields directly, so no PropertyChanged is raised during construction. The
    ''' handler list here must match RemoveHandleFeatureItem one for one, or a parameter object
    ''' would keep a reference to this view model.
    ''' </summary>
    Private Sub AddHandleFeatureItem()
        _GenderParam = New GenderParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        _AgeParam = New AgeParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        _HairParam = New HairParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        _UpperParam = New UpperParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        _LowerParam = New LowerParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        _GlassesParam = New GlassesParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        _BeardParam = New BeardParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        _MaskParam = New MaskParam() With {.ItemControlType = Constants.ControlParmeterType.PeopleWatchlist}
        AddHandler _GenderParam.OnHandleItemChanged, AddressOf GenderItemSelectionChanged
        AddHandler _AgeParam.OnHandleItemChanged, AddressOf AgeItemSelectionChange
        AddHandler _HairParam.OnHandleItemChanged, AddressOf HairItemSelectionChanged
        AddHandler _UpperParam.OnHandleItemChanged, AddressOf UpperItemSelectionChanged
        AddHandler _LowerParam.OnHandleItemChanged, AddressOf LowerItemSelectionChanged
        AddHandler _GlassesParam.OnHandleItemChanged, AddressOf GlassesItemSelectionChanged
        AddHandler _BeardParam.OnHandleItemChanged, AddressOf BeardItemSelectionChanged
        AddHandler _MaskParam.OnHandleItemChanged, AddressOf MaskItemSelectionChanged
    End Sub

    ''' <summary>
    ''' Detaches the same eight handlers and the camera handlers, then disposes the camera model and
    ''' sets it to Nothing. ReleaseMemoryObject later finds it already cleared. An exception part
    ''' way through is logged, and any handlers after that point stay attached.
    ''' </summary>
    Private Sub RemoveHandleFeatureItem()
        Try
            RemoveHandler _GenderParam.OnHandleItemChanged, AddressOf GenderItemSelectionChanged
            RemoveHandler _AgeParam.OnHandleItemChanged, AddressOf AgeItemSelectionChange
            RemoveHandler _HairParam.OnHandleItemChanged, AddressOf HairItemSelectionChanged
            RemoveHandler _UpperParam.OnHandleItemChanged, AddressOf UpperItemSelectionChanged
            RemoveHandler _LowerParam.OnHandleItemChanged, AddressOf LowerItemSelectionChanged
            RemoveHandler _GlassesParam.OnHandleItemChanged, AddressOf GlassesItemSelectionChanged
            RemoveHandler _BeardParam.OnHandleItemChanged, AddressOf BeardItemSelectionChanged
            RemoveHandler _MaskParam.OnHandleItemChanged, AddressOf MaskItemSelectionChanged
            If (Not _CameraPeopleWatchlistModel Is Nothing) Then
                For Each cam As CameraViewModel In _CameraPeopleWatchlistModel.CameraInfoList
                    RemoveHandler cam.OnHandleMenuMapCameraItemChecked, AddressOf MenuMapCameraItemChecked
                Next
                For Each sp In _CameraPeopleWatchlistModel.SupportedCameraList
                    RemoveHandler sp.OnHandleSetDislayNumberCameraSelect, AddressOf SetIsChangeData
                Next
                CameraPeopleWatchlistModel.Dispose()
                CameraPeopleWatchlistModel = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Each parameter's change event maps to a key string that ChangeDataForItemSelected switches
    ''' on. The keys must match the Case labels there exactly.
    ''' </summary>
    Private Sub GenderItemSelectionChanged()
        ChangeDataForItemSelected("gender")
    End Sub

    Private Sub AgeItemSelectionChange()
        ChangeDataForItemSelected("age")
    End Sub

    Private Sub HairItemSelectionChanged()
        ChangeDataForItemSelected("hair")
    End Sub

    Private Sub UpperItemSelectionChanged()
        ChangeDataForItemSelected("upper")
    End Sub

    Private Sub LowerItemSelectionChanged()
        ChangeDataForItemSelected("lower")
    End Sub

    Private Sub BagItemSelectionChanged()
        ChangeDataForItemSelected("belongings")
    End Sub

    Private Sub GlassesItemSelectionChanged()
        ChangeDataForItemSelected("sunglasses")
    End Sub

    Private Sub BeardItemSelectionChanged()
        ChangeDataForItemSelected("beard")
    End Sub

    Private Sub MaskItemSelectionChanged()
        ChangeDataForItemSelected("face_mask")
    End Sub
    ''' <summary>
    ''' Copies the changed parameter's current value into the selected item. Hair, upper and lower
    ''' also copy the color and the excluded-color flag. Nothing happens when no item is selected.
    ''' </summary>
    Private Sub ChangeDataForItemSelected(attribute As String)
        If PeopleItemSelected Is Nothing = False Then
            Select Case attribute
                Case "gender"
                    PeopleItemSelected.Gender = Me.GenderParam.ItemChanged
                Case "age"
                    PeopleItemSelected.Age = Me.AgeParam.ItemChanged
                Case "hair"
                    PeopleItemSelected.HairStyle = Me.HairParam.ItemChanged
                    PeopleItemSelected.HairColor = Me.HairParam.ItemColorChanged
                    PeopleItemSelected.ExcludeHairColorSelect = Me.HairParam.ColorExcludedValue
                Case "upper"
                    PeopleItemSelected.UpperGarment = Me.UpperParam.ItemChanged
                    PeopleItemSelected.UpperColor = Me.UpperParam.ItemColorChanged
                    PeopleItemSelected.ExcludeUpperColorSelect = Me.UpperParam.ColorExcludedValue
                Case "lower"
                    PeopleItemSelected.LowerGarment = Me.LowerParam.ItemChanged
                    PeopleItemSelected.LowerColor = Me.LowerParam.ItemColorChanged
                    PeopleItemSelected.ExcludeLowerColorSelect = Me.LowerParam.ColorExcludedValue
                ' This key copies nothing into the item, but it still reaches the IsChangedData
                ' assignment below.
                Case "belongings"
                Case "sunglasses"
                    PeopleItemSelected.Sunglasses = Me.GlassesParam.ItemChanged
                Case "beard"
                    PeopleItemSelected.Beard = Me.BeardParam.ItemChanged
                Case "face_mask"
                    PeopleItemSelected.FaceMask = Me.MaskParam.ItemChanged
            End Select
            ' This assigns the gate's value instead of setting True. A change that arrives while
            ' SelectedChangeItem is loading therefore sets IsChangedData to False.
            IsChangedData = IsCheckedChangeData
        End If
    End Sub

    ''' <summary>
    ''' Writes valueChanged into every attribute string and excludeValue into the three
    ''' excluded-color flags, then drops the item's image and analysis data. When
    ''' DeselectAllFeatureItem runs because the selection was cleared, PeopleItemSelected is already
    ''' Nothing and this changes nothing.
    ''' </summary>
    Private Sub ResetFeatureItem(valueChanged As String, excludeValue As String)
        Try
            If PeopleItemSelected Is Nothing = False Then
                PeopleItemSelected.Gender = valueChanged
                PeopleItemSelected.Age = valueChanged
                PeopleItemSelected.HairStyle = valueChanged
                PeopleItemSelected.HairColor = valueChanged
                PeopleItemSelected.ExcludeHairColorSelect = excludeValue
                PeopleItemSelected.UpperGarment = valueChanged
                PeopleItemSelected.UpperColor = valueChanged
                PeopleItemSelected.ExcludeUpperColorSelect = excludeValue
                PeopleItemSelected.LowerGarment = valueChanged
                PeopleItemSelected.LowerColor = valueChanged
                PeopleItemSelected.ExcludeLowerColorSelect = excludeValue
                PeopleItemSelected.Sunglasses = valueChanged
                PeopleItemSelected.Beard = valueChanged
                PeopleItemSelected.FaceMask = valueChanged
                PeopleItemSelected.Base64ItemPeoplewatchlist = valueChanged
                PeopleItemSelected.ImageIDList = Nothing
                PeopleItemSelected.PeopleAttributes = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Each setter passes its own WatchListPropertiesChange member. IsCheckExpiredDate,
    ''' ExpiredDate, IsDisableMatching and IsDeleteRegis also recompute DeleteType. The member
    ''' arrives as its number in a string ("0" to "8") and is matched to the Case values through
    ''' VB's implicit conversion.
    ''' </summary>
    Private Sub SetPropertiesChangeForItemSelected(properties As String)
        ' With no selected item, the field keeps its new value but nothing is written back and
        ' nothing is marked changed.
        If PeopleItemSelected Is Nothing = False Then
            Dim isCheckDeleteType As Boolean = False
            Select Case properties
                Case Constants.WatchListPropertiesChange.WatchListName
                    PeopleItemSelected.MatchingListName = _WatchListName
                    PeopleItemSelected.PeopleWatchlistName = _WatchListName
                Case Constants.WatchListPropertiesChange.IsEnableMatching
                    PeopleItemSelected.MatchingStatus = IIf(_IsEnableMatching, "enable", "disable")
                Case Constants.WatchListPropertiesChange.Color
                    PeopleItemSelected.DayNight = IIf(_IsColorImageOnly, Constants.ColorImageOnlyParameter.monochrome.ToString(), Constants.ColorImageOnlyParameter.color.ToString())
                Case Constants.WatchListPropertiesChange.Similarity
                    PeopleItemSelected.Similarity = _AlarmSensitivityValue
                Case Constants.WatchListPropertiesChange.IsCheckExpiredDate
                    PeopleItemSelected.IsExpiredDateItem = _IsCheckedExpiredDate
                    isCheckDeleteType = True
                Case Constants.WatchListPropertiesChange.ExpiredDate
                    ' A date without a value is stored on the item as Nothing rather than as an
                    ' empty nullable.
                    PeopleItemSelected.ExpireDate = IIf(_ExpiredDate.HasValue = False, Nothing, _ExpiredDate)
                    isCheckDeleteType = True
                Case Constants.WatchListPropertiesChange.IsDisableMatching
                    PeopleItemSelected.IsDisableMatchingItem = _IsDisableMatching
                    isCheckDeleteType = True
                Case Constants.WatchListPropertiesChange.IsDeleteRegis
                    PeopleItemSelected.IsDeleteRegistrationItem = _IsDeleteRegistration
                    isCheckDeleteType = True
                Case Constants.WatchListPropertiesChange.Remarks
                    PeopleItemSelected.Remarks = _Remarks
            End Select
            ' Only the expiry and delete-mode properties affect DeleteType, so only they trigger a
            ' recompute.
            If isCheckDeleteType Then
                SetDeleteTypeForItemSelected()
            End If
            ' While SelectedChangeItem is loading, the gate is False, so values copied into the
            ' item do not count as edits.
            If IsCheckedChangeData Then
                IsChangedData = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' DeleteType follows IsDisableMatchingItem alone. For example, with both IsDisableMatchingItem
    ''' and IsDeleteRegistrationItem True, the result is "stop-matching"; "physical" appears only
    ''' when disable-matching is off.
    ''' </summary>
    Private Sub SetDeleteTypeForItemSelected()
        If PeopleItemSelected Is Nothing = False Then
            If PeopleItemSelected.IsDisableMatchingItem Then
                PeopleItemSelected.DeleteType = "stop-matching"
            Else
                PeopleItemSelected.DeleteType = "physical"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Keeps the selected item's camera list in step with one map check box, matching entries by
    ''' the pair of camera id and server id. A duplicate add or a remove of an absent entry is
    ''' skipped, so re-applying the same state leaves IsChangedData alone. This path sets
    ''' IsChangedData without consulting IsCheckedChangeData.
    ''' </summary>
    Private Sub MenuMapCameraItemChecked(cameraId As String, srvID As String, value As Boolean)
        Try
            If PeopleItemSelected IsNot Nothing Then
                ' Items read from the server may have no camera list, so one is created before the
                ' first add or remove.
                If PeopleItemSelected.Cameras Is Nothing Then
                    PeopleItemSelected.Cameras = New List(Of CameraSectionItem)
                End If
                If Not value Then
                    Dim existCam = PeopleItemSelected.Cameras.FirstOrDefault(Function(a As CameraSectionItem)
                                                                                 Return a.CameraID.Equals(cameraId) AndAlso a.SrvId.Equals(srvID)
                                                                             End Function)
                    If Not existCam Is Nothing Then
                        PeopleItemSelected.Cameras.Remove(existCam)
                        IsChangedData = True
                    End If
                Else
                    Dim item As New CameraSectionItem With {.CameraID = cameraId, .SrvId = srvID}
                    Dim existCam = PeopleItemSelected.Cameras.FirstOrDefault(Function(a As CameraSectionItem)
                                                                                 Return a.CameraID.Equals(item.CameraID) AndAlso a.SrvId.Equals(item.SrvId)
                                                                             End Function)
                    If existCam Is Nothing Then 'add
                        PeopleItemSelected.Cameras.Add(item)
                        IsChangedData = True
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Any display-number event counts as a change; isLoaded is not read.
    ''' </summary>
    Public Sub SetIsChangeData(isLoaded As Boolean)
        IsChangedData = True
    End Sub
    ''' <summary>
    ''' For each attribute list, selects the entry whose ValueRequest equals the item's value
    ''' ignoring case and deselects the rest. For example, Gender "Male" selects the entry with
    ''' ValueRequest "male". A Nothing item or isDeselectAll deselects every entry.
    ''' IsFlagNotRaiseChange, or IsFlagNotChangeData for the exclude switches, is raised for each
    ''' assignment and lowered right after it.
    ''' </summary>
    Private Sub UpdateApperanceBySelectedItem(itemSelected As PeopleWatchlistItem, isDeselectAll As Boolean)
        Try
            For Each gender In Me.GenderParam.GenderList
                gender.IsFlagNotRaiseChange = True
                gender.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.Gender) _
                                    AndAlso gender.ValueRequest.ToLower().Equals(itemSelected.Gender.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                gender.IsFlagNotRaiseChange = False
            Next

            For Each age In Me.AgeParam.AgeList
                age.IsFlagNotRaiseChange = True
                age.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.Age) _
                                    AndAlso age.ValueRequest.ToLower().Equals(itemSelected.Age.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                age.IsFlagNotRaiseChange = False
            Next

            For Each hairStype In Me.HairParam.HairTypeList
                hairStype.IsFlagNotRaiseChange = True
                hairStype.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.HairStyle) _
                                    AndAlso hairStype.ValueRequest.ToLower().Equals(itemSelected.HairStyle.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                hairStype.IsFlagNotRaiseChange = False
            Next

            For Each hairColor In Me.HairParam.HairColorList
                hairColor.IsFlagNotRaiseChange = True
                hairColor.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.HairColor) _
                                    AndAlso hairColor.ValueRequest.ToLower().Equals(itemSelected.HairColor.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                hairColor.IsFlagNotRaiseChange = False
            Next
            Me.HairParam.IsFlagNotChangeData = True
            ' Excluded only when the item's flag is exactly "yes"; "Yes" or "no" leave the switch
            ' off.
            Me.HairParam.IsExcluded = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.ExcludeHairColorSelect) _
                                    AndAlso "yes".Equals(itemSelected.ExcludeHairColorSelect) _
                                    AndAlso Not isDeselectAll, True, False)
            Me.HairParam.IsFlagNotChangeData = False

            For Each topType In Me.UpperParam.UpperTypeList
                topType.IsFlagNotRaiseChange = True
                topType.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.UpperGarment) _
                                    AndAlso topType.ValueRequest.ToLower().Equals(itemSelected.UpperGarment.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                topType.IsFlagNotRaiseChange = False
            Next

            For Each topColor In Me.UpperParam.UpperColorList
                topColor.IsFlagNotRaiseChange = True
                topColor.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.UpperColor) _
                                    AndAlso topColor.ValueRequest.ToLower().Equals(itemSelected.UpperColor.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                topColor.IsFlagNotRaiseChange = False
            Next
            Me.UpperParam.IsFlagNotChangeData = True
            Me.UpperParam.IsExcluded = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.ExcludeUpperColorSelect) _
                                    AndAlso "yes".Equals(itemSelected.ExcludeUpperColorSelect) _
                                    AndAlso Not isDeselectAll, True, False)
            Me.UpperParam.IsFlagNotChangeData = False

            For Each lowerType In Me.LowerParam.LowerTypeList
                lowerType.IsFlagNotRaiseChange = True
                lowerType.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.LowerGarment) _
                                    AndAlso lowerType.ValueRequest.ToLower().Equals(itemSelected.LowerGarment.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                lowerType.IsFlagNotRaiseChange = False
            Next

            For Each lowerColor In Me.LowerParam.LowerColorList
                lowerColor.IsFlagNotRaiseChange = True
                lowerColor.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.LowerColor) _
                                    AndAlso lowerColor.ValueRequest.ToLower().Equals(itemSelected.LowerColor.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                lowerColor.IsFlagNotRaiseChange = False
            Next
            Me.LowerParam.IsFlagNotChangeData = True
            Me.LowerParam.IsExcluded = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.ExcludeLowerColorSelect) _
                                    AndAlso "yes".Equals(itemSelected.ExcludeLowerColorSelect) _
                                    AndAlso Not isDeselectAll, True, False)
            Me.LowerParam.IsFlagNotChangeData = False

            For Each glasses In Me.GlassesParam.GlassesList
                glasses.IsFlagNotRaiseChange = True
                glasses.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.Sunglasses) _
                                    AndAlso glasses.ValueRequest.ToLower().Equals(itemSelected.Sunglasses.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                glasses.IsFlagNotRaiseChange = False
            Next

            For Each beards In Me.BeardParam.BeardList
                beards.IsFlagNotRaiseChange = True
                beards.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.Beard) _
                                    AndAlso beards.ValueRequest.ToLower().Equals(itemSelected.Beard.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                beards.IsFlagNotRaiseChange = False
            Next

            For Each mask In Me.MaskParam.Masklist
                mask.IsFlagNotRaiseChange = True
                mask.IsSelect = IIf(itemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemSelected.FaceMask) _
                                    AndAlso mask.ValueRequest.ToLower().Equals(itemSelected.FaceMask.ToLower()) _
                                    AndAlso Not isDeselectAll, True, False)
                ' Face-mask entries also swap icons: the selected one gets the normal image and
                ' the others get the "disable" variant.
                If (mask.IsSelect) Then
                    mask.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(mask.MaskType, String.Empty)
                Else
                    mask.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(mask.MaskType, "disable")
                End If
                mask.IsFlagNotRaiseChange = False
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Blocking call. The list is rebuilt only when the response status is "true" and both
    ''' ResultBody and MatchingList are present; otherwise PeopleItems keeps its current contents.
    ''' Items built here get no ModifiedTextType, so SaveDataChanged skips them until they are
    ''' edited.
    ''' </summary>
    Private Sub GetPeopleMatchingFromServer()
        Try
            Dim request As New GetMatchingRequest()
            Dim response As SectionPeopleGetResponse = RequestAPI.GetInstance().GetPeopleWatchlist(request)
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) AndAlso response.ResultBody IsNot Nothing Then
                If response.ResultBody.MatchingList IsNot Nothing Then
                    If _PeopleItems Is Nothing Then
                        PeopleItems = New ObservableCollection(Of PeopleWatchlistItem)
                    End If
                    ' Clearing instead of replacing keeps the same collection instance that the
                    ' view is bound to.
                    PeopleItems.Clear()
                    For Each itemSectionPeopleGet As SectionPeopleGetResponseItem In response.ResultBody.MatchingList
                        ' When the server gives no list name, the matching_list_id is shown as the
                        ' display name, while MatchingListName stays empty.
                        Dim peopleItem As PeopleWatchlistItem = New PeopleWatchlistItem() With {
                                                        .PeopleWatchlistName = IIf(Not String.IsNullOrEmpty(itemSectionPeopleGet.MatchingListName), itemSectionPeopleGet.MatchingListName, itemSectionPeopleGet.matching_list_id),
                                                        .MatchingListId = itemSectionPeopleGet.matching_list_id,
                                                        .MatchingListName = itemSectionPeopleGet.MatchingListName,
                                                        .Age = itemSectionPeopleGet.Age,
                                                        .Gender = itemSectionPeopleGet.Gender,
                                                        .HairStyle = itemSectionPeopleGet.HairStyle,
                                                        .HairColor = itemSectionPeopleGet.HairColor,
                                                        .ExcludeHairColorSelect = itemSectionPeopleGet.ExcludeHairColorSelect,
                                                        .UpperGarment = itemSectionPeopleGet.UpperGarment,
                                                        .UpperColor = itemSectionPeopleGet.UpperColor,
                                                        .ExcludeUpperColorSelect = itemSectionPeopleGet.ExcludeUpperColorSelect,
                                                        .LowerGarment = itemSectionPeopleGet.LowerGarment,
                                                        .LowerColor = itemSectionPeopleGet.LowerColor,
                                                        .ExcludeLowerColorSelect = itemSectionPeopleGet.ExcludeLowerColorSelect,
                                                        .Beard = itemSectionPeopleGet.Beard,
                                                        .Sunglasses = itemSectionPeopleGet.Sunglasses,
                                                        .FaceMask = itemSectionPeopleGet.FaceMask,
                                                        .DayNight = itemSectionPeopleGet.DayNight,
                                                        .Cameras = itemSectionPeopleGet.Cameras,
                                                        .Remarks = itemSectionPeopleGet.Remarks,
                                                        .Similarity = itemSectionPeopleGet.Similarity,
                                                        .MatchingStatus = itemSectionPeopleGet.MatchingStatus,
                                                        .DeleteType = itemSectionPeopleGet.DeleteType
                                }
                        ' Each thumbnail is fetched synchronously, one per item. A result that is
                        ' empty or not valid base64 is dropped, and the item then shows a
                        ' placeholder.
                        If Not String.IsNullOrEmpty(itemSectionPeopleGet.ThumbnailKey) Then
                            Dim ItemPeoplewatchlist = ResponseWrapper.GetThumbnailImageToBase64(itemSectionPeopleGet.ThumbnailKey, Nothing)
                            If Not String.IsNullOrEmpty(ItemPeoplewatchlist) AndAlso Utilities.ValidBase64String(ItemPeoplewatchlist) Then
                                peopleItem.Base64ItemPeoplewatchlist = ItemPeoplewatchlist
                            End If
                        End If

                        Dim expiredDateResult As DateTime
                        ' A parseable expiry is converted to local time and stored as the current
                        ' culture's short date and short time joined by a space. An unparseable
                        ' expiry leaves ExpireDate unset.
                        If Not String.IsNullOrEmpty(itemSectionPeopleGet.ExpireDate) Then
                            If DateTime.TryParse(itemSectionPeopleGet.ExpireDate, expiredDateResult) Then
                                Dim expiredDateResponse = DateTime.Parse(itemSectionPeopleGet.ExpireDate)
                                expiredDateResult = expiredDateResponse.ToLocalTime()
                                peopleItem.ExpireDate = expiredDateResult.ToShortDateString() & " " & expiredDateResult.ToShortTimeString()
                            End If
                        End If

                        ' Only the two known delete types set the check-box flags; any other value
                        ' leaves both flags at their defaults.
                        Select Case peopleItem.DeleteType
                            Case "physical"
                                peopleItem.IsDeleteRegistrationItem = True
                                peopleItem.IsDisableMatchingItem = False
                            Case "stop-matching"
                                peopleItem.IsDisableMatchingItem = True
                                peopleItem.IsDeleteRegistrationItem = False
                        End Select
                        ' Any non-Nothing expiry from the server marks the box checked, including
                        ' an empty or unparseable one.
                        peopleItem.IsExpiredDateItem = IIf(Not itemSectionPeopleGet.ExpireDate Is Nothing, True, False)
                        PeopleItems.Add(peopleItem)
                    Next
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each returned image reference and fetches its thumbnail as base64, keeping it only
    ''' when valid. A Nothing input gives an empty list. Any exception is logged and the partly
    ''' built list is cleared, so callers get all entries or none.
    ''' </summary>
    Public Function CreateImageIdList(imageIDListResult As List(Of PeopleImageItemResponse)) As List(Of PeopleImageIdItem)
        Dim imageIDList As New List(Of PeopleImageIdItem)
        Try
            If imageIDListResult Is Nothing Then
                Return imageIDList
            End If
            For Each Imageitem In imageIDListResult
                Dim imageID As PeopleImageIdItem = New PeopleImageIdItem() With {
                            .ImageID = Imageitem.ImageID,
                            .PeopleCoordinateX = Imageitem.PeopleCoordinateX,
                            .PeopleCoordinateY = Imageitem.PeopleCoordinateY,
                            .PeopleHeight = Imageitem.PeopleHeight,
                            .PeopleWidth = Imageitem.PeopleWidth,
                            .ThumbnailKey = Imageitem.ThumbnailKey
                        }
                If Not String.IsNullOrEmpty(imageID.ThumbnailKey) Then
                    Dim thumbnailImageBase64 = ResponseWrapper.GetThumbnailImageToBase64(imageID.ThumbnailKey, Nothing)
                    If Not String.IsNullOrEmpty(thumbnailImageBase64) AndAlso Utilities.ValidBase64String(thumbnailImageBase64) Then
                        imageID.Base64ThumbnailResponse = thumbnailImageBase64
                    End If
                End If
                imageIDList.Add(imageID)
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            imageIDList.Clear()
        End Try
        Return imageIDList
    End Function

    ''' <summary>
    ''' Builds the body used for both creating and updating. Optional attributes are sent only when
    ''' non-empty, so an empty value is omitted rather than sent blank. On any exception it returns
    ''' Nothing, and SaveDataChanged then skips the item without counting a success or a failure.
    ''' </summary>
    Private Function CreateBodyContentRequest(item As PeopleWatchlistItem) As SetMatchingRequest
        Dim body As SetMatchingRequest = Nothing
        Try
            body = New SetMatchingRequest
            body.SectionPeople = New SectionPeopleSetRequest
            body.SectionPeople.MatchingListName = item.MatchingListName
            If item.Cameras IsNot Nothing AndAlso item.Cameras.Count > 0 Then
                body.SectionPeople.Cameras = item.Cameras
            End If
            Dim convertValueTime As Date = New Date
            ' The expiry is sent only when its box is checked and the text parses. It is converted
            ' to UTC and formatted with the en-US culture, so the "yyyy-MM-dd HH:mm" digits and
            ' separators do not depend on the user's culture.
            If (item.IsExpiredDateItem AndAlso Date.TryParse(item.ExpireDate, convertValueTime)) Then
                body.SectionPeople.ExpireDate = convertValueTime.ToUniversalTime().ToString("yyyy-MM-dd HH:mm", New System.Globalization.CultureInfo("en-US"))
            End If
            body.SectionPeople.DeleteType = item.DeleteType
            body.SectionPeople.MatchingStatus = item.MatchingStatus
            If Not String.IsNullOrEmpty(item.Base64ItemPeoplewatchlist) Then
                body.SectionPeople.Image = item.Base64ItemPeoplewatchlist
            End If
            If Not String.IsNullOrEmpty(item.Gender) Then
                ' Gender is the only attribute lowercased before sending; the others go out as
                ' stored.
                body.SectionPeople.Gender = item.Gender.ToLower
            End If
            If Not String.IsNullOrEmpty(item.Age) Then
                body.SectionPeople.Age = item.Age
            End If
            If Not String.IsNullOrEmpty(item.HairStyle) Then
                body.SectionPeople.HairStyle = item.HairStyle
            End If
            ' An excluded-color flag is sent only together with its color, so a flag set without a
            ' color is not transmitted.
            If Not String.IsNullOrEmpty(item.HairColor) Then
                body.SectionPeople.HairColor = item.HairColor
                body.SectionPeople.ExcludeHairColorSelect = item.ExcludeHairColorSelect
            End If
            If Not String.IsNullOrEmpty(item.UpperGarment) Then
                body.SectionPeople.UpperGarment = item.UpperGarment
            End If
            If Not String.IsNullOrEmpty(item.UpperColor) Then
                body.SectionPeople.UpperColor = item.UpperColor
                body.SectionPeople.ExcludeUpperColorSelect = item.ExcludeUpperColorSelect
            End If
            If Not String.IsNullOrEmpty(item.LowerGarment) Then
                body.SectionPeople.LowerGarment = item.LowerGarment
            End If
            If Not String.IsNullOrEmpty(item.LowerColor) Then
                body.SectionPeople.LowerColor = item.LowerColor
                body.SectionPeople.ExcludeLowerColorSelect = item.ExcludeLowerColorSelect
            End If
            If Not String.IsNullOrEmpty(item.Sunglasses) Then
                body.SectionPeople.Sunglasses = item.Sunglasses
            End If
            If Not String.IsNullOrEmpty(item.FaceMask) Then
                body.SectionPeople.FaceMask = item.FaceMask
            End If
            If Not String.IsNullOrEmpty(item.Beard) Then
                body.SectionPeople.Beard = item.Beard
            End If
            If Not String.IsNullOrEmpty(item.DayNight) Then
                body.SectionPeople.DayNight = item.DayNight
            End If
            ' Similarity is stored as the enum's numeric text and compared with High and Low
            ' formatted with "d". Anything else, including Nothing or a word such as "high", is
            ' sent as "middle".
            Dim strSimilarity As String = "middle"
            Select Case item.Similarity
                Case Constants.SimilarityType.High.ToString("d")
                    strSimilarity = "high"
                Case Constants.SimilarityType.Low.ToString("d")
                    strSimilarity = "low"
            End Select
            body.SectionPeople.Similarity = strSimilarity
            body.SectionPeople.Remarks = item.Remarks
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            body = Nothing
        End Try
        Return body
    End Function

    ''' <summary>
    ''' Deletes each queued item that has a server id and counts results through the ByRef counters.
    ''' Items never saved, with no id, are dropped without a request. The queue is cleared
    ''' afterwards, so failed deletions are not retried on the next save.
    ''' </summary>
    Private Sub DeleteItemPeopleWatchlist(ByRef intDeleteSuccess As Integer, ByRef intDeleteFailure As Integer)
        If DeletePeopleDataItems Is Nothing = False Then
            For Each itemDelete In DeletePeopleDataItems
                If Not String.IsNullOrEmpty(itemDelete.MatchingListId) Then
                    Dim responseDelete As DeleteMatchingResponse = RequestAPI.GetInstance().DeleteMatchingList(Constants.SystemType.People.ToString.ToLower, itemDelete.MatchingListId)
                    If responseDelete IsNot Nothing AndAlso responseDelete.StatusBody IsNot Nothing AndAlso "true".Equals(responseDelete.StatusBody.Status) Then
                        intDeleteSuccess += 1
                    Else
                        intDeleteFailure += 1
                    End If
                End If
            Next
            DeletePeopleDataItems.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Numeric text is returned as parsed, with no range check: "2" gives 2. Otherwise "low" gives
    ''' 0, "high" gives 2, and anything else, including "middle" or a differently cased "High",
    ''' gives 1.
    ''' </summary>
    Private Function GetSimilarityValue(similarityValue As String) As Integer
        Dim alarmSensitivityValueFromServerNumber As Integer = 0
        Dim isNumber As Boolean = Integer.TryParse(similarityValue, alarmSensitivityValueFromServerNumber)
        If isNumber Then
            Return alarmSensitivityValueFromServerNumber
        Else
            Dim alarmSensitivityValueFromServerText As Integer = 1 'default is mid value
            Select Case similarityValue
                Case "low".ToLower
                    alarmSensitivityValueFromServerText = 0
                Case "high".ToLower
                    alarmSensitivityValueFromServerText = 2
            End Select
            Return alarmSensitivityValueFromServerText
        End If
    End Function

    ''' <summary>
    ''' Resets each bound field through its setter. When an item is selected and the gate is open,
    ''' each reset is written into that item and marks the data changed. isDeleteItem also clears
    ''' the name. The attribute lists are then deselected and the item's attribute data cleared.
    ''' </summary>
    Public Sub DeselectAllFeatureItem(itemSelected As PeopleWatchlistItem, Optional isDeleteItem As Boolean = False)
        Try
            If isDeleteItem Then
                WatchListName = String.Empty
            End If
            IsEnableMatching = False
            IsColorImageOnly = False
            AlarmSensitivityValue = 1
            IsCheckedExpiredDate = False
            ' The date returns to two days from now even though the expiry box is unchecked, so
            ' checking it later starts from that date.
            ExpiredDate = DateTime.Now.AddDays(2)
            IsDisableMatching = True
            IsDeleteRegistration = False
            Remarks = String.Empty
            ' The reversed placeholder marks an unsaved item (no id). The plain one is used
            ' otherwise and when no item is passed.
            If itemSelected IsNot Nothing AndAlso String.IsNullOrEmpty(itemSelected.MatchingListId) Then
                ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegisterRev)
            Else
                ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister)
            End If
            PeopleAttributes = Nothing
            IsHasPeopleAttribute = True
            UpdateApperanceBySelectedItem(itemSelected, True)
            ' Attribute strings become Nothing and excluded flags become "no", the value that
            ' UpdateApperanceBySelectedItem reads as not excluded.
            ResetFeatureItem(Nothing, "no")
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a new item, or a copy of watchistItem, and selects it. With 12 or more items it shows a
    ''' message and adds nothing, so this path stops at twelve. Copies receive a new name and an
    ''' empty id so that saving creates them. New items receive defaults and every camera in the
    ''' filtered camera list.
    ''' </summary>
    Public Sub AddOrCopyWatchlistItem(Optional watchistItem As PeopleWatchlistItem = Nothing)
        Try
            If PeopleItems Is Nothing Then
                Return
            End If
            If PeopleItems.Count > 11 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistItemExceedMessage, My.Resources.PeopleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                Return
            End If
            Dim peopleDefaultWatchList As PeopleWatchlistItem = Nothing
            ' The probe name uses the next index padded to two digits. For example, with two items
            ' the index 3 becomes "03"; from ten onward the number is unchanged.
            ' Utilities.GeneratePeopleWatchlistName receives the count and how many existing names
            ' already contain that text.
            Dim suspiciousPeople As String = String.Format("{0} {1}", My.Resources.SuspiciousPeopleWatchlistName, (PeopleItems.Count + 1).ToString.PadLeft(2, "0"c))
            Dim lstSameItem = (From cam In PeopleItems Where cam.PeopleWatchlistName.Contains(suspiciousPeople))
            Dim countSameName = lstSameItem.Count
            Dim newMatchingListName As String = Utilities.GeneratePeopleWatchlistName(PeopleItems.Count, countSameName)
            If Not watchistItem Is Nothing Then 'add with copy
                ' The deep copy keeps the source's attributes, cameras, image and settings. Only
                ' the names and the id are replaced.
                peopleDefaultWatchList = Utilities.DeepCopy(watchistItem)
                peopleDefaultWatchList.MatchingListName = newMatchingListName
                peopleDefaultWatchList.PeopleWatchlistName = peopleDefaultWatchList.MatchingListName
                peopleDefaultWatchList.MatchingListId = String.Empty
            Else
                peopleDefaultWatchList = New PeopleWatchlistItem() With {
                                                   .PeopleWatchlistName = newMatchingListName,
                                                   .MatchingStatus = "enable",
                                                   .DayNight = Constants.ColorImageOnlyParameter.color.ToString,
                                                   .Similarity = 1,
                                                   .ExpireDate = DateTime.Now.AddDays(2),
                                                   .IsExpiredDateItem = False,
                                                   .IsDisableMatchingItem = True,
                                                   .Remarks = String.Empty
                                                }
                ' The camera model must exist here. If it is Nothing, the loop throws, the
                ' exception is logged, and no item is added.
                For Each cam In CameraPeopleWatchlistModel.CameraInfoList
                    Dim camItem As CameraSectionItem = New CameraSectionItem With {.CameraID = cam.CameraId, .SrvId = cam.SrvId}
                    peopleDefaultWatchList.Cameras.Add(camItem)
                Next
            End If
            ' The AddNew stamp is set before the item is selected. SelectedChangeItem then sees a
            ' stamp and keeps it, so SaveDataChanged sends the item.
            peopleDefaultWatchList.ModifiedTextType = CInt(Constants.ModifiedType.AddNew)
            PeopleItems.Add(peopleDefaultWatchList)
            ' Selecting runs SelectedChangeItem, which loads the new item into the fields with the
            ' gate closed. IsChangedData is set only afterwards.
            PeopleItemSelected = peopleDefaultWatchList
            IsChangedData = True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first item with the same display name and the same id. String.Equals treats two
    ''' Nothing ids as equal, so unsaved items match by name. The item is queued for deletion,
    ''' removed from the list, and the selection cleared, which resets the fields and marks the data
    ''' changed.
    ''' </summary>
    Public Sub RemovePeopleWachlistItem(item As PeopleWatchlistItem)
        If item IsNot Nothing Then
            Try
                If PeopleItems IsNot Nothing Then
                    Dim existItem = PeopleItems.FirstOrDefault(Function(a As PeopleWatchlistItem)
                                                                   Return a.PeopleWatchlistName.Equals(item.PeopleWatchlistName) AndAlso String.Equals(a.MatchingListId, item.MatchingListId)
                                                               End Function)
                    If Not existItem Is Nothing Then
                        DeletePeopleDataItems.Add(existItem)
                        PeopleItems.Remove(existItem)
                        PeopleItemSelected = Nothing
                    End If
                End If
            Catch ex As Exception
                Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs three checks in order: blank names, items without cameras, and stamped items without
    ''' any attribute. The first failing check shows a message and returns before any server call,
    ''' including deletions, and leaves IsChangedData as it was. After that come the deletions, then
    ''' one create or update request for each stamped item, and finally a summary message.
    ''' </summary>
    Public Sub SaveDataChanged()
        Try
            Dim intDeleteSuccess As Integer = 0
            Dim intDeleteFailure As Integer = 0
            Dim intAddSuccess As Integer = 0
            Dim intAddFailure As Integer = 0
            Dim intUpdateSuccess As Integer = 0
            Dim intUpdateFailure As Integer = 0
            If PeopleItems IsNot Nothing Then
                ' Names made only of spaces count as blank because of Trim.
                Dim nameBlank = (From cam In PeopleItems Where String.IsNullOrEmpty(cam.PeopleWatchlistName.Trim)).Any
                If (nameBlank) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistItemMatchingNameBlankMessage, My.Resources.PeopleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                End If
                ' Names of all offending items are joined with ", " into one message, so the user
                ' sees every missing-camera item at once.
                Dim lstNoCameraSelect = (From cam In PeopleItems Where (cam.Cameras Is Nothing OrElse cam.Cameras.Count = 0)).Select(Function(x) x.PeopleWatchlistName).ToList()
                If (lstNoCameraSelect Is Nothing = False AndAlso lstNoCameraSelect.Count > 0) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", lstNoCameraSelect), My.Resources.PeopleWatchlistSetupTitle,
                                                              Constants.MessageLayoutType.OKLayout, My.Resources.NoCameraFilterSelect, True), False, True, 1)
                    Return
                End If
                ' Only items with a pending stamp are checked. Each needs at least one of the
                ' eleven attribute values; DayNight and the excluded-color flags do not count.
                Dim lstWatchListFeatureName = (From cam In PeopleItems Where Not String.IsNullOrEmpty(cam.ModifiedTextType) AndAlso Not cam.ModifiedTextType.Equals(Constants.ModifiedType.None.ToString("d")) AndAlso String.IsNullOrEmpty(cam.Age) AndAlso String.IsNullOrEmpty(cam.Gender) AndAlso
                                        String.IsNullOrEmpty(cam.HairStyle) AndAlso String.IsNullOrEmpty(cam.HairColor) AndAlso String.IsNullOrEmpty(cam.UpperGarment) AndAlso String.IsNullOrEmpty(cam.UpperColor) AndAlso
                    String.IsNullOrEmpty(cam.LowerGarment) AndAlso String.IsNullOrEmpty(cam.LowerColor) AndAlso String.IsNullOrEmpty(cam.Sunglasses) AndAlso String.IsNullOrEmpty(cam.Beard) AndAlso String.IsNullOrEmpty(cam.FaceMask)).Select(Function(x) x.PeopleWatchlistName).ToList()
                If (lstWatchListFeatureName Is Nothing = False AndAlso lstWatchListFeatureName.Count > 0) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", lstWatchListFeatureName), My.Resources.PeopleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, My.Resources.NoFeaturesSelect, True), False, True, 1)
                    Return
                End If
                DeleteItemPeopleWatchlist(intDeleteSuccess, intDeleteFailure)
                For Each cam In PeopleItems
                    If Not String.IsNullOrEmpty(cam.ModifiedTextType) AndAlso Not cam.ModifiedTextType.Equals(Constants.ModifiedType.None.ToString("d")) Then
                        Dim bodyRequest = CreateBodyContentRequest(cam)
                        If Not bodyRequest Is Nothing Then
                            ' An item with no id is created, and the returned id is stored so
                            ' later saves update it. An item with an id is updated. Success resets
                            ' the stamp to None; a failure keeps the stamp, so the next save sends
                            ' the item again.
                            If String.IsNullOrEmpty(cam.MatchingListId) Then
                                Dim response As SetMatchingResponse = RequestAPI.GetInstance().SetMatchingList(bodyRequest)
                                If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                                    cam.MatchingListId = response.ResultBody.MatchingListID
                                    cam.ModifiedTextType = CInt(Constants.ModifiedType.None)
                                    intAddSuccess += 1
                                Else
                                    intAddFailure += 1
                                End If
                            Else
                                Dim response As SetMatchingResponse = RequestAPI.GetInstance().UpdateMatchingList(bodyRequest, cam.MatchingListId)
                                If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                                    cam.ModifiedTextType = CInt(Constants.ModifiedType.None)
                                    intUpdateSuccess += 1
                                Else
                                    intUpdateFailure += 1
                                End If
                            End If
                        End If
                    End If
                Next
                ' A selected saved item that has no image falls back to the plain placeholder,
                ' which the thumbnail setter also uses to collapse the clear menu. Otherwise the
                ' menu is collapsed directly.
                If PeopleItemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(PeopleItemSelected.MatchingListId) AndAlso PeopleItemSelected.Base64ItemPeoplewatchlist Is Nothing Then
                    ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister)
                Else
                    VisibilityClearMenu = Visibility.Collapsed
                End If
            End If
            ' Each count adds a line only when it is above zero. The delete-failure line, last in
            ' order, gets no trailing newline. With no requests the summary box is not shown.
            Dim strResult = String.Empty
            If intAddSuccess > 0 Then
                strResult &= String.Format(My.Resources.AddItemsSuccessMessage, intAddSuccess) & Environment.NewLine
            End If
            If intAddFailure > 0 Then
                strResult &= String.Format(My.Resources.AddItemsFailureMessage, intAddFailure) & Environment.NewLine
            End If
            If intUpdateSuccess > 0 Then
                strResult &= String.Format(My.Resources.UpdateItemsSuccessMessage, intUpdateSuccess) & Environment.NewLine
            End If
            If intUpdateFailure > 0 Then
                strResult &= String.Format(My.Resources.UpdateItemsFailureMessage, intUpdateFailure) & Environment.NewLine
            End If
            If intDeleteSuccess > 0 Then
                strResult &= String.Format(My.Resources.DeleteItemsSuccessMessage, intDeleteSuccess) & Environment.NewLine
            End If
            If intDeleteFailure > 0 Then
                strResult &= String.Format(My.Resources.DeleteItemsFailureMessage, intDeleteFailure)
            End If
            If Not String.IsNullOrEmpty(strResult) Then
                Utilities.ShowMessageBox(New MessageBoxUI(strResult, My.Resources.PeopleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, My.Resources.ReopenEventMonitorMessage, False) With {.SizeToContent = SizeToContent.Height}, False, True, 1)
            End If
            ' Cleared after any save attempt that passed validation, even if some requests failed;
            ' the failed items keep their stamps.
            IsChangedData = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Loads an item into the fields, or resets the fields for Nothing. The setters write into
    ''' PeopleItemSelected, so values land on item only when it is the current selection, as when
    ''' called from that property's setter.
    ''' </summary>
    Public Sub SelectedChangeItem(item As PeopleWatchlistItem)
        Try
            If (Not _CameraPeopleWatchlistModel Is Nothing) Then
                _CameraPeopleWatchlistModel.IsExpandMapContainer = False
            End If
            If (Not PeopleAttributes Is Nothing) Then
                PeopleAttributes.Clear()
            End If
            If item IsNot Nothing Then
                ' Closes the gate for the whole load so the copied values are not treated as
                ' edits. The gate is reopened only after the attribute lists have been updated.
                IsCheckedChangeData = False
                IsEnableFeatureItem = True
                ' Goes through the setter, so a stored name over 64 characters is truncated and
                ' written back into the item.
                WatchListName = item.PeopleWatchlistName
                If Not String.IsNullOrEmpty(item.Similarity) Then
                    AlarmSensitivityValue = GetSimilarityValue(item.Similarity)
                Else
                    AlarmSensitivityValue = 1
                End If
                ' An empty or unparseable expiry leaves ExpiredDate as Nothing. It is set before
                ' IsCheckedExpiredDate, so a checked item with no date receives the two-day
                ' default from that setter.
                If Not String.IsNullOrEmpty(item.ExpireDate) AndAlso DateTime.TryParse(item.ExpireDate, item.ExpireDate) Then
                    ExpiredDate = item.ExpireDate
                Else
                    ExpiredDate = Nothing
                End If
                IsCheckedExpiredDate = item.IsExpiredDateItem
                IsDisableMatching = item.IsDisableMatchingItem
                IsDeleteRegistration = item.IsDeleteRegistrationItem
                ' Recomputed after the three flags are restored, so a server value other than
                ' "physical" or "stop-matching" is replaced by one derived from
                ' IsDisableMatchingItem.
                SetDeleteTypeForItemSelected()
                If Not item.PeopleAttributes Is Nothing Then
                    PeopleAttributes = New ObservableCollection(Of AttributeItem)(item.PeopleAttributes)
                End If
                ' The first related image's thumbnail overwrites the item's image, even when that
                ' thumbnail is Nothing.
                If Not item.ImageIDList Is Nothing AndAlso item.ImageIDList.Count > 0 Then
                    Dim imgBase64Relation = (From img In item.ImageIDList Select img).FirstOrDefault
                    item.Base64ItemPeoplewatchlist = imgBase64Relation.Base64ThumbnailResponse
                End If
                ' Image choice: decoded base64 when present; otherwise the reversed placeholder
                ' for an unsaved item and the plain one for a saved item. The thumbnail setter
                ' then sets the clear-menu visibility.
                If Not String.IsNullOrEmpty(item.Base64ItemPeoplewatchlist) Then
                    ImagePeopleThumbnail = BaseViewModel.Base64ToImage(item.Base64ItemPeoplewatchlist)
                ElseIf String.IsNullOrEmpty(item.MatchingListId) Then
                    ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegisterRev)
                Else
                    ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister)
                End If
                IsEnableMatching = IIf("enable".Equals(item.MatchingStatus), True, False)
                Remarks = item.Remarks
                ' Anything other than exactly the color parameter name, including Nothing, turns
                ' IsColorImageOnly on. The setter then writes the monochrome name back into the
                ' item.
                IsColorImageOnly = IIf(Constants.ColorImageOnlyParameter.color.ToString.Equals(item.DayNight), False, True)
                Dim isNormalData As Boolean = False
                ' An item with no stamp, such as one freshly loaded from the server, is restored
                ' to no stamp after loading. Any Edit stamp applied while loading, for example
                ' through IsChangedData set by camera handlers that ignore the gate, is undone by
                ' this.
                If item.ModifiedTextType Is Nothing Then
                    isNormalData = True
                End If
                If Not CameraPeopleWatchlistModel Is Nothing AndAlso CameraPeopleWatchlistModel.CameraInfoList IsNot Nothing Then
                    If (Not item.Cameras Is Nothing) Then
                        ' Each camera is checked exactly when the item holds an entry with the
                        ' same camera id and server id. An item with no camera list unchecks them
                        ' all.
                        For Each cam As CameraViewModel In CameraPeopleWatchlistModel.CameraInfoList
                            Dim existItem = item.Cameras.FirstOrDefault(Function(a As CameraSectionItem)
                                                                            Return a.CameraID.Equals(cam.CameraId) AndAlso a.SrvId.Equals(cam.SrvId)
                                                                        End Function)
                            If Not existItem Is Nothing Then
                                cam.IsChecked = True
                            Else
                                cam.IsChecked = False
                            End If
                        Next
                    Else
                        For Each cam As CameraViewModel In CameraPeopleWatchlistModel.CameraInfoList
                            cam.IsChecked = False
                        Next
                    End If
                End If
                If (isNormalData) Then
                    item.ModifiedTextType = Nothing
                End If
                UpdateApperanceBySelectedItem(item, False)
                IsCheckedChangeData = True
                If (Not _CameraPeopleWatchlistModel Is Nothing) Then
                    _CameraPeopleWatchlistModel.SetDisplayNumberCameraSelect(False)
                End If
            Else
                ' Clearing the selection also clears the name, disables the attribute controls,
                ' zeroes the camera counter, and marks the data changed, so the screen shows
                ' unsaved work after a removal.
                DeselectAllFeatureItem(item, True)
                IsEnableFeatureItem = False
                If (Not _CameraPeopleWatchlistModel Is Nothing) Then
                    _CameraPeopleWatchlistModel.TotalCameraSelected = 0
                End If
                IsChangedData = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets IsEdited on the gender, age, glasses and beard entries. The hair, upper, lower and mask
    ''' lists are not touched here.
    ''' </summary>
    Private Sub SetForegroundTextAll(isEdited As Boolean)
        If Not GenderParam Is Nothing Then
            For Each item In GenderParam.GenderList
                item.IsEdited = isEdited
            Next
        End If ' GenderParam
        If Not AgeParam Is Nothing Then
            For Each item In AgeParam.AgeList
                item.IsEdited = isEdited
            Next
        End If ' AgeParam

        If Not GlassesParam Is Nothing Then
            For Each item In GlassesParam.GlassesList
                item.IsEdited = isEdited
            Next
        End If ' GlassesParam

        If Not BeardParam Is Nothing Then
            For Each item In BeardParam.BeardList
                item.IsEdited = isEdited
            Next
        End If ' BeardParam
    End Sub
    ''' <summary>
    ''' Disposes each attribute parameter and sets the property to Nothing, which raises
    ''' PropertyChanged for each. Then it clears the thumbnail and the camera model. It runs after
    ''' RemoveHandleFeatureItem, so the handlers are already detached from objects being disposed.
    ''' </summary>
    Private Sub ReleaseMemoryObject()
        If Not Me.GenderParam Is Nothing Then
            Me.GenderParam.Dispose()
            Me.GenderParam = Nothing
        End If
        If Not Me.AgeParam Is Nothing Then
            Me.AgeParam.Dispose()
            Me.AgeParam = Nothing
        End If
        If Not Me.HairParam Is Nothing Then
            Me.HairParam.Dispose()
            Me.HairParam = Nothing
        End If
        If Not Me.UpperParam Is Nothing Then
            Me.UpperParam.Dispose()
            Me.UpperParam = Nothing
        End If
        If Not Me.LowerParam Is Nothing Then
            Me.LowerParam.Dispose()
            Me.LowerParam = Nothing
        End If
        If Not Me.GlassesParam Is Nothing Then
            Me.GlassesParam.Dispose()
            Me.GlassesParam = Nothing
        End If
        If Not Me.BeardParam Is Nothing Then
            Me.BeardParam.Dispose()
            Me.BeardParam = Nothing
        End If
        If Not Me.MaskParam Is Nothing Then
            Me.MaskParam.Dispose()
            Me.MaskParam = Nothing
        End If
        ImagePeopleThumbnail = Nothing
        If (Not CameraPeopleWatchlistModel Is Nothing) Then
            CameraPeopleWatchlistModel.Dispose()
            CameraPeopleWatchlistModel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Drops the selected item's image and analysis results, then shows the placeholder that
    ''' matches whether the item is saved. Neither IsChangedData nor the item's stamp is touched.
    ''' </summary>
    Public Sub ClearImagePeopleThumbnail()
        ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister)
        PeopleAttributes = Nothing
        If PeopleItemSelected IsNot Nothing Then
            PeopleItemSelected.Base64ItemPeoplewatchlist = Nothing
            PeopleItemSelected.ImageIDList = Nothing
            PeopleItemSelected.PeopleAttributes = Nothing
            If String.IsNullOrEmpty(PeopleItemSelected.MatchingListId) Then
                ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegisterRev)
            Else
                ImagePeopleThumbnail = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister)
            End If
        End If
        IsHasPeopleAttribute = True
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The order matters. Clearing PeopleItemSelected runs SelectedChangeItem with Nothing,
        ' which resets the fields through the attribute parameters, and those parameters are
        ' disposed only afterwards in ReleaseMemoryObject. The selected item is disposed as well
        ' as the items in the list.
        If Not Me._DisposedValue Then
            If disposing Then
                If PeopleItems IsNot Nothing Then
                    For Each item In PeopleItems
                        item.Dispose()
                    Next
                    PeopleItems.Clear()
                    PeopleItems = Nothing
                End If
                If PeopleItemSelected IsNot Nothing Then
                    PeopleItemSelected.Dispose()
                    PeopleItemSelected = Nothing
                End If
                WatchListName = Nothing
                ExpiredDate = Nothing
                Remarks = Nothing
                ImagePeopleThumbnail = Nothing
                RemoveHandleFeatureItem()
                ReleaseMemoryObject()
            End If
        End If
        ' Set whether or not disposing is True, so any later call does nothing.
        Me._DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared in this class, so this only follows the usual dispose pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Applies an attribute analysis result to the selection lists. For each non-empty attribute,
    ''' it deselects the whole list and selects the entry that matches ignoring case; type lists for
    ''' hair, upper and lower also reset their icons to the "disable" variant. The attributes are
    ''' collected in a fixed order and passed to ParseFeatureItemAttribute. A Nothing attributeItem
    ''' throws, and the exception is logged.
    ''' </summary>
    Public Sub ParseAttributeThumbnailItem(attributeItem As PeopleAttributeResponseItem)
        Try
            Dim lstHighScore As List(Of HighScoreAttribute) = New List(Of HighScoreAttribute)
            Dim objectUtils = New PeopleFeatureUtils
            If Not String.IsNullOrEmpty(attributeItem.Gender) Then
                'assign high score gender process
                For Each gender In Me.GenderParam.GenderList
                    gender.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.GenderParam.GenderList.Cast(Of FeatureItem)().ToList(), attributeItem.Gender)
                ' These keys, such as "hair_style" and "upper_color", are the ones
                ' ParseFeatureItemAttribute and CreateNewFeatureItemAttribute switch on. They
                ' differ from the short keys used by ChangeDataForItemSelected.
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "gender", .AttributeValue = attributeItem.Gender})
            End If
            If Not String.IsNullOrEmpty(attributeItem.Age) Then
                'assign high score age process
                For Each age In Me.AgeParam.AgeList
                    age.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.AgeParam.AgeList.Cast(Of FeatureItem)().ToList(), attributeItem.Age)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "age", .AttributeValue = attributeItem.Age})
            End If
            If Not String.IsNullOrEmpty(attributeItem.HairStyle) Then
                'assign high score hair type process
                For Each hairStyle In Me.HairParam.HairTypeList
                    hairStyle.IsSelect = False
                    hairStyle.DisplayIcon = objectUtils.GetFeatureImage(hairStyle.HairType, "disable")
                Next
                UpdateFilterItemSearch(Me.HairParam.HairTypeList.Cast(Of FeatureItem)().ToList(), attributeItem.HairStyle)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "hair_style", .AttributeValue = attributeItem.HairStyle})
            End If
            If Not String.IsNullOrEmpty(attributeItem.HairColor) Then
                'assign high score hair color process
                For Each hairColor In Me.HairParam.HairColorList
                    hairColor.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.HairParam.HairColorList.Cast(Of FeatureItem)().ToList(), attributeItem.HairColor)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "hair_color", .AttributeValue = attributeItem.HairColor})
            End If
            If Not String.IsNullOrEmpty(attributeItem.UpperGarment) Then
                'assign high score upper type process
                For Each upperType In Me.UpperParam.UpperTypeList
                    upperType.IsSelect = False
                    upperType.DisplayIcon = objectUtils.GetFeatureImage(upperType.UpperType, "disable")
                Next
                UpdateFilterItemSearch(Me.UpperParam.UpperTypeList.Cast(Of FeatureItem)().ToList(), attributeItem.UpperGarment)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "upper_garment", .AttributeValue = attributeItem.UpperGarment})
            End If
            If Not String.IsNullOrEmpty(attributeItem.UpperColor) Then
                'assign high score upper color  process
                For Each upperColor In Me.UpperParam.UpperColorList
                    upperColor.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.UpperParam.UpperColorList.Cast(Of FeatureItem)().ToList(), attributeItem.UpperColor)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "upper_color", .AttributeValue = attributeItem.UpperColor})
            End If
            If Not String.IsNullOrEmpty(attributeItem.LowerGarment) Then
                'assign high score lower type process
                For Each lowerType In Me.LowerParam.LowerTypeList
                    lowerType.IsSelect = False
                    lowerType.DisplayIcon = objectUtils.GetFeatureImage(lowerType.LowerType, "disable")
                Next
                UpdateFilterItemSearch(Me.LowerParam.LowerTypeList.Cast(Of FeatureItem)().ToList(), attributeItem.LowerGarment)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "lower_garment", .AttributeValue = attributeItem.LowerGarment})
            End If
            If Not String.IsNullOrEmpty(attributeItem.LowerColor) Then
                'assign high score lower color process
                For Each lowerColor In Me.LowerParam.LowerColorList
                    lowerColor.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.LowerParam.LowerColorList.Cast(Of FeatureItem)().ToList(), attributeItem.LowerColor)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "lower_color", .AttributeValue = attributeItem.LowerColor})
            End If
            If Not String.IsNullOrEmpty(attributeItem.Sunglasses) Then
                'assign high score glasses process
                For Each glasses In Me.GlassesParam.GlassesList
                    glasses.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.GlassesParam.GlassesList.Cast(Of FeatureItem)().ToList(), attributeItem.Sunglasses)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "sunglasses", .AttributeValue = attributeItem.Sunglasses})
            End If
            If Not String.IsNullOrEmpty(attributeItem.FaceMask) Then
                'assign high score mask process
                For Each facemask In Me.MaskParam.Masklist
                    facemask.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.MaskParam.Masklist.Cast(Of FeatureItem)().ToList(), attributeItem.FaceMask)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "face_mask", .AttributeValue = attributeItem.FaceMask})
            End If
            If Not String.IsNullOrEmpty(attributeItem.Beard) Then
                'assign high score beard process
                For Each beards In Me.BeardParam.BeardList
                    beards.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.BeardParam.BeardList.Cast(Of FeatureItem)().ToList(), attributeItem.Beard)
                lstHighScore.Add(New HighScoreAttribute() With {.AttributeItem = "beard", .AttributeValue = attributeItem.Beard})
            End If
            ParseFeatureItemAttribute(lstHighScore)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Selects only the first entry whose ValueRequest matches ignoring case. With no match, every
    ''' entry stays deselected because the caller has already cleared the list.
    ''' </summary>
    Private Sub UpdateFilterItemSearch(lstFeatureItem As List(Of FeatureItem), attributeValue As String)
        Dim itemValue = lstFeatureItem.FirstOrDefault(Function(value As FeatureItem) value.ValueRequest.ToLower().Equals(attributeValue.ToLower()))
        If Not itemValue Is Nothing Then
            itemValue.IsSelect = True
        End If
    End Sub
    ''' <summary>
    ''' Turns the collected attributes into display rows. A type and its color share one row, so
    ''' hair style and hair color produce a single "Hair" row. The rows are then copied to the
    ''' selected item; if nothing is selected, that copy throws and is logged, and the rows stay
    ''' only on the view model.
    ''' </summary>
    Private Sub ParseFeatureItemAttribute(attributes As List(Of HighScoreAttribute))
        Try
            IsHasPeopleAttribute = True
            If Me.PeopleAttributes Is Nothing Then
                Me.PeopleAttributes = New ObservableCollection(Of AttributeItem)
            End If
            If attributes Is Nothing Then
                Return
            End If
            Dim newAttributeItem As AttributeItem = Nothing
            For Each item In attributes
                Select Case item.AttributeItem
                    Case "gender"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.DisplayTextGender)
                    Case "age"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.DisplayTextAge)
                    Case "hair_style", "hair_color"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.DisplayTextHair)
                    Case "upper_garment", "upper_color"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.DisplayTextTops)
                    Case "lower_garment", "lower_color"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.FeatureBottoms)
                    Case "sunglasses"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.DisplayTextSungGlasses)
                    Case "beard"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.DisplayTextBeard)
                    Case "face_mask"
                        newAttributeItem = CreateNewFeatureItemAttribute(item, My.Resources.DisplayTextMask)
                End Select
                ' CreateNewFeatureItemAttribute returns Nothing when it only updated an existing
                ' row, so a shared row is added once.
                If newAttributeItem IsNot Nothing Then
                    Me.PeopleAttributes.Add(newAttributeItem)
                End If
            Next
            ' An analysis with no recognised attributes hides the attribute panel by setting
            ' IsHasPeopleAttribute False.
            If Me.PeopleAttributes Is Nothing OrElse Me.PeopleAttributes.Count = 0 Then
                IsHasPeopleAttribute = False
            End If
            PeopleItemSelected.PeopleAttributes = New ObservableCollection(Of AttributeItem)(Me.PeopleAttributes)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new row when no existing row's title contains featureTitle. Otherwise it updates
    ''' that row in place and returns Nothing. Color keys add a swatch only while the row has no
    ''' color content. For example, "hair_style" followed by "hair_color" first creates a "Hair:"
    ''' row with text, then adds the swatch to it and returns Nothing.
    ''' </summary>
    Private Function CreateNewFeatureItemAttribute(highScore As HighScoreAttribute, featureTitle As String) As AttributeItem
        Dim existAttributeItem As AttributeItem = Nothing
        Try
            Dim isExit As Boolean = True
            ' Titles are stored as "Title:", so Contains still finds them. This relies on
            ' _PeopleAttributes having been created by ParseFeatureItemAttribute.
            existAttributeItem = _PeopleAttributes.FirstOrDefault(Function(itemAttribute As AttributeItem) itemAttribute.FeatureItemTitle.Contains(featureTitle))
            If existAttributeItem Is Nothing Then
                existAttributeItem = New AttributeItem() With {.FeatureItemTitle = String.Format("{0}:", featureTitle),
                     .FeatureItemColor = Nothing, .FeatureItemType = highScore.AttributeItem}
                If Not highScore.AttributeItem.Equals("hair_color") AndAlso
                    Not highScore.AttributeItem.Equals("upper_color") AndAlso
                    Not highScore.AttributeItem.Equals("lower_color") Then
                    ' Type values get translated text and keep their raw value for requests. Color
                    ' values get no text and are shown only as a swatch.
                    existAttributeItem.FeatureItemText = GetFeatureTextMultiLanguage(highScore.AttributeValue)
                    existAttributeItem.FeatureItemTypeValueRequest = highScore.AttributeValue
                End If
                isExit = False
            End If
            If (Not existAttributeItem Is Nothing AndAlso (existAttributeItem.FeatureItemColor Is Nothing OrElse existAttributeItem.FeatureItemColor.Content Is Nothing)) Then
                Select Case highScore.AttributeItem
                    Case "hair_color", "upper_color", "lower_color"
                        Dim colorName As String = highScore.AttributeValue
                        ' Four color values map to specific named colors. Any other value is
                        ' passed unchanged to BrushConverter and must be a name it accepts;
                        ' otherwise ConvertFrom throws, and the catch logs it and returns Nothing.
                        Select Case highScore.AttributeValue
                            Case Constants.ColorValue.brown.ToString()
                                colorName = System.Drawing.Color.SaddleBrown.Name
                            Case Constants.ColorValue.purple.ToString()
                                colorName = System.Drawing.Color.DarkViolet.Name
                            Case Constants.ColorValue.pink.ToString()
                                colorName = System.Drawing.Color.HotPink.Name
                            Case Constants.ColorValue.red.ToString()
                                colorName = System.Drawing.Color.OrangeRed.Name
                        End Select
                        Dim wrapPanel = New System.Windows.Controls.WrapPanel()
                        wrapPanel.Orientation = System.Windows.Controls.Orientation.Horizontal
                        Dim colorSelection = New ColorSelection
                        colorSelection.BG = New System.Windows.Media.BrushConverter().ConvertFrom(colorName)
                        wrapPanel.Children.Add(colorSelection)
                        If existAttributeItem.FeatureItemColor Is Nothing Then
                            existAttributeItem.FeatureItemColor = New System.Windows.Controls.ContentControl
                        End If
                        existAttributeItem.FeatureItemColor.Content = wrapPanel
                        existAttributeItem.FeatureItemColorValueRequest = highScore.AttributeValue
                End Select
            End If
            If (isExit) Then
                Return Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            existAttributeItem = Nothing
        End Try

        Return existAttributeItem
    End Function

    ''' <summary>
    ''' Maps known values to translated resource text, ignoring case; any other value is returned
    ''' unchanged. For example, "LONG-HAIR" gives the long-hair text. The value must not be Nothing,
    ''' because ToLower is called on it.
    ''' </summary>
    Private Function GetFeatureTextMultiLanguage(value As String) As String
        Dim returnValue As String = value
        Select Case value.ToLower()
            Case Constants.GenderValue.Male.ToString.ToLower()
                returnValue = My.Resources.Male
            Case Constants.GenderValue.Female.ToString.ToLower()
                returnValue = My.Resources.Female
            Case "long-hair".ToLower
                returnValue = My.Resources.DisplayTextLongHair
            Case "short-hair".ToLower
                returnValue = My.Resources.DisplayTextShortHair
            Case "hat".ToLower
                returnValue = My.Resources.DisplayTextNoHair
            Case "long-sleeves".ToLower
                returnValue = My.Resources.DisplayTextLongSleeves
            Case "short-sleeves".ToLower
                returnValue = My.Resources.DisplayTextShortShirt
            Case "long".ToLower
                returnValue = My.Resources.DisplayTextLongPants
            Case "short".ToLower
                returnValue = My.Resources.DisplayTextShortPants
            Case "yes".ToLower
                returnValue = My.Resources.DisplayTextYes
            Case "none".ToLower
                returnValue = My.Resources.DisplayTextNone
        End Select
        Return returnValue
    End Function

    ''' <summary>
    ''' An Async Sub, so callers cannot await it, and the attributes appear when the request
    ''' completes. The list is cleared before the await. A Nothing result is still added to the bag,
    ''' so ParseAttributeThumbnailItem receives Nothing and its Catch logs the exception.
    ''' </summary>
    Public Async Sub SetAttributeThumbnailItem(relationThumbnailItem As PeopleRelationThumbnailItem)
        Try
            'set Attribute
            Dim attributeRequest = New ThumbnailAttributeRequest With {.RequestType = "people", .Base64Image = relationThumbnailItem.Base64RelationThumbnaiItem,
                .CoordinateX = 0, .CoordinateY = 0, .Width = relationThumbnailItem.Wholebody1Width, .Height = relationThumbnailItem.Wholebody1Height,
                .Upperbody1CoordinateX = 0, .Upperbody1CoordinateY = 0, .Upperbody1Width = 0, .Upperbody1Height = 0}
            If (Not PeopleAttributes Is Nothing) Then
                PeopleAttributes.Clear()
            End If
            Dim bag As New System.Collections.Concurrent.ConcurrentBag(Of PeopleAttributeResponseItem)
            Dim attributeResult = Await RequestAPI.GetInstance().GetPeopleAttributeThumbnail(attributeRequest)
            bag.Add(attributeResult)
            If (Not bag Is Nothing AndAlso bag.Count > 0) Then
                ParseAttributeThumbnailItem((From itemAttribute In bag.ToList Select itemAttribute).FirstOrDefault)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
End Class
