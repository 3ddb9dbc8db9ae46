' Backs the LPR watchlist setup screen. It holds the watchlist items loaded from the server,
' copies the selected item's fields into bindable properties, and writes each edit back onto that
' item. Selecting an item runs SelectedChangeItem with dirty tracking off, so loading does not
' count as an edit. After that, each property setter calls SetPropertiesChangeForItemSelected with
' a code for its field, which copies the value to the item and sets IsChangedData. SaveDataChanged
' validates every item, adds or updates the modified ones through the request API, deletes the
' items queued by RemoveLPRWachlistItem and reports the counts. AddHandleFeatureItem must create
' LPRParam before an item is selected, and Dispose unhooks and releases everything.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ASM300PluginSDK
Imports ElviVex.Plugins.MultiAIPlugins.Constants

''' <summary>
''' Raises PropertyChanged for WPF bindings and holds disposable members (LPRParam, the camera
''' search model and the items), so whoever creates it should call Dispose when the screen closes.
''' </summary>
Public Class LPRWatchlistViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' When no name is passed, CallerMemberName fills in the calling property's name, so setters
    ''' call this with no arguments. To notify a derived property, pass its name explicitly, as
    ''' VehicleSpeedUnitLocal does for MaxValueVehicleSpeed.
    ''' </summary>
    Public Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Signature of EventLPRGroupChanged, which LPRGroups_DataChanged raises with the raw group
    ''' list after Groups has been rebuilt from it.
    ''' </summary>
    Public Delegate Sub NotifyGetGroups(data As ObservableCollection(Of LPRGroupItem))
    ''' <summary>
    ''' The ByRef parameter lets a handler assign a model back to the raiser.
    ''' </summary>
    Public Event OnHandleGetCameraSearchViewModel(ByRef cameraSearchModel As CameraSearchViewModel)
    Public Event OnHandleUpdateCameraSearchDataContext()
    Public Event EventLPRGroupChanged As NotifyGetGroups

    ''' <summary>
    ''' Limits enforced by the WatchlistName and Remarks setters. Longer input triggers a message
    ''' box and is cut to exactly this many characters; for example, a 70-character name keeps its
    ''' first 64.
    ''' </summary>
    Const _TitleMaxLength As Integer = 64
    Const _RemarkMaxLength As Integer = 250
    ''' <summary>
    ''' Items removed in the form but not yet deleted on the server. SaveDataChanged sends one
    ''' delete request for each item that has a MatchingListID and then empties the list.
    ''' CancelDataChanged empties it without sending anything.
    ''' </summary>
    Private _DeleteLPRWatchListDataItems As List(Of LPRWatchListItem) = Nothing
    ''' <summary>
    ''' Gate for dirty tracking. While False, setters still copy their values onto the selected item
    ''' but do not set IsChangedData. SelectedChangeItem turns it off while loading an item into the
    ''' form and turns it back on at the end. AddOrCopyWatchListItem turns it off and relies on the
    ''' selection it makes to restore it.
    ''' </summary>
    Private _IsCheckedChangeData As Boolean = True
    Private _SavedLPRWatchlistByServer As New ConcurrentDictionary(Of String, List(Of LPRWatchListItem))
    ''' <summary>
    ''' Vehicle attribute display rows cached per item, keyed by MatchingListID.
    ''' VehicleAttributeChangedItems writes them, SelectedChangeItem reads them back into
    ''' LPRAttributes, and each reload from the server clears them.
    ''' </summary>
    Private _LPRAttributeItems As New ConcurrentDictionary(Of String, List(Of AttributeItem))()
    ''' <summary>
    ''' Source of the LPR groups. Its LPRGroupsChanged event is wired to LPRGroups_DataChanged,
    ''' which rebuilds Groups.
    ''' </summary>
    Public GroupViewModel As LPRGroupViewModel
    ''' <summary>
    ''' Set by CancelDataChanged. While True, the IsDetectVehicleAppearance setter does not write to
    ''' the selected item, and SelectedChangeItem(Nothing) leaves IsChangedData False. Only that
    ''' Nothing branch resets this flag.
    ''' </summary>
    Private _IsClickCancel As Boolean = False

    Private _LPRWatchListItems As ObservableCollection(Of LPRWatchListItem)
    ''' <summary>
    ''' The whole collection is replaced on each server reload, so the setter notifies and bound
    ''' lists rebind to the new instance rather than relying on collection change events alone.
    ''' </summary>
    Public Property LPRWatchListItems As ObservableCollection(Of LPRWatchListItem)
        Get
            Return _LPRWatchListItems
        End Get
        Set(ByVal value As ObservableCollection(Of LPRWatchListItem))
            _LPRWatchListItems = value
            OnPropertyChanged()
        End Set
    End Property

    Private _LPRWatchListItemSelected As LPRWatchListItem
    ''' <summary>
    ''' Loading the LPR selected item
    ''' </summary>
    Public Property LPRWatchListItemSelected As LPRWatchListItem
        Get
            Return _LPRWatchListItemSelected
        End Get
        Set(ByVal value As LPRWatchListItem)
            _LPRWatchListItemSelected = value
            OnPropertyChanged()
            ' Runs after the field is stored, because the setters SelectedChangeItem triggers
            ' write through LPRWatchListItemSelected and must see the new item. Setting Nothing
            ' clears and disables the form.
            SelectedChangeItem(_LPRWatchListItemSelected)
        End Set
    End Property

    Private _LPRParam As LPRParam
    Public Property LPRParam As LPRParam
        Get
            Return _LPRParam
        End Get
        Set(ByVal value As LPRParam)
            _LPRParam = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsEnableMatching As Boolean
    Public Property IsEnableMatching As Boolean
        Get
            Return _IsEnableMatching
        End Get
        Set(ByVal value As Boolean)
            _IsEnableMatching = value
            OnPropertyChanged()
            ' Each setter passes a code that tells SetPropertiesChangeForItemSelected which item
            ' field to update. Code "0" copies this flag into IsEnableNotification.
            SetPropertiesChangeForItemSelected("0")
        End Set
    End Property

    Private _WatchlistName As String
    Public Property WatchlistName As String
        Get
            Return _WatchlistName
        End Get
        Set(ByVal value As String)
            ' A Nothing or empty name skips the check and is stored as given. A message box is
            ' shown before the value is cut.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > _TitleMaxLength Then ''### Check the data length here ###''
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistNameExceedMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                value = value.Substring(0, _TitleMaxLength)
            End If
            _WatchlistName = value
            OnPropertyChanged()
            SetPropertiesChangeForItemSelected("1")
        End Set
    End Property
    Private _IsCheckedExpiredDate As Boolean
    Public Property IsCheckedExpiredDate As Boolean
        Get
            Return _IsCheckedExpiredDate
        End Get
        Set(ByVal value As Boolean)
            _IsCheckedExpiredDate = value
            ' Ticking the option with no date set picks one calendar month from now. Because this
            ' assigns through the ExpiredDate property, code "3" writes the formatted date onto
            ' the item before this setter's own code "2" runs.
            If _IsCheckedExpiredDate Then
                If Not ExpiredDate.HasValue Then
                    ExpiredDate = DateTime.Now.AddMonths(1)
                End If
            End If
            OnPropertyChanged()
            SetPropertiesChangeForItemSelected("2")
        End Set
    End Property

    Private _ExpiredDate As DateTime?
    Public Property ExpiredDate As DateTime?
        Get
            Return _ExpiredDate
        End Get
        Set(ByVal value As DateTime?)
            _ExpiredDate = value
            OnPropertyChanged()
            ' Code "3" stores the date on the item as text formatted with GetDefaultDateFormat and
            ' the invariant culture. CreateBodyContentRequest later parses it back with that same
            ' format.
            SetPropertiesChangeForItemSelected("3")
        End Set
    End Property

    Private _IsDisableMatching As Boolean
    Public Property IsDisableMatching As Boolean
        Get
            Return _IsDisableMatching
        End Get
        Set(ByVal value As Boolean)
            _IsDisableMatching = value
            OnPropertyChanged()
            SetPropertiesChangeForItemSelected("4")
        End Set
    End Property

    Private _IsDeleteRegistration As Boolean
    Public Property IsDeleteRegistration As Boolean
        Get
            Return _IsDeleteRegistration
        End Get
        Set(ByVal value As Boolean)
            _IsDeleteRegistration = value
            OnPropertyChanged()
            SetPropertiesChangeForItemSelected("5")
        End Set
    End Property

    Private _Remarks As String
    Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > _RemarkMaxLength Then ''### Check the data length here ###''
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistRemarkExceedMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                value = value.Substring(0, _RemarkMaxLength) ''### Cut off the data is out of limited ###''
            End If
            _Remarks = value
            OnPropertyChanged()
            SetPropertiesChangeForItemSelected("6")
        End Set
    End Property
    Private _CameraLPRWatchlistModel As CameraSearchViewModel
    Public Property CameraLPRWatchlistModel As CameraSearchViewModel
        Get
            Return _CameraLPRWatchlistModel
        End Get
        Set(ByVal value As CameraSearchViewModel)
            _CameraLPRWatchlistModel = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsHitTestServer As Boolean = True
    ''' <summary>
    ''' Kept as the inverse of IsChangedData by that property's setter, so it is True whenever there
    ''' are no unsaved edits.
    ''' </summary>
    Public Property IsHitTestServer As Boolean
        Get
            Return _IsHitTestServer
        End Get
        Set(ByVal value As Boolean)
            _IsHitTestServer = value
            OnPropertyChanged()
        End Set
    End Property
    Private _IsChangedData As Boolean
    Public Property IsChangedData As Boolean
        Get
            Return _IsChangedData
        End Get
        Set(ByVal value As Boolean)
            _IsChangedData = value
            ' Setting the flag also keeps IsHitTestServer inverted and makes the input form
            ' visible (True) or hidden (False).
            IsHitTestServer = Not value

            ' Only items already saved on the server (with a MatchingListID) are marked "1" here.
            ' New items keep the "2" set by AddOrCopyWatchListItem. Setting False leaves
            ' ModifiedTextType unchanged, and SaveDataChanged resets it to "0" after a successful
            ' request.
            If LPRWatchListItemSelected IsNot Nothing AndAlso _IsChangedData AndAlso Not String.IsNullOrEmpty(LPRWatchListItemSelected.MatchingListID) Then
                LPRWatchListItemSelected.ModifiedTextType = "1"
            End If
            OnPropertyChanged()
            IsVisibleInputForm = value
        End Set
    End Property


    Private _IsVisibleInputForm As Boolean
    Public Property IsVisibleInputForm As Boolean
        Get
            Return _IsVisibleInputForm
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleInputForm = value
            OnPropertyChanged()
        End Set
    End Property
    Private _IsEnableFeatureItem As Boolean
    ''' <summary>
    ''' Enabling or disabling the editor also shows or hides the input form and sets IsEdited on
    ''' every vehicle type and colour entry.
    ''' </summary>
    Public Property IsEnableFeatureItem As Boolean
        Get
            Return _IsEnableFeatureItem
        End Get
        Set(ByVal value As Boolean)
            _IsEnableFeatureItem = value
            OnPropertyChanged()
            IsVisibleInputForm = value
            SetForegroundTextAll(_IsEnableFeatureItem)
        End Set
    End Property

    Private _LPRAttributes As ObservableCollection(Of AttributeItem)
    Public Property LPRAttributes As ObservableCollection(Of AttributeItem)
        Get
            Return _LPRAttributes
        End Get
        Set(ByVal value As ObservableCollection(Of AttributeItem))
            _LPRAttributes = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsHasLPRAttribute As Boolean
    Public Property IsHasLPRAttribute As Boolean
        Get
            Return _IsHasLPRAttribute
        End Get
        Set(ByVal value As Boolean)
            _IsHasLPRAttribute = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsDisableButton As Boolean = True
    Public Property IsDisableButton As Boolean
        Get
            Return _IsDisableButton
        End Get
        Set(ByVal value As Boolean)
            _IsDisableButton = value
            OnPropertyChanged()
        End Set
    End Property

    Private _SearchWatchlistText As String
    Public Property SearchWatchlistText As String
        Get
            Return _SearchWatchlistText
        End Get
        Set(ByVal value As String)
            _SearchWatchlistText = value
            OnPropertyChanged()
            ' Each change reruns the filter over all items. Nothing skips filtering and leaves
            ' visibility as it was.
            SearchWatchListFilter(_SearchWatchlistText)
        End Set
    End Property

    ''' <summary>
    ''' Private auto-property used as the backing store. The public setter resets the cached maximum
    ''' to 0 so the next read of MaxValueVehicleSpeed recomputes it, and it notifies that property
    ''' too.
    ''' </summary>
    Private Property _VehicleSpeedUnitLocal As String
    Public Property VehicleSpeedUnitLocal As String
        Get
            Return _VehicleSpeedUnitLocal
        End Get
        Set(ByVal value As String)
            _VehicleSpeedUnitLocal = value
            _MaxValueVehicleSpeed = 0
            OnPropertyChanged()
            OnPropertyChanged(NameOf(MaxValueVehicleSpeed))
        End Set
    End Property
    Private _MaxValueVehicleSpeed As Integer = 0
    Public ReadOnly Property MaxValueVehicleSpeed As Integer
        Get
            ' Worked out on the first read once the unit is "mph" (100) or "km/h" (160), then
            ' cached until the unit is set again. It stays 0 while the unit is anything else.
            If _MaxValueVehicleSpeed = 0 Then
                ' The comparison is exact and case-sensitive, so "MPH" or "kmh" leave the maximum
                ' at 0.
                If "mph".Equals(VehicleSpeedUnitLocal) Then
                    _MaxValueVehicleSpeed = 100
                ElseIf "km/h".Equals(VehicleSpeedUnitLocal) Then
                    _MaxValueVehicleSpeed = 160
                End If
            End If
            Return _MaxValueVehicleSpeed
        End Get
    End Property

    Private _VehicleSpeed As Integer
    Public Property VehicleSpeed As Integer
        Get
            Return _VehicleSpeed
        End Get
        Set(ByVal value As Integer)
            _VehicleSpeed = value
            OnPropertyChanged()
            ' Code "12" copies the speed, in the local unit, onto the selected item.
            SetPropertiesChangeForItemSelected("12")
        End Set
    End Property

    Private _IsDetectVehicleAppearance As Boolean = True
    Public Property IsDetectVehicleAppearance As Boolean
        Get
            Return _IsDetectVehicleAppearance
        End Get
        Set(ByVal value As Boolean)
            _IsDetectVehicleAppearance = value
            OnPropertyChanged()
            ' The new value is stored and notified first. The selected item is then updated only
            ' when one is selected and no cancel is in progress, and IsChangedData is set only if
            ' the item's value actually differs.
            If LPRWatchListItemSelected IsNot Nothing AndAlso Not _IsClickCancel Then
                If LPRWatchListItemSelected.IsDetectVehicleAppearance <> value Then
                    IsChangedData = True
                    LPRWatchListItemSelected.IsDetectVehicleAppearance = value
                End If
                ' Switching to plate-list mode (False) while edits are pending and no group exists
                ' shows a warning. The switch itself is kept, because the value was already stored
                ' above.
                If Not value AndAlso Groups IsNot Nothing AndAlso Groups.Count = 0 AndAlso IsChangedData Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.NoGroupItemsMessage, My.Resources.LPRWatchlistSetupTitle, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                End If
            End If
        End Set
    End Property

    Private _IsLPRWatchlistPanel As Boolean = True
    Public Property IsLPRWatchlistPanel As Boolean
        Get
            Return _IsLPRWatchlistPanel
        End Get
        Set(ByVal value As Boolean)
            _IsLPRWatchlistPanel = value
            OnPropertyChanged()
        End Set
    End Property


    Private _SelectedCountry As DataItem
    Public Property SelectedCountry As DataItem
        Get
            Return _SelectedCountry
        End Get
        Set(ByVal value As DataItem)
            _SelectedCountry = value
            OnPropertyChanged()
            OnPropertyChanged(NameOf(IsShowState))
            If _SelectedCountry IsNot Nothing Then
                ' Picking a country replaces LPRParam.States with the states for its lowercased
                ' code. Setting Nothing keeps the previous state list. IsShowState is notified
                ' above because its value depends on this selection.
                LPRParam.States = New ObservableCollection(Of DataItem)(Utilities.GetStates(_SelectedCountry.ValueText.ToLower()))
            End If
            SetPropertiesChangeForItemSelected("7")
        End Set
    End Property
    ''' <summary>
    ''' True only when the selected country's lowercased ValueText appears in
    ''' AppConstant.CountryCodeSupport. For example, a country whose code is missing from that list
    ''' hides the state picker.
    ''' </summary>
    Public ReadOnly Property IsShowState
        Get
            Dim countryCode As String = String.Empty
            If _SelectedCountry IsNot Nothing Then
                countryCode = _SelectedCountry.ValueText.ToLower()
            End If
            Return IIf(AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(countryCode)), True, False)
        End Get
    End Property

    Private _SelectedState As DataItem
    Public Property SelectedState As DataItem
        Get
            Return _SelectedState
        End Get
        Set(ByVal value As DataItem)
            _SelectedState = value
            OnPropertyChanged()
            ' Code "8" stores the state's ValueText as the item's IssuingEntity, or Nothing when
            ' cleared.
            SetPropertiesChangeForItemSelected("8")
        End Set
    End Property

    Private _SelectedVehicleModel As DataItem
    Public Property SelectedVehicleModel As DataItem
        Get
            Return _SelectedVehicleModel
        End Get
        Set(ByVal value As DataItem)
            _SelectedVehicleModel = value
            OnPropertyChanged()
            ' Code "10" stores the model's ValueText on the item.
            SetPropertiesChangeForItemSelected("10")
        End Set
    End Property

    Private _SelectedVehicleBrand As DataItem
    Public Property SelectedVehicleBrand As DataItem
        Get
            Return _SelectedVehicleBrand
        End Get
        Set(ByVal value As DataItem)
            _SelectedVehicleBrand = value
            OnPropertyChanged()
            'Select vehiclemodel by vehiclebrand
            Dim model = SelectedVehicleModel
            If value IsNot Nothing AndAlso value.Models IsNot Nothing AndAlso value.Models.Any() Then
                Dim list As List(Of DataItem) = value.Models.Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) New DataItem() With {
    .DisplayText = x, .ValueText = x
}).ToList()
                ' Duplicates are removed case-insensitively, keeping the first of each, and the
                ' result is sorted. For example, "X5", "", "x5", "A3" becomes "A3", "X5": the
                ' empty entry is dropped by the filter above and "x5" collapses into "X5".
                list = list.GroupBy(Function(x) New With {Key .Name = x.DisplayText.ToLower()}).Select(Function(x) x.FirstOrDefault).OrderBy(Function(x) x.DisplayText).ToList()
                LPRParam.VehicleModels = New ObservableCollection(Of DataItem)(list)
                SelectedVehicleModel = model
                IsShowVehicleModel = True
            Else
                LPRParam.VehicleModels = New ObservableCollection(Of DataItem)()
                IsShowVehicleModel = False
            End If
            ' Even when the brand has models, the model picker stays hidden if an LPR attribute
            ' setting named "brandmodel" exists and is unchecked.
            Dim featureItems As List(Of AttributeSettingItem) = AIPluginViewModel.AttributeSettings.Where(Function(x) x.Type = AttributeType.LPR).ToList()
            If featureItems.Any(Function(x) "brandmodel".Equals(x.Name) AndAlso Not x.IsChecked) Then
                IsShowVehicleModel = False
            End If
            ' Code "9" stores the brand's DisplayText, not its ValueText, as the item's
            ' VehicleBrand.
            SetPropertiesChangeForItemSelected("9")
        End Set
    End Property

    Private _IsShowVehicleModel As Boolean = False
    Public Property IsShowVehicleModel As Boolean
        Get
            Return _IsShowVehicleModel
        End Get
        Set(ByVal value As Boolean)
            _IsShowVehicleModel = value
            OnPropertyChanged()
        End Set
    End Property

    Private _SelectedGroup As DataItem
    Public Property SelectedGroup As DataItem
        Get
            Return _SelectedGroup
        End Get
        Set(ByVal value As DataItem)
            _SelectedGroup = value
            OnPropertyChanged()
            ' Code "11" stores the group's DisplayText as the item's GroupName.
            ' UpdateApperanceBySelectedItem later finds the group by that text, ignoring case.
            SetPropertiesChangeForItemSelected("11")
        End Set
    End Property

    Private _Groups As New ObservableCollection(Of DataItem)
    Public Property Groups As ObservableCollection(Of DataItem)
        Get
            Return _Groups
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _Groups = value
            OnPropertyChanged()
        End Set
    End Property
    Private _TriggerLicensePlate As Boolean
    Public Property TriggerLicensePlate As Boolean
        Get
            Return _TriggerLicensePlate
        End Get
        Set(ByVal value As Boolean)
            _TriggerLicensePlate = value
            OnPropertyChanged()
            ' Code "13" copies the flag onto the item. CreateBodyContentRequest sends it as
            ' MatchingRule "registered-plate" when True and "unregistered-plate" when False.
            SetPropertiesChangeForItemSelected("13")
        End Set
    End Property

    ''' <summary>
    ''' When the cursor hover on child grid then parent scroll will not work,
    ''' when child reach top invisible then onecontrol must be enable.
    ''' So we have one flag to control the enable and disable scroll
    ''' </summary>
    ''' <remarks></remarks>
    Public Property StopParentScrollMapContainer As Boolean = True

    ''' <summary>
    ''' Same scroll hand-off flag as StopParentScrollMapContainer, for the camera list.
    ''' </summary>
    Public Property StopParentScrollCameraList As Boolean = True

    ''' <summary>
    ''' Same scroll hand-off flag, for the map list.
    ''' </summary>
    Public Property StopParentScrollMapList As Boolean = True

    Private _IsVisibleCountry As Boolean = True
    ''' <summary>
    ''' The IsVisible flags are set by GetLPRAttributeSetting. Besides hiding fields, they decide
    ''' which attributes CreateBodyContentRequest sends: a field whose flag is False is left out of
    ''' the request even if the item has a value.
    ''' </summary>
    Public Property IsVisibleCountry As Boolean
        Get
            Return _IsVisibleCountry
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleCountry = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsVisibleDirection As Boolean = True
    Public Property IsVisibleDirection As Boolean
        Get
            Return _IsVisibleDirection
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleDirection = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsVisibleSpeed As Boolean = True
    Public Property IsVisibleSpeed As Boolean
        Get
            Return _IsVisibleSpeed
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleSpeed = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsVisibleVehicleType As Boolean = True
    Public Property IsVisibleVehicleType As Boolean
        Get
            Return _IsVisibleVehicleType
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleVehicleType = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsVisibleVehicleColor As Boolean = True
    Public Property IsVisibleVehicleColor As Boolean
        Get
            Return _IsVisibleVehicleColor
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleVehicleColor = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsVisibleBrand As Boolean = True
    Public Property IsVisibleBrand As Boolean
        Get
            Return _IsVisibleBrand
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleBrand = value
            OnPropertyChanged()
        End Set
    End Property

    Public Sub New(ByVal cameraSearchModel As CameraSearchViewModel)
        ' Runs first so the IsVisible flags reflect the attribute settings before anything binds.
        ' LPRParam is not created here: AddHandleFeatureItem must be called before an item is
        ' selected, because the selection code reads LPRParam.
        GetLPRAttributeSetting()
        If _LPRWatchListItems Is Nothing Then
            _LPRWatchListItems = New ObservableCollection(Of LPRWatchListItem)
        End If
        If _DeleteLPRWatchListDataItems Is Nothing Then
            _DeleteLPRWatchListDataItems = New List(Of LPRWatchListItem)
        End If
        _DeleteLPRWatchListDataItems.Clear()
        ' Going through the property also sets IsHitTestServer True and hides the input form.
        IsChangedData = False
        IsDetectVehicleAppearance = True
        ' Assigned to the fields directly, so no setter writes to an item (none is selected yet)
        ' and nothing is marked as changed.
        _ExpiredDate = DateTime.Now.AddDays(2)
        _IsDisableMatching = True
        ' A missing, blank or whitespace registry value falls back to "mph". Otherwise the stored
        ' text is used as it is.
        _VehicleSpeedUnitLocal = IIf(String.IsNullOrWhiteSpace(Utilities.VIGetRegistryValue("VehicleSpeedUnit")), "mph", Utilities.VIGetRegistryValue("VehicleSpeedUnit"))
        GroupViewModel = New LPRGroupViewModel(False)
        AddHandler GroupViewModel.LPRGroupsChanged, AddressOf LPRGroups_DataChanged
        ' Must come after GroupViewModel is created, because the camera setup calls GetGroups,
        ' which reads it.
        InitializeCameraSearchSupportLPR(cameraSearchModel)
        RaiseEvent OnHandleUpdateCameraSearchDataContext()
    End Sub
    Public Sub LPRGroups_DataChanged(data As ObservableCollection(Of LPRGroupItem))
        ' Rebuilds Groups from the group items, using each group's ID as ValueText, sorted by
        ' name. Assigning SelectedGroup runs code "11", which would mark the item as changed. So
        ' the dirty flag and the item's ModifiedTextType are captured here and restored below, and
        ' a group refresh does not count as an edit.
        Dim defaultSelectValue As DataItem = SelectedGroup
        Dim isChangeData = IsChangedData
        Dim valueChanged As String = "0"
        If LPRWatchListItemSelected IsNot Nothing Then
            valueChanged = LPRWatchListItemSelected.ModifiedTextType
        End If
        If data IsNot Nothing Then
            Dim items = New List(Of DataItem)
            For Each item As LPRGroupItem In data
                items.Add(New DataItem() With {
                          .DisplayText = item.LPRGroupName,
                          .ValueText = item.LPRGroupID
                      })
            Next
            items = items.OrderBy(Function(x) x.DisplayText).ToList()
            Groups = New ObservableCollection(Of DataItem)(items)
            If defaultSelectValue IsNot Nothing Then
                ' Matching on either ValueText or DisplayText still finds a selection built by
                ' GetGroups, whose ValueText is the group name rather than its ID. If nothing
                ' matches, the previous selection object stays selected.
                Dim matchedGroup = Groups.FirstOrDefault(Function(x As DataItem) (x.ValueText.Equals(defaultSelectValue.ValueText) OrElse x.DisplayText.Equals(defaultSelectValue.DisplayText)))
                If matchedGroup IsNot Nothing Then
                    SelectedGroup = matchedGroup
                End If
            End If
        End If
        ' Restoring goes through the setter, so IsHitTestServer and the form visibility are
        ' reapplied as well.
        IsChangedData = isChangeData
        If LPRWatchListItemSelected IsNot Nothing Then
            LPRWatchListItemSelected.ModifiedTextType = valueChanged
        End If
        RaiseEvent EventLPRGroupChanged(data)
    End Sub
#Region "Registration Form"
    Private Sub InitializeCameraSearchSupportLPR(ByVal cameraSearchModel As CameraSearchViewModel)
        If cameraSearchModel IsNot Nothing Then
            ' Everything below works on the model returned by Utilities.DeepCopy and stored in
            ' CameraLPRWatchlistModel, not on the parameter.
            CameraLPRWatchlistModel = Utilities.DeepCopy(cameraSearchModel)
            CameraLPRWatchlistModel.IsExpandMapContainer = False
            CameraLPRWatchlistModel.CameraBorderthickness = FilterBorderThicknessStyle.Both
            CameraLPRWatchlistModel.CreateCameraSupportedList(PluginWorkspaceType.LPRWatchlistMenu, SystemType.LPR)
            CameraLPRWatchlistModel.TotalCameraSelected = 0
            ' Keeps only cameras whose Capability contains "lpr" (SystemType.LPR lowercased). The
            ' same filtered list is used to prune maps below.
            Dim lstCameraInfo = CameraLPRWatchlistModel.CameraInfoList.Where(Function(x As CameraViewModel) (x.Capability IsNot Nothing AndAlso x.Capability.Contains(SystemType.LPR.ToString().ToLower()))).ToList() 'list of camera info to show in form camera search
            CameraLPRWatchlistModel.CameraInfoList = New ObservableCollection(Of CameraViewModel)(lstCameraInfo)
            For Each camera As CameraViewModel In CameraLPRWatchlistModel.CameraInfoList
                ' Each camera's check event feeds CheckedMapCameraItemWatchList, which edits the
                ' selected item's camera list. RemoveHandleFeatureItem unsubscribes through the
                ' Servers collection.
                AddHandler camera.OnHandleMenuMapCameraItemChecked, AddressOf CheckedMapCameraItemWatchList
            Next
            ' The label shows the filtered count in parentheses, for example "(3)" when three LPR
            ' cameras remain.
            CameraLPRWatchlistModel.AvailableCameraText = $"{My.Resources.AvailableCameras} ({CameraLPRWatchlistModel.CameraInfoList.Count()})"
            For Each cam In _CameraLPRWatchlistModel.SupportedCameraList
                AddHandler cam.OnHandleSetDislayNumberCameraSelect, AddressOf SupportedCameraItemChanged
            Next
            LoadMapItemByCamera(lstCameraInfo)

            ' Load group in LPR Watchlist setup.
            GetGroups()


            _CameraLPRWatchlistModel.SetDisplayNumberCameraSelect(True)

        End If
    End Sub
    ''' <summary>
    ''' Loads the map item by camera.
    ''' </summary>
    Private Sub LoadMapItemByCamera(ByVal lstCameraInfo As List(Of CameraViewModel))
        ' Keeps each map that holds at least one camera from lstCameraInfo, added once per
        ' MapItemID. For example, a map with cameras 1 and 2, where only camera 2 supports LPR, is
        ' kept once, and a map with no LPR cameras is dropped.
        If _CameraLPRWatchlistModel.MaplocationItemList IsNot Nothing Then
            Dim lstMapItem As New List(Of MapItemViewModel)
            For Each mapItem In _CameraLPRWatchlistModel.MaplocationItemList
                For Each cameraItem As MapCameraItem In mapItem.CameraItems
                    If Not lstMapItem.Any(Function(a) a.MapItemID.Equals(mapItem.MapItemID)) Then
                        Dim camera = lstCameraInfo.FirstOrDefault(Function(a) (a.CameraId.Equals(cameraItem.CameraId)))
                        If camera IsNot Nothing Then
                            lstMapItem.Add(mapItem)
                        End If
                    End If
                Next
            Next
            _CameraLPRWatchlistModel.MaplocationItemList = New ObservableCollection(Of MapItemViewModel)(lstMapItem)
        End If
    End Sub
#End Region

#Region "Feature Setup"
    Public Sub AddHandleFeatureItem()
        ' Creates a fresh LPRParam on every call and assigns the field directly, so no
        ' PropertyChanged is raised for LPRParam.
        _LPRParam = New LPRParam(Nothing) With {
                         .ItemControlType = ControlParmeterType.LPRWatchlist
                         }
        ' Removing before adding keeps exactly one subscription even if this code runs again for
        ' the same object. On a new object the removal has no effect.
        RemoveHandler _LPRParam.OnHandleItemChanged, AddressOf ChangeDataForItemSelected
        ' Uses the same "mph" fallback as the constructor.
        LPRParam.VehicleSpeedUnitLocal = IIf(String.IsNullOrWhiteSpace(Utilities.VIGetRegistryValue("VehicleSpeedUnit")), "mph", Utilities.VIGetRegistryValue("VehicleSpeedUnit"))
        AddHandler _LPRParam.OnHandleItemChanged, AddressOf ChangeDataForItemSelected
    End Sub

    Private Sub RemoveHandleFeatureItem()
        Try
            ' Any exception here is logged and swallowed, so the rest of Dispose still runs.
            RemoveHandler _LPRParam.OnHandleItemChanged, AddressOf ChangeDataForItemSelected
            If _CameraLPRWatchlistModel IsNot Nothing Then
                If _CameraLPRWatchlistModel.Servers IsNot Nothing Then
                    ' Camera handlers are removed through every server's CameraInfo list, then the
                    ' camera model is disposed and released.
                    For Each srvItem As ServerViewModel In _CameraLPRWatchlistModel.Servers
                        For Each camera As CameraViewModel In srvItem.CameraInfo
                            RemoveHandler camera.OnHandleMenuMapCameraItemChecked, AddressOf CheckedMapCameraItemWatchList
                        Next
                    Next
                End If
                For Each cam In _CameraLPRWatchlistModel.SupportedCameraList
                    RemoveHandler cam.OnHandleSetDislayNumberCameraSelect, AddressOf SupportedCameraItemChanged
                Next
                _CameraLPRWatchlistModel.Dispose()
                _CameraLPRWatchlistModel = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub ChangeDataForItemSelected()
        ' Handler for LPRParam.OnHandleItemChanged. It copies type, colour, colour exclusion and
        ' direction from the panel. Only the first checked direction is taken, lowercased. Country
        ' and state are overwritten only when one is selected, so clearing them in the panel keeps
        ' the item's old values.
        If LPRWatchListItemSelected IsNot Nothing Then
            LPRWatchListItemSelected.VehicleType = Me.LPRParam.ItemChanged
            LPRWatchListItemSelected.VehicleColor = Me.LPRParam.ItemColorChanged
            LPRWatchListItemSelected.ExcludeVehicleColorSelect = Me.LPRParam.ColorExcludedValue
            LPRWatchListItemSelected.Direction = Me.LPRParam.DirectionItems.Where(Function(a) a.IsCheckedDirection).Select(Function(a) a.DirectionValue.ToLower()).FirstOrDefault
            If Me.LPRParam.SelectCountry IsNot Nothing Then
                LPRWatchListItemSelected.CountryCode = Me.LPRParam.SelectCountry.ValueText
            End If
            If Me.LPRParam.SelectState IsNot Nothing Then
                LPRWatchListItemSelected.IssuingEntity = Me.LPRParam.SelectState.ValueText
            End If
            ' Follows the gate flag, so panel changes raised while an item is being loaded do not
            ' mark it as changed.
            IsChangedData = _IsCheckedChangeData
        End If
    End Sub
    Private Sub ResetFeatureItem(ByVal valueChanged As String, ByVal excludeValue As String)
        Try
            If LPRWatchListItemSelected IsNot Nothing Then
                ' The same value is written to both type and colour. DeselectAllFeatureItem passes
                ' an empty string and "no" for the exclusion.
                LPRWatchListItemSelected.VehicleType = valueChanged
                LPRWatchListItemSelected.VehicleColor = valueChanged
                LPRWatchListItemSelected.ExcludeVehicleColorSelect = excludeValue
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub SetPropertiesChangeForItemSelected(properties As String)
        ' Copies one form property onto the selected item, chosen by the code: "0" notification,
        ' "1" name, "2" expiry flag, "3" expiry date, "4" stop matching, "5" delete registration,
        ' "6" remarks, "7" country, "8" state, "9" brand, "10" model, "11" group, "12" speed, "13"
        ' plate trigger. With no item selected, nothing happens.
        If LPRWatchListItemSelected IsNot Nothing Then
            Dim isCheckDeleteType As Boolean = False
            Select Case properties
                Case "1"
                    LPRWatchListItemSelected.MatchingListName = _WatchlistName
                Case "0"
                    LPRWatchListItemSelected.IsEnableNotification = _IsEnableMatching
                Case "2"
                    LPRWatchListItemSelected.IsExpiredDateItem = _IsCheckedExpiredDate
                    ' Codes "2" to "5" all affect expiry handling, so they recompute the item's
                    ' DeleteType after copying.
                    isCheckDeleteType = True
                Case "3"
                    If _ExpiredDate.HasValue Then
                        Dim format As String = GetDefaultDateFormat()

                        ' For example, under en-US the format is "M/d/yyyy h:mm:ss tt". Because of
                        ' the invariant culture, the month and AM/PM text do not depend on the
                        ' current culture's names.
                        Dim convertDateString As String = _ExpiredDate.Value.ToString(format, CultureInfo.InvariantCulture)
                        LPRWatchListItemSelected.ExpireDate = convertDateString
                    Else
                        LPRWatchListItemSelected.ExpireDate = Nothing
                    End If
                    isCheckDeleteType = True
                Case "4"
                    LPRWatchListItemSelected.IsDisableMatchingItem = _IsDisableMatching
                    isCheckDeleteType = True
                Case "5"
                    LPRWatchListItemSelected.IsDeleteRegistrationItem = _IsDeleteRegistration
                    isCheckDeleteType = True
                Case "6"
                    LPRWatchListItemSelected.Remarks = _Remarks
                Case "7"
                    If _SelectedCountry IsNot Nothing Then
                        LPRWatchListItemSelected.CountryCode = _SelectedCountry.ValueText

                    Else
                        LPRWatchListItemSelected.CountryCode = Nothing
                    End If
                Case "8"
                    If _SelectedState IsNot Nothing Then
                        LPRWatchListItemSelected.IssuingEntity = _SelectedState.ValueText

                    Else
                        LPRWatchListItemSelected.IssuingEntity = Nothing
                    End If
                Case "9"
                    If _SelectedVehicleBrand IsNot Nothing Then
                        LPRWatchListItemSelected.VehicleBrand = _SelectedVehicleBrand.DisplayText
                    Else
                        LPRWatchListItemSelected.VehicleBrand = Nothing
                    End If
                Case "10"
                    If _SelectedVehicleModel IsNot Nothing Then
                        LPRWatchListItemSelected.VehicleModel = _SelectedVehicleModel.ValueText
                    Else
                        LPRWatchListItemSelected.VehicleModel = Nothing
                    End If
                Case "11"
                    If _SelectedGroup IsNot Nothing Then
                        LPRWatchListItemSelected.GroupName = _SelectedGroup.DisplayText

                    Else
                        LPRWatchListItemSelected.GroupName = Nothing
                    End If
                Case "12"
                    LPRWatchListItemSelected.VehicleSpeed = _VehicleSpeed
                Case "13"
                    _LPRWatchListItemSelected.TriggerLicensePlate = _TriggerLicensePlate
            End Select

            If isCheckDeleteType Then
                SetDeleteTypeForItemSelected()
            End If
            ' Any code, including one not listed above, marks the data as changed while the gate
            ' is open.
            If _IsCheckedChangeData Then
                IsChangedData = True
            End If
        End If
    End Sub
    Private Sub SetDeleteTypeForItemSelected()
        If LPRWatchListItemSelected IsNot Nothing Then
            ' DeleteType follows only IsDisableMatchingItem: "stop-matching" when set, otherwise
            ' "physical", whatever IsDeleteRegistrationItem holds.
            If LPRWatchListItemSelected.IsDisableMatchingItem Then
                LPRWatchListItemSelected.DeleteType = "stop-matching"
            Else
                LPRWatchListItemSelected.DeleteType = "physical"
            End If
        End If
    End Sub
    Private Sub CheckedMapCameraItemWatchList(ByVal cameraId As String, ByVal srvID As String, ByVal value As Boolean)
        Try
            ' Keeps the selected item's camera list in step with the map and camera checkboxes.
            ' Each camera is identified by its camera and server pair. Unchecking removes that
            ' pair and checking adds it once. Only an actual change marks the data as changed, and
            ' the list is created on first use.
            If LPRWatchListItemSelected IsNot Nothing Then
                If LPRWatchListItemSelected.Cameras Is Nothing Then
                    LPRWatchListItemSelected.Cameras = New List(Of CameraSectionItem)
                End If

                If Not value Then
                    Dim camera As CameraSectionItem = LPRWatchListItemSelected.Cameras.FirstOrDefault(Function(a) a.CameraID.Equals(cameraId) AndAlso a.SrvId.Equals(srvID))
                    If camera IsNot Nothing Then
                        LPRWatchListItemSelected.Cameras.Remove(camera)

                        IsChangedData = True
                    End If
                Else
                    Dim itemCamera As New CameraSectionItem With {
                       .CameraID = cameraId,
                       .SrvId = srvID
                   }
                    Dim cam As CameraSectionItem = LPRWatchListItemSelected.Cameras.
                    FirstOrDefault(Function(a) a.CameraID.Equals(itemCamera.CameraID) AndAlso a.SrvId.Equals(itemCamera.SrvId))
                    If cam Is Nothing Then
                        LPRWatchListItemSelected.Cameras.Add(itemCamera)

                        IsChangedData = True
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub SetAttributeWatchlist(ByVal attributeResponseItem As VehicleAttributeResponseItem)
        Try
            ' Clears every vehicle type selection, then selects the entry whose ValueRequest
            ' equals the response value exactly (case-sensitive) and adds a display row for it.
            ' Colours follow the same steps below.
            IsHasLPRAttribute = True
            For Each itemType As VehicleTypeItem In Me.LPRParam.VehicleTypeList
                itemType.IsSelect = False
            Next
            Dim vType As String = attributeResponseItem?.VehicleTypeList
            If (Not String.IsNullOrEmpty(vType)) Then
                Dim attributeType As VehicleTypeItem = Me.LPRParam.VehicleTypeList.FirstOrDefault(Function(x As VehicleTypeItem) x.ValueRequest.Equals(vType))
                If (attributeType IsNot Nothing) Then
                    attributeType.IsSelect = True
                End If
                LPRAttributes.Add(New AttributeItem() With {
                    .FeatureItemTitle = $"{My.Resources.VehicleType}:",
                    .FeatureItemText = vType
                })
            End If
            For Each itemColor In Me.LPRParam.VehicleColorList
                itemColor.IsSelect = False
            Next
            Dim vColor As String = attributeResponseItem?.VehicleColorList
            If Not String.IsNullOrEmpty(vColor) Then
                Dim attributeColor As VehicleColorItem = Me.LPRParam.VehicleColorList.FirstOrDefault(Function(x As VehicleColorItem) x.ValueRequest.Equals(vColor))
                If (attributeColor IsNot Nothing) Then
                    attributeColor.IsSelect = True
                End If
                Dim contentControl As New WrapPanel With {.Orientation = Orientation.Horizontal}
                ' BrushConverter accepts colour names or hex strings such as "#FF0000". A string
                ' it cannot convert throws, and the catch below logs it, skipping the colour row
                ' and the cache update.
                Dim colorSelection = New ColorSelection() With {.BG = New BrushConverter().ConvertFrom(attributeResponseItem.VehicleColorList)}
                contentControl.Children.Add(colorSelection)
                Dim attributeItemColor As New AttributeItem() With {
                    .FeatureItemTitle = $"{My.Resources.VehicleColor}:",
                    .FeatureItemText = attributeResponseItem.VehicleColorList,
                    .FeatureItemColor = New ContentControl() With {.Content = contentControl}
                }
                LPRAttributes.Add(attributeItemColor)
            End If
            ' Caches the rows for the selected item so SelectedChangeItem can show them again
            ' later.
            VehicleAttributeChangedItems(LPRAttributes)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub VehicleAttributeChangedItems(lprAttributes As ObservableCollection(Of AttributeItem))
        Try
            If _LPRAttributeItems IsNot Nothing Then
                ' Requires a selected item, whose MatchingListID is the key. The rows are stored
                ' as a List snapshot, so later changes to the observable collection do not affect
                ' the cache.
                If _LPRAttributeItems.ContainsKey(LPRWatchListItemSelected.MatchingListID) Then
                    Dim v As List(Of AttributeItem) = Nothing
                    _LPRAttributeItems.TryGetValue(LPRWatchListItemSelected.MatchingListID, v)
                    ' TryUpdate replaces the entry only if it still holds the value just read. If
                    ' the entry changed in between, the update is skipped.
                    _LPRAttributeItems.TryUpdate(LPRWatchListItemSelected.MatchingListID, lprAttributes.ToList(), v)
                Else
                    _LPRAttributeItems.TryAdd(LPRWatchListItemSelected.MatchingListID, lprAttributes.ToList)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Public Sub SupportedCameraItemChanged()
        ' Handler for each supported camera's display-number event. Any such change counts as an
        ' edit.
        IsChangedData = True
    End Sub
#End Region

#Region "Search Watchlist by server"
    Private Sub UpdateApperanceBySelectedItem(ByVal itemSelected As LPRWatchListItem, ByVal isDeselectAll As Boolean)
        ' Pushes the item's stored attributes into the pickers and lists. When isDeselectAll is
        ' True, every selection is cleared instead. All lookups ignore case, and a value with no
        ' match leaves that picker empty.
        Try
            If itemSelected Is Nothing Then Return
            If Me.LPRParam.Countries IsNot Nothing AndAlso itemSelected.CountryCode IsNot Nothing AndAlso Not isDeselectAll Then
                ' The country must be selected before the state, because the SelectedCountry
                ' setter rebuilds LPRParam.States. IssuingEntity is read first, so the state
                ' lookup uses the stored value even though that assignment writes to the item.
                Dim issuingEntityValue As String = itemSelected.IssuingEntity
                SelectedCountry = Me.LPRParam.Countries.FirstOrDefault(Function(x As DataItem) x.ValueText.ToLower().Equals(itemSelected.CountryCode.ToLower()))
                ' States are looked up only for countries in CountryCodeSupport. For other
                ' countries, SelectedState keeps its previous value.
                If (SelectedCountry IsNot Nothing) AndAlso (AppConstant.CountryCodeSupport.Any(Function(x As String) x.Equals(SelectedCountry.ValueText.ToLower))) Then
                    If (Me.LPRParam.States IsNot Nothing) AndAlso Not String.IsNullOrEmpty(issuingEntityValue) AndAlso Not isDeselectAll Then
                        SelectedState = Me.LPRParam.States.FirstOrDefault(Function(x As DataItem) x.ValueText.ToLower().Equals(issuingEntityValue.ToLower()))
                    Else
                        SelectedState = Nothing
                    End If
                End If
            Else
                SelectedCountry = Nothing
                SelectedState = Nothing
            End If

            If Groups IsNot Nothing AndAlso itemSelected.GroupName IsNot Nothing AndAlso Not isDeselectAll Then
                SelectedGroup = Groups.FirstOrDefault(Function(x As DataItem) x.DisplayText.ToLower().Equals(itemSelected.GroupName.ToLower()))
            Else
                SelectedGroup = Nothing
            End If

            If Me.LPRParam.VehicleBrands IsNot Nothing AndAlso itemSelected.VehicleBrand IsNot Nothing AndAlso Not isDeselectAll Then
                ' Read before the brand is assigned, because the brand setter reassigns
                ' SelectedVehicleModel, whose code "10" overwrites the item's VehicleModel.
                Dim itemVModel As String = itemSelected.VehicleModel
                SelectedVehicleBrand = Me.LPRParam.VehicleBrands.
            FirstOrDefault(Function(x As DataItem) x.DisplayText.ToLower.Equals(itemSelected.VehicleBrand.ToLower()))
                If Me.LPRParam.VehicleModels IsNot Nothing AndAlso Not String.IsNullOrEmpty(itemVModel) AndAlso
            Not isDeselectAll Then
                    SelectedVehicleModel = Me.LPRParam.VehicleModels.
                FirstOrDefault(Function(x As DataItem) x.ValueText.ToLower.Equals(itemVModel.ToLower()))
                Else
                    SelectedVehicleModel = Nothing
                End If
            Else
                SelectedVehicleBrand = Nothing
            End If

            For Each vehicleType As VehicleTypeItem In Me.LPRParam.VehicleTypeList
                ' Each assignment is bracketed by IsFlagNotRaiseChange, which goes back to False
                ' straight away for later clicks.
                vehicleType.IsFlagNotRaiseChange = True
                vehicleType.IsSelect = (Not String.IsNullOrEmpty(itemSelected.VehicleType) AndAlso vehicleType.ValueRequest.ToLower().Equals(itemSelected.VehicleType.ToLower()) AndAlso Not isDeselectAll)
                vehicleType.IsFlagNotRaiseChange = False
            Next
            For Each vehicleColor As VehicleColorItem In Me.LPRParam.VehicleColorList
                vehicleColor.IsFlagNotRaiseChange = True
                vehicleColor.IsSelect = IIf(Not String.IsNullOrEmpty(itemSelected.VehicleColor) AndAlso vehicleColor.ValueRequest.ToLower().Equals(itemSelected.VehicleColor.ToLower()) AndAlso Not isDeselectAll, True, False)
                vehicleColor.IsFlagNotRaiseChange = False
            Next
            For Each direction In Me.LPRParam.DirectionItems
                direction.IsFlagNotRaiseChange = True
                direction.IsCheckedDirection = IIf(Not String.IsNullOrEmpty(itemSelected.Direction) AndAlso direction.DirectionValue.ToLower().Equals(itemSelected.Direction.ToLower()) AndAlso Not isDeselectAll, True, False)
                direction.IsFlagNotRaiseChange = False
            Next
            If Not isDeselectAll Then
                ' When clearing, the speed is left alone here. DeselectAllFeatureItem resets it to
                ' 0 itself.
                VehicleSpeed = itemSelected.VehicleSpeed
            End If
            Me.LPRParam.IsFlagNotChangeData = True
            ' Exclusion is on only when the stored value is exactly lowercase "yes". The
            ' IsFlagNotChangeData bracket covers just this one assignment.
            Me.LPRParam.IsExcluded = IIf(Not String.IsNullOrEmpty(itemSelected.ExcludeVehicleColorSelect) AndAlso "yes".Equals(itemSelected.ExcludeVehicleColorSelect) AndAlso Not isDeselectAll, True, False)
            Me.LPRParam.IsFlagNotChangeData = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Public Sub GetLPRMatchingFromServer()
        Try
            'Get the list of watchlist matching
            _SavedLPRWatchlistByServer.Clear()
            _LPRAttributeItems.Clear()
            ' The fetch runs on a pool task, but Wait blocks the caller until it finishes. An
            ' exception inside the task comes back from Wait and is logged by the catch below.
            Dim t As Task = Task.Factory.StartNew(Sub()
                                                      SearchLPRWatchingListByServer()
                                                  End Sub)
            t.Wait()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub SearchLPRWatchingListByServer()
        Dim matchingListRequest As GetMatchingRequest = New GetMatchingRequest()
        ' An empty request is passed to GetLPRWatchlist. If the response is Nothing, the current
        ' list is left unchanged.
        Dim matchingList As SectionLPRGetResponse = MultiAIPlugins.RequestAPI.GetInstance().GetLPRWatchlist(matchingListRequest, Nothing)

        If matchingList IsNot Nothing Then
            LPRWatchListItems = New ObservableCollection(Of LPRWatchListItem)()
            For Each item As SectionLPRGetResponseItem In matchingList.ResultBody.MatchingList
                Dim lprWatchItem = New LPRWatchListItem()
                With lprWatchItem
                    .MatchingListName = If(Not String.IsNullOrEmpty(item.MatchingName), item.MatchingName, String.Empty)
                    .MatchingListID = item.matching_list_id
                    .Cameras = item.Cameras
                    ' A MatchingType of "platelist" (any case) means plate-list mode. Any other
                    ' value means appearance matching.
                    .IsDetectVehicleAppearance = IIf("platelist".Equals(item.MatchingType.ToLower()), False, True)
                    .VehicleType = item.VehicleType
                    .VehicleColor = item.VehicleColor
                    .CountryCode = item.CountryCode
                    .IssuingEntity = item.IssuingEntity
                    .VehicleBrand = item.VehicleBrand
                    .VehicleModel = item.VehicleModel
                    .Direction = item.Direction
                    .DeleteType = item.DeleteType
                    If item.TargetGroups IsNot Nothing AndAlso item.TargetGroups.Count > 0 Then
                        ' Only the first target group is kept, because the form handles one group
                        ' per item.
                        .GroupName = item.TargetGroups.Item(0)
                    End If
                    ' Notification is on only for the exact status "enable", and the trigger is on
                    ' only for the exact rule "registered-plate".
                    .IsEnableNotification = IIf("enable".Equals(item.MatchingStatus), True, False)
                    .TriggerLicensePlate = IIf("registered-plate".Equals(item.MatchingRule), True, False)
                    Dim expireDate As DateTime
                    Dim expireDateUTC As DateTime
                    If Not String.IsNullOrEmpty(item.ExpireDate) AndAlso DateTime.TryParse(item.ExpireDate, expireDate) Then
                        ' A string with no offset parses with Kind Unspecified, which ToLocalTime
                        ' treats as UTC. The result is stored as short date, a space, then short
                        ' time. When the item is selected, SelectedChangeItem passes it through
                        ' ExpiredDate, whose code "3" rewrites it in the GetDefaultDateFormat
                        ' form.
                        expireDateUTC = DateTime.Parse(item.ExpireDate)
                        expireDate = expireDateUTC.ToLocalTime
                        .ExpireDate = expireDate.ToShortDateString & " " & expireDate.ToShortTimeString
                    End If

                    ' The expiry option is on exactly when a date was parsed above.
                    .IsExpiredDateItem = .ExpireDate IsNot Nothing
                    ' Any other DeleteType leaves both deletion flags False.
                    Select Case .DeleteType
                        Case "physical"
                            .IsDeleteRegistrationItem = True
                            .IsDisableMatchingItem = False
                        Case "stop-matching"
                            .IsDisableMatchingItem = True
                            .IsDeleteRegistrationItem = False
                    End Select
                    .Remarks = item.Remarks
                End With
                If item IsNot Nothing AndAlso item.Speed > 0 Then
                    ' The server speed is in m/s and is converted to the local unit. The converted
                    ' text is parsed and kept as a whole number, and text that does not parse
                    ' gives 0. A speed of 0 or less leaves the item's VehicleSpeed at its default.
                    Dim vehicleSpeed As String = Utilities.ConvertVehicleSpeed(item.Speed, "m/s", VehicleSpeedUnitLocal)
                    Dim speedValue As Integer
                    If Double.TryParse(vehicleSpeed, speedValue) Then
                        speedValue = Convert.ToInt32(Math.Round(speedValue))
                    Else
                        speedValue = 0
                    End If
                    lprWatchItem.VehicleSpeed = speedValue
                End If

                LPRWatchListItems.Add(lprWatchItem)
            Next
        End If
    End Sub
#End Region

#Region "Add Watchlist Matching Item to Server"
    ''' <summary>
    ''' Get Default Date Format
    ''' </summary>
    ''' <returns>Date format string.</returns>
    Public Shared Function GetDefaultDateFormat() As String
        ' Combines the current culture's short date and long time patterns, for example "M/d/yyyy
        ' h:mm:ss tt" under en-US. Interning lets repeated calls share one string instance.
        Dim dateFormat As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
        Return String.Intern($"{dateFormat.ShortDatePattern} {dateFormat.LongTimePattern}")
    End Function

    Private Function CreateBodyContentRequest(ByVal item As LPRWatchListItem) As SetMatchingRequest
        ' Builds the add or update request for one item. Any exception is logged and Nothing is
        ' returned, and SaveDataChanged then skips the item without counting it as a success or a
        ' failure.
        Dim bodyRequest As SetMatchingRequest = Nothing
        Try
            bodyRequest = New SetMatchingRequest()
            bodyRequest.SectionLPR = New SectionLPRSetRequest()
            ' Trims both ends, so "  Gate A " is sent as "Gate A". The duplicate-name check in
            ' SaveDataChanged compares the untrimmed names.
            bodyRequest.SectionLPR.MatchingName = $"{item.MatchingListName.TrimStart().TrimEnd()}"
            bodyRequest.SectionLPR.MatchingType = IIf(item.IsDetectVehicleAppearance, "mmclist", "platelist")
            bodyRequest.SectionLPR.MatchingStatus = IIf(item.IsEnableNotification, "enable", "disable")
            ' Plate-list items send only the group and the matching rule. Appearance items send
            ' each attribute only when its IsVisible flag is on and it has a value, so a field
            ' hidden by the settings is never sent.
            If Not item.IsDetectVehicleAppearance Then
                bodyRequest.SectionLPR.TargetGroupList = New List(Of String)
                bodyRequest.SectionLPR.TargetGroupList.Add(item.GroupName)
                bodyRequest.SectionLPR.MatchingRule = IIf(item.TriggerLicensePlate, "registered-plate", "unregistered-plate")
            Else
                If IsVisibleDirection AndAlso Not String.IsNullOrEmpty(item.Direction) Then
                    bodyRequest.SectionLPR.Direction = item.Direction
                End If

                If IsVisibleSpeed AndAlso item.VehicleSpeed > 0 Then
                    ' Converted back from the local unit to the m/s the server uses, which is the
                    ' reverse of the load step.
                    bodyRequest.SectionLPR.Speed = Utilities.ConvertVehicleSpeed(item.VehicleSpeed, VehicleSpeedUnitLocal, "m/s")
                End If
                If IsVisibleVehicleType AndAlso Not String.IsNullOrEmpty(item.VehicleType) Then
                    bodyRequest.SectionLPR.VehicleType = item.VehicleType
                End If
                If IsVisibleVehicleColor AndAlso Not String.IsNullOrEmpty(item.VehicleColor) Then
                    bodyRequest.SectionLPR.VehicleColor = item.VehicleColor
                End If
                If IsVisibleCountry AndAlso Not String.IsNullOrWhiteSpace(item.CountryCode) Then
                    bodyRequest.SectionLPR.CountryCode = item.CountryCode
                End If
                If IsVisibleCountry AndAlso Not String.IsNullOrWhiteSpace(item.IssuingEntity) Then
                    bodyRequest.SectionLPR.IssuingEntity = item.IssuingEntity
                End If
                If IsVisibleBrand AndAlso Not String.IsNullOrWhiteSpace(item.VehicleBrand) Then
                    bodyRequest.SectionLPR.VehicleBrand = item.VehicleBrand
                End If
                If IsVisibleBrand AndAlso Not String.IsNullOrWhiteSpace(item.VehicleModel) Then
                    bodyRequest.SectionLPR.VehicleModel = item.VehicleModel
                End If
            End If
            If item.Cameras IsNot Nothing AndAlso item.Cameras.Any Then
                bodyRequest.SectionLPR.Cameras = New List(Of CameraSectionItem)()
                ' Only the camera and server IDs are copied into new request items.
                For Each camera As CameraSectionItem In item.Cameras
                    Dim cameraInfo As New CameraSectionItem()
                    cameraInfo.CameraID = camera.CameraID
                    cameraInfo.SrvId = camera.SrvId
                    bodyRequest.SectionLPR.Cameras.Add(cameraInfo)
                Next
            End If

            bodyRequest.SectionLPR.Remarks = item.Remarks
            If item.IsExpiredDateItem Then
                Dim date1 As New DateTime()
                Dim format As String = GetDefaultDateFormat()
                ' Parsed with the same format and invariant culture that code "3" used to write
                ' it. If parsing fails, no expiry is sent even though the option is ticked.
                Dim paser As Boolean = DateTime.TryParseExact(item.ExpireDate, format, CultureInfo.InvariantCulture, DateTimeStyles.None, date1)
                If paser Then
                    ' The parsed value has Kind Unspecified, so ToUniversalTime treats it as local
                    ' time. It is sent as "yyyy-MM-dd HH:mm" with seconds dropped.
                    bodyRequest.SectionLPR.ExpireDate = date1.ToUniversalTime().ToString("yyyy-MM-dd HH:mm", New CultureInfo("en-US"))
                End If
            End If
            ' Derived from IsDisableMatchingItem here rather than taken from item.DeleteType.
            bodyRequest.SectionLPR.DeleteType = IIf(item.IsDisableMatchingItem, "stop-matching", "physical")

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            bodyRequest = Nothing
        End Try
        Return bodyRequest
    End Function

    Private Sub DeleteItemWatchListlist(ByRef intDeleteSuccess As Integer, ByRef intDeleteFailure As Integer)
        If _DeleteLPRWatchListDataItems IsNot Nothing Then
            For Each itemDeleted As LPRWatchListItem In _DeleteLPRWatchListDataItems
                ' Items that were never saved have no ID, so they are skipped and not counted.
                If Not String.IsNullOrEmpty(itemDeleted.MatchingListID) Then
                    Dim responseData As DeleteMatchingResponse = MultiAIPlugins.RequestAPI.GetInstance().DeleteMatchingList(SystemType.LPR.ToString().ToLower(), itemDeleted.MatchingListID, Nothing)
                    ' A delete counts as a success only when Status is exactly "true". A Nothing
                    ' response or any other status counts as a failure.
                    If responseData IsNot Nothing AndAlso responseData.StatusBody IsNot Nothing AndAlso "true".Equals(responseData.StatusBody.Status) Then
                        intDeleteSuccess += 1
                    Else
                        intDeleteFailure += 1
                    End If
                End If
            Next
            ' The queue is emptied whatever the results, so a failed delete is not tried again on
            ' the next save.
            _DeleteLPRWatchListDataItems.Clear()
        End If
    End Sub
#End Region

#Region "Handle Registration Item Selected"
    Public Sub DeselectAllFeatureItem(ByVal itemSelected As LPRWatchListItem, Optional isDeleteItem As Boolean = False)
        Try
            ' With no item, only IsDetectVehicleAppearance is reset and the other form fields keep
            ' their values. The new object only serves as a placeholder.
            If itemSelected Is Nothing Then
                itemSelected = New LPRWatchListItem
                IsDetectVehicleAppearance = True
            Else
                If isDeleteItem Then
                    ' The name is cleared only when deleting. Each reset below goes through a
                    ' setter and is therefore written onto whichever item is currently selected.
                    WatchlistName = String.Empty
                End If
                IsEnableMatching = False
                IsCheckedExpiredDate = False
                ExpiredDate = DateTime.Now.AddMonths(1)
                IsDisableMatching = True
                IsDeleteRegistration = False
                VehicleSpeed = 0
                Remarks = String.Empty
                IsDetectVehicleAppearance = True
                TriggerLicensePlate = True
                UpdateApperanceBySelectedItem(itemSelected, True)
                ResetFeatureItem(String.Empty, "no")


                ' These loops set IsSelect again without the IsFlagNotRaiseChange bracket used by
                ' UpdateApperanceBySelectedItem.
                For Each vehicleType In Me.LPRParam.VehicleTypeList
                    vehicleType.IsSelect = False
                Next
                For Each vehicleColor In Me.LPRParam.VehicleColorList
                    vehicleColor.IsSelect = False
                Next
                For Each direction In Me.LPRParam.DirectionItems
                    direction.IsCheckedDirection = False
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Public Sub AddOrCopyWatchListItem(Optional lprWatchListItem As LPRWatchListItem = Nothing)
        Try
            If LPRWatchListItems Is Nothing Then
                Return
            End If

            ' More than 11 items are refused, so the list never grows past 12 through this method.
            ' For example, with 12 items a message is shown and nothing is added.
            If LPRWatchListItems.Count > 11 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistItemExceedMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                Return
            End If

            Dim newItem As LPRWatchListItem = Nothing
            ' Builds a base name from the resource text plus the next number, padded to two
            ' digits. For example, with 4 items it ends in "05". maxNumber counts existing names
            ' containing that text, and both counts go to GenerateLPRWatchListName, whose result
            ' becomes the name.
            Dim newItemName As String = $"{My.Resources.SuspiciousLPRWatchlistName} {(LPRWatchListItems.Count() + 1).ToString().PadLeft(2, "0"c)}"

            Dim maxNumber As Integer = LPRWatchListItems.Where(Function(a) a.MatchingListName.Contains(newItemName)).Count()
            Dim checkBoundString = Utilities.GenerateLPRWatchListName(LPRWatchListItems.Count(), maxNumber)

            ' Stops the setters from marking the data as changed while the new item is set up.
            ' Selecting it below runs SelectedChangeItem, which turns the gate back on when it
            ' finishes.
            _IsCheckedChangeData = False

            If lprWatchListItem IsNot Nothing Then
                newItem = Utilities.DeepCopy(lprWatchListItem)
                newItem.MatchingListName = checkBoundString
                ' The empty ID makes SaveDataChanged send an add request for the copy instead of
                ' updating the original.
                newItem.MatchingListID = String.Empty
            Else
                newItem = New LPRWatchListItem() With {
                         .IsDetectVehicleAppearance = True,
                         .IsEnableNotification = True
                     }
                With newItem
                    .MatchingListName = checkBoundString
                    .MatchingListID = String.Empty
                    .ExpireDate = DateTime.Now.AddMonths(1)
                    .IsExpiredDateItem = False
                    .IsDisableMatchingItem = True
                    .Remarks = String.Empty
                    'Select maps, cameras
                    For Each camera As CameraViewModel In CameraLPRWatchlistModel.CameraInfoList
                        Dim itemCamera As New CameraSectionItem()
                        itemCamera.CameraID = camera.CameraId
                        itemCamera.SrvId = camera.SrvId
                        .Cameras.Add(itemCamera)
                    Next
                End With
            End If
            If newItem IsNot Nothing Then
                ' "2" marks a new item. The IsChangedData setter only writes "1" for items that
                ' already have an ID, so this mark survives.
                newItem.ModifiedTextType = "2"

                LPRWatchListItems.Add(newItem)
                LPRWatchListItemSelected = newItem
                ' Set explicitly because loading the new item into the form ran with dirty
                ' tracking off.
                IsChangedData = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Public Sub RemoveLPRWachlistItem(item As LPRWatchListItem)
        If item IsNot Nothing Then
            Try
                If LPRWatchListItems IsNot Nothing Then
                    ' Matches on both name and ID, and String.Equals treats two Nothing IDs as
                    ' equal. This lets a second unsaved item with the same name be told apart only
                    ' by its ID.
                    Dim deleteItem As LPRWatchListItem = LPRWatchListItems.FirstOrDefault(Function(a) (a.MatchingListName.Equals(item.MatchingListName) AndAlso String.Equals(a.MatchingListID, item.MatchingListID)))
                    If deleteItem IsNot Nothing Then
                        ' Queued before the form is cleared. The resets in DeselectAllFeatureItem
                        ' are written onto this item because it is still selected. Clearing the
                        ' selection afterwards runs SelectedChangeItem(Nothing), which marks the
                        ' data as changed.
                        _DeleteLPRWatchListDataItems.Add(deleteItem)
                        DeselectAllFeatureItem(deleteItem, True)
                        LPRWatchListItems.Remove(deleteItem)
                        LPRWatchListItemSelected = Nothing
                    End If
                End If
            Catch ex As Exception
                Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            End Try
        End If
    End Sub

    Public Sub SaveDataChanged()
        Try
            Dim intDeleteSuccess As Integer = 0
            Dim intDeleteFailure As Integer = 0
            Dim intAddSuccess As Integer = 0
            Dim intAddFailure As Integer = 0
            Dim intUpdateSuccess As Integer = 0
            Dim intUpdateFailure As Integer = 0
#Region "Check bound conditions"
            If LPRWatchListItems IsNot Nothing Then
                ' The checks run in this order: blank name, duplicate name, no camera, appearance
                ' item with no attribute, plate item with no group. Each shows a message and
                ' returns before any server call, so queued deletes stay queued.
                Dim lst = LPRWatchListItems.Where(Function(a) (String.IsNullOrEmpty(a.MatchingListName.Trim())))
                If lst.Any() Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistItemMatchingNameBlankMessage, My.Resources.LPRWatchlistSetupTitle, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                Else
                    ' Names are compared exactly. "Gate" and "gate" do not clash, but two items
                    ' named "Gate" do, and only the first duplicated name is reported.
                    Dim wlItemNameDuplicated = LPRWatchListItems.ToList().GroupBy(Function(x) x.MatchingListName).Where(Function(g) g.Count() > 1).ToList()
                    If wlItemNameDuplicated.Count > 0 Then
                        Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.WatchlistItemNameDuplicateMessage, wlItemNameDuplicated.Select(Function(x) x.Key).FirstOrDefault()), My.Resources.LPRWatchlistSetupTitle, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                        Return
                    End If
                End If

                Dim lstNoCamera = LPRWatchListItems.Where(Function(x) x.Cameras Is Nothing OrElse x.Cameras.Count = 0).Select(Function(x) x.MatchingListName).ToList()
                If lstNoCamera IsNot Nothing AndAlso lstNoCamera.Count > 0 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", lstNoCamera), My.Resources.LPRWatchlistSetupTitle, MessageLayoutType.OKLayout, My.Resources.NoCameraFilterSelect, True), False, True, 1)
                    Return
                End If

                ' Only modified appearance-mode items must have at least one attribute. Items with
                ' no ModifiedTextType, or marked as unmodified, are exempt.
                Dim lstNoFeature = LPRWatchListItems.Where(Function(a) (Not String.IsNullOrEmpty(a.ModifiedTextType) AndAlso a.IsDetectVehicleAppearance AndAlso Not a.ModifiedTextType.Equals(ModifiedType.None.ToString("d")) AndAlso String.IsNullOrEmpty(a.CountryCode) AndAlso String.IsNullOrEmpty(a.IssuingEntity) AndAlso String.IsNullOrEmpty(a.Direction) AndAlso a.VehicleSpeed = 0 AndAlso String.IsNullOrEmpty(a.VehicleType) AndAlso String.IsNullOrEmpty(a.VehicleBrand) AndAlso String.IsNullOrEmpty(a.VehicleModel) AndAlso String.IsNullOrEmpty(a.VehicleColor))).Select(Function(x) x.MatchingListName).ToList()
                If lstNoFeature IsNot Nothing AndAlso lstNoFeature.Count > 0 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", lstNoFeature), String.Empty, MessageLayoutType.OKLayout, My.Resources.NoFeaturesSelect, True), False, True, 1)
                    Return
                End If
                ' Only modified plate-list items must name a group.
                Dim lstNoGroup = LPRWatchListItems.Where(Function(a) (Not String.IsNullOrEmpty(a.ModifiedTextType) AndAlso Not a.IsDetectVehicleAppearance AndAlso Not a.ModifiedTextType.Equals(ModifiedType.None.ToString("d")) AndAlso String.IsNullOrEmpty(a.GroupName))).Select(Function(x) x.MatchingListName).ToList()
                If lstNoGroup IsNot Nothing AndAlso lstNoGroup.Count > 0 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", lstNoGroup), String.Empty, MessageLayoutType.OKLayout, My.Resources.ValidationGroupNameMessage, True), False, True, 1)
                    Return
                End If
#End Region

                For Each item As LPRWatchListItem In LPRWatchListItems
                    Dim requestBody As SetMatchingRequest
                    ' Skips items with no ModifiedTextType or one equal to ModifiedType.None
                    ' written as a number ("d" format).
                    If Not String.IsNullOrEmpty(item.ModifiedTextType) AndAlso Not item.ModifiedTextType.Equals(ModifiedType.None.ToString("d")) Then
                        requestBody = CreateBodyContentRequest(item)
                        If requestBody IsNot Nothing Then
                            If String.IsNullOrEmpty(item.MatchingListID) Then
                                ' Add new Watchlist Item
                                Dim watchlistItemResponse As SetMatchingResponse = MultiAIPlugins.RequestAPI.GetInstance().SetMatchingList(requestBody)
                                If watchlistItemResponse IsNot Nothing AndAlso watchlistItemResponse.StatusBody IsNot Nothing AndAlso "true".Equals(watchlistItemResponse.StatusBody.Status) Then
                                    ' The new ID is stored so the next save sends an update for
                                    ' this item instead of another add.
                                    item.MatchingListID = watchlistItemResponse.ResultBody.MatchingListID

                                    item.ModifiedTextType = "0"
                                    intAddSuccess += 1
                                Else
                                    intAddFailure += 1
                                End If
                            Else
                                ' Update a created Watchlist Matching Item to Server
                                Dim watchlistItemResponse As SetMatchingResponse = MultiAIPlugins.RequestAPI.GetInstance().UpdateMatchingList(requestBody, item.MatchingListID)

                                If watchlistItemResponse IsNot Nothing AndAlso watchlistItemResponse.StatusBody IsNot Nothing AndAlso "true".Equals(watchlistItemResponse.StatusBody.Status) Then
                                    item.ModifiedTextType = "0"
                                    intUpdateSuccess += 1
                                Else
                                    intUpdateFailure += 1
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' Remove an existing Watchlist Item from Server
            DeleteItemWatchListlist(intDeleteSuccess, intDeleteFailure)

            Dim resultMsg As String = String.Empty

            ' One line per non-zero count, in the order add, update, delete. The last line has no
            ' trailing newline, and with all counts 0 no message is shown.
            If intAddSuccess > 0 Then
                resultMsg += String.Format(My.Resources.AddItemsSuccessMessage, intAddSuccess) + Environment.NewLine
            End If

            If intAddFailure > 0 Then
                resultMsg += String.Format(My.Resources.AddItemsFailureMessage, intAddFailure) + Environment.NewLine
            End If

            If intUpdateSuccess > 0 Then
                resultMsg += String.Format(My.Resources.UpdateItemsSuccessMessage, intUpdateSuccess) + Environment.NewLine
            End If

            If intUpdateFailure > 0 Then
                resultMsg += String.Format(My.Resources.UpdateItemsFailureMessage, intUpdateFailure) + Environment.NewLine
            End If

            If intDeleteSuccess > 0 Then
                resultMsg += String.Format(My.Resources.DeleteItemsSuccessMessage, intDeleteSuccess) + Environment.NewLine
            End If

            If intDeleteFailure > 0 Then
                resultMsg += String.Format(My.Resources.DeleteItemsFailureMessage, intDeleteFailure)
            End If

            If Not String.IsNullOrEmpty(resultMsg) Then
                Utilities.ShowMessageBox(New MessageBoxUI(resultMsg, My.Resources.LPRWatchlistSetupTitle, MessageLayoutType.OKLayout, My.Resources.ReopenEventMonitorMessage, False), False, True, 1)
            End If
            ' Cleared whatever the counts. The form stays visible if an item is still selected.
            IsChangedData = False
            If _LPRWatchListItemSelected IsNot Nothing Then
                IsVisibleInputForm = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Public Sub SelectedChangeItem(item As LPRWatchListItem)
        Try
            If Me._CameraLPRWatchlistModel IsNot Nothing Then
                Me._CameraLPRWatchlistModel.IsExpandMapContainer = False
            End If
            If item IsNot Nothing Then
                ' Loading goes through the normal setters, so each one writes the item's own value
                ' back to it. The gate keeps that from counting as an edit.
                _IsCheckedChangeData = False
                IsEnableFeatureItem = True
                IsDetectVehicleAppearance = item.IsDetectVehicleAppearance
                WatchlistName = item.MatchingListName
                ' A parsed date is assigned through ExpiredDate, whose code "3" rewrites the
                ' item's text in the GetDefaultDateFormat form.
                If Not String.IsNullOrEmpty(item.ExpireDate) AndAlso DateTime.TryParse(item.ExpireDate, item.ExpireDate) Then
                    ExpiredDate = CDate(item.ExpireDate)
                Else
                    ExpiredDate = Nothing
                End If
                ' Set after the date, so the setter's one-month default applies only when no date
                ' was parsed.
                IsCheckedExpiredDate = item.IsExpiredDateItem
                IsDisableMatching = item.IsDisableMatchingItem
                IsDeleteRegistration = item.IsDeleteRegistrationItem
                SetDeleteTypeForItemSelected()
                If LPRAttributes IsNot Nothing Then LPRAttributes.Clear()
                ' Attribute rows are restored only for saved items that have a cached entry.
                ' Otherwise LPRAttributes stays as cleared above.
                Dim isLPRAttributeItemsExist As Boolean = _LPRAttributeItems IsNot Nothing AndAlso _LPRAttributeItems.Count > 0 AndAlso Not String.IsNullOrEmpty(item.MatchingListID)
                If isLPRAttributeItemsExist Then
                    Dim value = New List(Of AttributeItem)()
                    _LPRAttributeItems.TryGetValue(item.MatchingListID, value)
                    If value IsNot Nothing Then
                        LPRAttributes = New ObservableCollection(Of AttributeItem)(value)
                    End If
                End If
                IsEnableMatching = item.IsEnableNotification
                Remarks = item.Remarks
                TriggerLicensePlate = item.TriggerLicensePlate

                If String.IsNullOrEmpty(item.MatchingListID) Then
                    ' Items that have not been saved yet have no ID, so IsDisableButton is True
                    ' for them.
                    IsDisableButton = True
                Else
                    IsDisableButton = False
                End If
                Dim isSetDefaultChanged As Boolean = False
                ' If the item started with no ModifiedTextType, it is set back to Nothing below. A
                ' camera check raised while loading can set IsChangedData, which marks a saved
                ' item "1", and this keeps an unchanged item from looking modified.
                If item.ModifiedTextType Is Nothing Then
                    isSetDefaultChanged = True
                End If

                If CameraLPRWatchlistModel IsNot Nothing AndAlso CameraLPRWatchlistModel.CameraInfoList IsNot Nothing Then
                    For Each camera As CameraViewModel In CameraLPRWatchlistModel.CameraInfoList
                        If item.Cameras Is Nothing Then
                            camera.IsChecked = False
                            Continue For
                        End If
                        Dim cameraSection As CameraSectionItem = item.Cameras.FirstOrDefault(Function(a) (a.CameraID.Equals(camera.CameraId) AndAlso a.SrvId.Equals(camera.SrvId)))
                        ' A camera is checked when the item lists the same camera and server pair.
                        ' An item with no camera list unchecks every camera.
                        camera.IsChecked = cameraSection IsNot Nothing
                    Next
                End If
                If isSetDefaultChanged Then
                    item.ModifiedTextType = Nothing
                End If
                UpdateApperanceBySelectedItem(item, False)
                _IsCheckedChangeData = True
                If _CameraLPRWatchlistModel IsNot Nothing Then
                    _CameraLPRWatchlistModel.SetDisplayNumberCameraSelect(False)
                End If
            Else
                ' With no item, the Nothing branch of DeselectAllFeatureItem resets only the
                ' appearance mode, then the editor is disabled.
                DeselectAllFeatureItem(item, True)
                IsEnableFeatureItem = False
                If _CameraLPRWatchlistModel IsNot Nothing Then
                    _CameraLPRWatchlistModel.TotalCameraSelected = 0
                End If

                ' After a cancel the form is left clean and the cancel flag is consumed. Otherwise
                ' clearing the selection, for example after a removal, counts as a pending change.
                If Not _IsClickCancel Then
                    IsChangedData = True
                Else
                    IsChangedData = False
                    _IsClickCancel = False
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub SetForegroundTextAll(ByVal isEdited As Boolean)
        ' Sets the edit state shown by every vehicle type and colour entry. IsEnableFeatureItem
        ' calls it with its new value.
        If Me.LPRParam IsNot Nothing Then
            For Each item As VehicleTypeItem In Me.LPRParam.VehicleTypeList
                item.IsEdited = isEdited
            Next
            For Each item As VehicleColorItem In Me.LPRParam.VehicleColorList
                item.IsEdited = isEdited
            Next
        End If
    End Sub
#End Region

#Region "Disposable Memory"
    Private Sub ReleaseMemoryObject()
        ' Disposed and cleared through the properties so bindings receive change notifications.
        ' RemoveHandleFeatureItem has usually cleared the camera model field already, in which
        ' case that branch is skipped.
        If Me.LPRParam IsNot Nothing Then
            Me.LPRParam.Dispose()
            Me.LPRParam = Nothing
        End If
        If CameraLPRWatchlistModel IsNot Nothing Then
            CameraLPRWatchlistModel.Dispose()
            CameraLPRWatchlistModel = Nothing
        End If
    End Sub

    Public Sub CancelDataChanged()
        ' Raised before anything else so that selection changes caused by the reload do not write
        ' to items or mark the data as changed.
        _IsClickCancel = True
        IsChangedData = False
        If _DeleteLPRWatchListDataItems IsNot Nothing Then
            ' Pending deletions are dropped, and the reload below rebuilds the list from the
            ' server, undoing local additions, removals and edits.
            _DeleteLPRWatchListDataItems.Clear()
        End If
        GetLPRMatchingFromServer()
        ' Cleared again after the reload, in case anything during the reload set it.
        IsChangedData = False
    End Sub
    ''' <summary>
    '''  Filter items in LPR listbox that are not search
    ''' </summary>
    ''' <param name="inputText">Input text that change event</param>
    ''' <remarks></remarks>
    Private Sub SearchWatchListFilter(ByVal inputText As String)
        ' Case-insensitive substring match on trimmed text. For example, "  gate " matches "North
        ' Gate 01". Empty or whitespace text matches every item, and Nothing leaves visibility as
        ' it is.
        If LPRWatchListItems IsNot Nothing AndAlso inputText IsNot Nothing Then
            For Each item As LPRWatchListItem In LPRWatchListItems
                'remove Whitespace
                If (item.MatchingListName.Trim()).ToLower().Contains((inputText.Trim).ToLower()) Then
                    item.IsVisibled = True
                Else
                    item.IsVisibled = False
                End If
            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Function to Get Groups
    ''' </summary>
    Public Sub GetGroups()
        ' Builds Groups from GroupViewModel's items, using the group name as both display text and
        ' value and sorting by name. No items gives an empty collection.
        Dim list As New List(Of DataItem)()
        If GroupViewModel IsNot Nothing And GroupViewModel.LPRGroupItems IsNot Nothing Then
            For Each item As LPRGroupItem In GroupViewModel.LPRGroupItems
                Dim d As New DataItem()
                With d
                    .DisplayText = If(Not String.IsNullOrEmpty(item.LPRGroupName), item.LPRGroupName, String.Empty)
                    .ValueText = item.LPRGroupName
                End With
                list.Add(d)
            Next
        End If
        If list.Any() Then
            Groups = New ObservableCollection(Of DataItem)(list.OrderBy(Function(x) x.DisplayText).ToList())
        Else
            Groups = New ObservableCollection(Of DataItem)()
        End If
        If GroupViewModel IsNot Nothing Then
            ' Removing before adding keeps exactly one subscription, since the constructor already
            ' attached this handler.
            RemoveHandler GroupViewModel.LPRGroupsChanged, AddressOf LPRGroups_DataChanged
            AddHandler GroupViewModel.LPRGroupsChanged, AddressOf LPRGroups_DataChanged
        End If
    End Sub

    Private Sub GetLPRAttributeSetting()
        Try
            ' With no settings, the method returns early and every IsVisible flag keeps its
            ' default True.
            If AIPluginViewModel.AttributeSettings Is Nothing OrElse (AIPluginViewModel.AttributeSettings IsNot Nothing AndAlso AIPluginViewModel.AttributeSettings.Count = 0) Then
                Return
            End If
            Dim listItems = AIPluginViewModel.AttributeSettings.Where(Function(x) x.Type = AttributeType.LPR).ToList()
            ' Each flag is True only when a checked LPR setting with that exact name exists. A
            ' missing name sets it to False.
            IsVisibleCountry = listItems.Any(Function(x) x.IsChecked AndAlso "countrystate".Equals(x.Name))
            IsVisibleDirection = listItems.Any(Function(x) x.IsChecked AndAlso "direction".Equals(x.Name))
            IsVisibleSpeed = listItems.Any(Function(x) x.IsChecked AndAlso "vehiclespeed".Equals(x.Name))
            IsVisibleVehicleType = listItems.Any(Function(x) x.IsChecked AndAlso "vehicletype".Equals(x.Name))
            IsVisibleVehicleColor = listItems.Any(Function(x) x.IsChecked AndAlso "vehiclecolor".Equals(x.Name))
            IsVisibleBrand = listItems.Any(Function(x) x.IsChecked AndAlso "brandmodel".Equals(x.Name))
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Items are disposed and the list cleared before the selection is released. Clearing the
        ' selection runs SelectedChangeItem(Nothing), which still uses LPRParam, so LPRParam must
        ' only be released after this, in ReleaseMemoryObject.
        If Not _DisposedValue Then
            If disposing Then
                If LPRWatchListItems IsNot Nothing Then
                    For Each lprWatchListItem As LPRWatchListItem In LPRWatchListItems
                        lprWatchListItem.Dispose()
                    Next
                    LPRWatchListItems.Clear()
                    LPRWatchListItems = Nothing
                End If
                If LPRWatchListItemSelected IsNot Nothing Then
                    LPRWatchListItemSelected.Dispose()
                    LPRWatchListItemSelected = Nothing
                End If

                WatchlistName = Nothing
                ExpiredDate = Nothing
                Remarks = Nothing

                ' Unhooks the LPRParam and camera handlers and disposes the camera model before
                ' ReleaseMemoryObject disposes LPRParam.
                RemoveHandleFeatureItem()
                ReleaseMemoryObject()
            End If
        End If
        ' Set outside the disposing branch, so any later call does nothing.
        _DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The class has no finalizer of its own, so this follows the standard pattern and has no
        ' further effect here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
