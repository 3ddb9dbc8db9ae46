' Backs a WPF license plate list screen: it searches the server for plate records, shows them in a
' grid, sorts them, edits or adds one record, deletes checked records, imports a CSV file and
' exports CSV or PDF. A search runs on a BackgroundWorker that builds the request from
' FilterLicensePlateVM, calls RequestAPI and adds rows to LicensePlateItems in pages of 100
' through the UI dispatcher. A sort follows the same paged path on a second worker. In both cases
' the completion handler re-enables the grid. The single row in HeaderItems carries
' IsEnableLinkDelete, which every check, selection and sort path recomputes from whether any row
' is checked. IsVisibleOwner and IsVisibleCountry, read from AIPluginViewModel.AttributeSettings,
' decide which owner and country fields go into requests and which are copied from responses.
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' Most setters raise PropertyChanged with a literal property name, so a renamed property must have
''' its string updated too. Dispose releases the child view models this class owns.
''' </summary>
Public Class LicensePlateListViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "variables"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills the name only when no argument is given; every call in this class
    ''' passes the name explicitly.
    ''' </summary>
    Public Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Signature of EventLPRGroupChanged, which LPRGroups_DataChanged raises with the same
    ''' collection it was handed.
    ''' </summary>
    Public Delegate Sub NotifyGetGroups(data As ObservableCollection(Of LPRGroupItem))
    ''' <summary>
    ''' Signature of LicensePlateItemChecked, which LicensePlateItem_Checked re-raises after it
    ''' updates the header row and SelectedMode.
    ''' </summary>
    Public Delegate Sub NotifyLicensePlateChecked(isChecked As Boolean)

    Public Event OnHandleGetCameraSearchViewModel(ByRef cameraSearchModel As CameraSearchViewModel)
    Public Event OnHandleUpdateCameraSearchDataContext()
    ''' <summary>
    ''' Raised at the end of every LPRGroups_DataChanged call, including when data is Nothing.
    ''' </summary>
    Public Event EventLPRGroupChanged As NotifyGetGroups
    ''' <summary>
    ''' Raised after the header delete link and SelectedMode have already been updated, so
    ''' subscribers see the new state.
    ''' </summary>
    Public Event LicensePlateItemChecked As NotifyLicensePlateChecked

    ''' <summary>
    ''' Runs BackgroundWorkerSearch_DoWork. GetLicensePlateFromServer starts it only when it is
    ''' idle, so a search requested during another search is dropped.
    ''' </summary>
    Private _BackgroundWorkerSearch As BackgroundWorker
    ''' <summary>
    ''' Runs BackgroundWorkerSort_InProgress. LicensePlateSortData starts it only when it is idle
    ''' and there is sorted data, so a sort requested while one is running is dropped.
    ''' </summary>
    Private _BackgroundWorkerSortData As BackgroundWorker
    Private _CancellationTokenSource As CancellationTokenSource

    ''' <summary>
    ''' Source of group data for GetGroupData, which also subscribes LPRGroups_DataChanged to its
    ''' LPRGroupsChanged event. ReleaseMemoryObject disposes it.
    ''' </summary>
    Public GroupViewModel As LPRGroupViewModel

    Private IsCheckedChangeData As Boolean = True
    Private _IsCancelSearchRequest As Boolean

    Private _FilterButtonText As String
    Private _HeaderItems As ObservableCollection(Of LicensePlateItem)
    Private _LicensePlateItems As ObservableCollection(Of LicensePlateItem)
    Private _LicensePlateItemSelected As LicensePlateItem
    ''' <summary>
    ''' Snapshot of the record before editing. CancelDataChanged puts it back into the list in place
    ''' of the edited record.
    ''' </summary>
    Private _LicensePlateItemOld As LicensePlateItem

    Private _FilterLicensePlateVM As FilterLicensePlateViewModel
    Private _CameraLPRWatchlistModel As CameraSearchViewModel

    ''' <summary>
    ''' Dirty flag for the edit form. The setter also marks a saved record as VALUE_CHANGED.
    ''' </summary>
    Private _IsChangedData As Boolean
    Private _MultiAIServerList As ObservableCollection(Of String)

    Private _SelectedGroupFilter As DataItem
    Private _SelectedCountryFilter As DataItem
    Private _SelectedStateFilter As DataItem

    Private _IsOpenChoicePopup As Boolean
    Private _IsOpenSettingPopup As Boolean

    ''' <summary>
    ''' While False, assigning SelectedMode checks or unchecks every row. While True, SelectedMode
    ''' only mirrors the check state that LicensePlateItem_Checked computes.
    ''' </summary>
    Private _IsNotSingleCheck As Boolean = False
    ''' <summary>
    ''' Compared against the localized SelectAll and DeselectAll resource strings, so the mode is
    ''' stored as display text rather than as a code.
    ''' </summary>
    Private _SelectedMode As String = My.Resources.Resources.DeselectAll
    Private _Groups As ObservableCollection(Of DataItem) = New ObservableCollection(Of DataItem)
    Private _SelectedGroup As DataItem
    Private _Countries As ObservableCollection(Of DataItem) = New ObservableCollection(Of DataItem)
    Private _SelectedCountry As DataItem
    Private _States As ObservableCollection(Of DataItem) = New ObservableCollection(Of DataItem)
    Private _SelectedState As DataItem
    Private _PreviewImage As ImageSource
    Private _Base64Image As String
    Private _IsLoadingPhoto As Boolean
    Private _ZoomValue As Integer = 7
    Private _IsSliderValueChanged As Boolean = False
    Private _ZoomImage As Double

    Private _IsNewRegistration As Boolean = False
    Private _IsImporting As Boolean = False
    Private _LicensePlateCSVFile As String

    ''' <summary>
    ''' The initializer bypasses the setter, so GridResultEnable and GridResultOpacity keep their
    ''' defaults (False and 0) until IsLoaded is first assigned.
    ''' </summary>
    Private _IsLoaded As Boolean = True
    Private _GridResultOpacity As Double
    Private _GridResultEnable As Boolean
    ''' <summary>
    ''' Rows added to LicensePlateItems so far. The paged fill increments it, a sort resets it to 0,
    ''' a delete decrements it and an insert increments it.
    ''' </summary>
    Private _LoadedCount As Integer = 0
    ''' <summary>
    ''' Record count reported by the last search. A successful delete lowers it and a successful
    ''' insert raises it.
    ''' </summary>
    Private _TotalCount As Integer

    Private _IsLicensePlateListScreen As Boolean = True
    Private _IsNotPopup As Boolean = True
    Private _RegistrationPlateTitle As String
    Private _IsEnableFeatureItem As Boolean
    Private _CurrentSortColumn As DataGridColumn
    ''' <summary>
    ''' Both visibility flags stay True unless InitData finds AttributeSettings and recomputes them.
    ''' </summary>
    Private _IsVisibleOwner As Boolean = True
    Private _IsVisibleCountry As Boolean = True
    ''' <summary>
    ''' Matches the text that the IsVisibleOwner setter chooses for True, which is also that flag's
    ''' initial value.
    ''' </summary>
    Private _NoteUploadPhoto As String = My.Resources.Resources.DragAndDropImageHere
    Private _DisposedValue As Boolean

#End Region

#Region "Properties"

    ''' <summary>
    ''' Raises no PropertyChanged, so bindings do not see assignments to it.
    ''' </summary>
    Public Property IsCancelSearchRequest As Boolean
        Get
            Return _IsCancelSearchRequest
        End Get
        Set(value As Boolean)
            _IsCancelSearchRequest = value
        End Set
    End Property

    Public Property FilterButtonText As String
        Get
            Return _FilterButtonText
        End Get
        Set(value As String)
            _FilterButtonText = value
            OnPropertyChanged("FilterButtonText")
        End Set
    End Property

    Public Property HeaderItems As ObservableCollection(Of LicensePlateItem)
        Get
            Return _HeaderItems
        End Get
        Set(value As ObservableCollection(Of LicensePlateItem))
            _HeaderItems = value
            OnPropertyChanged("HeaderItems")
        End Set
    End Property

    Public Property LicensePlateItems As ObservableCollection(Of LicensePlateItem)
        Get
            Return _LicensePlateItems
        End Get
        Set(value As ObservableCollection(Of LicensePlateItem))
            _LicensePlateItems = value
            OnPropertyChanged("LicensePlateItems")
        End Set
    End Property

    ''' <summary>
    ''' Each selection change recomputes the header delete link from the check state of all rows,
    ''' not only the selected one.
    ''' </summary>
    Public Property LicensePlateItemSelected As LicensePlateItem
        Get
            Return _LicensePlateItemSelected
        End Get
        Set(value As LicensePlateItem)
            _LicensePlateItemSelected = value
            OnPropertyChanged("LicensePlateItemSelected")
            ' HeaderItems(0) is the blank row added by InitData. The guard skips the update before
            ' InitData has run and after Dispose.
            If Me.HeaderItems IsNot Nothing AndAlso Me.HeaderItems.Any AndAlso Me.LicensePlateItems IsNot Nothing Then
                Me.HeaderItems(0).IsEnableLinkDelete = Me.LicensePlateItems.Any(Function(x) x.IsChecked)
            End If
        End Set
    End Property

    Public Property LicensePlateItemOld As LicensePlateItem
        Get
            Return _LicensePlateItemOld
        End Get
        Set(value As LicensePlateItem)
            _LicensePlateItemOld = value
            OnPropertyChanged("LicensePlateItemOld")
        End Set
    End Property

    Public Property FilterLicensePlateVM As FilterLicensePlateViewModel
        Get
            Return _FilterLicensePlateVM
        End Get
        Set(value As FilterLicensePlateViewModel)
            _FilterLicensePlateVM = value
            OnPropertyChanged("FilterLicensePlateVM")
        End Set
    End Property

    Public Property CameraLPRWatchlistModel As CameraSearchViewModel
        Get
            Return _CameraLPRWatchlistModel
        End Get
        Set(value As CameraSearchViewModel)
            _CameraLPRWatchlistModel = value
            OnPropertyChanged("CameraLPRWatchlistModel")
        End Set
    End Property

    ''' <summary>
    ''' Only a saved record (non-empty PlateListID) is flagged VALUE_CHANGED. A new record keeps its
    ''' status, so SaveDataChanged still inserts it rather than updating it. Setting False never
    ''' resets ModifiedTextType.
    ''' </summary>
    Public Property IsChangedData As Boolean
        Get
            Return _IsChangedData
        End Get
        Set(value As Boolean)
            _IsChangedData = value
            If _IsChangedData AndAlso Me.LicensePlateItemSelected IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.LicensePlateItemSelected.PlateListID) Then
                Me.LicensePlateItemSelected.ModifiedTextType = EditStatus.VALUE_CHANGED
            End If
            OnPropertyChanged("IsChangedData")
        End Set
    End Property

    Public Property MultiAIServerList As ObservableCollection(Of String)
        Get
            Return _MultiAIServerList
        End Get
        Set(value As ObservableCollection(Of String))
            _MultiAIServerList = value
            OnPropertyChanged("MultiAIServerList")
        End Set
    End Property

    Public Property SelectedGroupFilter As DataItem
        Get
            Return _SelectedGroupFilter
        End Get
        Set(value As DataItem)
            _SelectedGroupFilter = value
            OnPropertyChanged("SelectedGroupFilter")
        End Set
    End Property

    ''' <summary>
    ''' Also raises IsDisableStateFilter, which depends on this value. FilterLicensePlateVM must be
    ''' non-Nothing here, and Dispose relies on this by clearing the filter before
    ''' ReleaseMemoryObject.
    ''' </summary>
    Public Property SelectedCountryFilter As DataItem
        Get
            Return _SelectedCountryFilter
        End Get
        Set(value As DataItem)
            _SelectedCountryFilter = value
            OnPropertyChanged("SelectedCountryFilter")
            OnPropertyChanged("IsDisableStateFilter")

            Dim strCountry As String = String.Empty
            If _SelectedCountryFilter IsNot Nothing Then
                strCountry = _SelectedCountryFilter.ValueText.ToLower()
            End If
            ' The filter state list is rebuilt on every assignment, even when the country is
            ' cleared, in which case GetStates receives an empty code.
            FilterLicensePlateVM.States = New ObservableCollection(Of DataItem)(Utilities.GetStates(strCountry))

            ' Drops the chosen state when the country is cleared or its lowercase code is not in
            ' AppConstant.CountryCodeSupport. For a supported country the old state stays
            ' selected, even though it may not be in the new list.
            If _SelectedCountryFilter Is Nothing OrElse (_SelectedCountryFilter IsNot Nothing AndAlso Not AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(strCountry))) Then
                SelectedStateFilter = Nothing
            End If
        End Set
    End Property

    Public Property SelectedStateFilter As DataItem
        Get
            Return _SelectedStateFilter
        End Get
        Set(value As DataItem)
            _SelectedStateFilter = value
            OnPropertyChanged("SelectedStateFilter")
        End Set
    End Property

    ''' <summary>
    ''' The property has no declared type, so it is Object. IIf returns a boxed Boolean.
    ''' </summary>
    Public ReadOnly Property IsDisableStateFilter
        Get
            Dim strCountry As String = String.Empty
            If _SelectedCountryFilter IsNot Nothing Then
                strCountry = _SelectedCountryFilter.ValueText.ToLower()
            End If
            ' Returns True exactly when the lowercase ValueText of the filter country appears in
            ' CountryCodeSupport, compared case-sensitively after lowering.
            Return IIf(AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(strCountry)), True, False)
        End Get
    End Property

    ''' <summary>
    ''' Same test as IsDisableStateFilter, but applied to the edit form's SelectedCountry.
    ''' </summary>
    Public ReadOnly Property IsDisableState
        Get
            Dim strCountry As String = String.Empty
            If _SelectedCountry IsNot Nothing Then
                strCountry = _SelectedCountry.ValueText.ToLower()
            End If
            Return IIf(AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(strCountry)), True, False)
        End Get
    End Property

    Public Property IsOpenChoicePopup As Boolean
        Get
            Return _IsOpenChoicePopup
        End Get
        Set(value As Boolean)
            _IsOpenChoicePopup = value
            OnPropertyChanged("IsOpenChoicePopup")
        End Set
    End Property

    Public Property IsOpenSettingPopup As Boolean
        Get
            Return _IsOpenSettingPopup
        End Get
        Set(value As Boolean)
            _IsOpenSettingPopup = value
            OnPropertyChanged("IsOpenSettingPopup")
        End Set
    End Property

    Public Property IsNotSingleCheck As Boolean
        Get
            Return _IsNotSingleCheck
        End Get
        Set(value As Boolean)
            _IsNotSingleCheck = value
            OnPropertyChanged("IsNotSingleCheck")
        End Set
    End Property

    ''' <summary>
    ''' Assigning SelectAll or DeselectAll applies that mode to every row, but only when
    ''' _IsNotSingleCheck is False. Assigning any other text leaves the rows alone.
    ''' </summary>
    Public Property SelectedMode As String
        Get
            Return _SelectedMode
        End Get
        Set(value As String)
            _SelectedMode = value
            OnPropertyChanged("SelectedMode")

            ' LicensePlateItem_Checked sets SelectedMode only while _IsNotSingleCheck is True. Its
            ' assignments therefore skip this block and never push a check state back onto the
            ' rows.
            If Not _IsNotSingleCheck Then
                ' With rows present and a non-Nothing value, the mode is applied. Assigning
                ' Nothing, or an empty list, takes the branch below, which clears every check.
                If LicensePlateItems IsNot Nothing AndAlso LicensePlateItems.Any() AndAlso value IsNot Nothing Then
                    For Each item In LicensePlateItems
                        If _SelectedMode = My.Resources.Resources.SelectAll Then
                            item.IsChecked = True
                        ElseIf _SelectedMode = My.Resources.Resources.DeselectAll Then
                            item.IsChecked = False
                        End If
                    Next
                ElseIf LicensePlateItems IsNot Nothing Then
                    For Each item In LicensePlateItems
                        item.IsChecked = False
                    Next
                End If
            End If

            ' Any assignment closes the choice popup, including the internal ones from
            ' LicensePlateItem_Checked and DeleteLicensePlates.
            Me.IsOpenChoicePopup = False

            If Me.HeaderItems IsNot Nothing AndAlso Me.HeaderItems.Any AndAlso Me.LicensePlateItems IsNot Nothing Then
                Me.HeaderItems(0).IsEnableLinkDelete = Me.LicensePlateItems.Any(Function(x) x.IsChecked)
            End If
        End Set
    End Property

    Public Property Groups As ObservableCollection(Of DataItem)
        Get
            Return _Groups
        End Get
        Set(value As ObservableCollection(Of DataItem))
            _Groups = value
            OnPropertyChanged("Groups")
        End Set
    End Property

    ''' <summary>
    ''' Writes the group's display name, not its ID, into the edited record. SaveDataChanged sends
    ''' that name as GroupName.
    ''' </summary>
    Public Property SelectedGroup As DataItem
        Get
            Return _SelectedGroup
        End Get
        Set(value As DataItem)
            _SelectedGroup = value
            OnPropertyChanged("SelectedGroup")
            If LicensePlateItemSelected IsNot Nothing AndAlso value IsNot Nothing Then
                LicensePlateItemSelected.GroupName = _SelectedGroup.DisplayText
            ElseIf LicensePlateItemSelected IsNot Nothing AndAlso value Is Nothing Then
                LicensePlateItemSelected.GroupName = Nothing
            End If
        End Set
    End Property

    Public Property Countries As ObservableCollection(Of DataItem)
        Get
            Return _Countries
        End Get
        Set(value As ObservableCollection(Of DataItem))
            _Countries = value
            OnPropertyChanged("Countries")
        End Set
    End Property

    ''' <summary>
    ''' Also raises IsDisableState. The assignments below write through to the edited record.
    ''' </summary>
    Public Property SelectedCountry As DataItem
        Get
            Return _SelectedCountry
        End Get
        Set(value As DataItem)
            _SelectedCountry = value
            OnPropertyChanged("SelectedCountry")
            OnPropertyChanged("IsDisableState")

            Dim strCountry As String = String.Empty
            If _SelectedCountry IsNot Nothing Then
                strCountry = _SelectedCountry.ValueText.ToLower()
                ' Unlike the filter version, the state list is refreshed only for a non-Nothing
                ' country. Clearing the country keeps the previous list while clearing the chosen
                ' state.
                Me.States = New ObservableCollection(Of DataItem)(Utilities.GetStates(strCountry))
            End If

            ' Runs before Country is written. The SelectedState setter therefore clears the
            ' record's IssuingEntity first whenever the country is unsupported or cleared.
            If _SelectedCountry Is Nothing OrElse (_SelectedCountry IsNot Nothing AndAlso Not AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(strCountry))) Then
                SelectedState = Nothing
            End If

            ' Stores the country code (ValueText). Clearing the country also clears CountryName,
            ' which is never set here otherwise.
            If LicensePlateItemSelected IsNot Nothing AndAlso value IsNot Nothing Then
                LicensePlateItemSelected.Country = _SelectedCountry.ValueText
            ElseIf LicensePlateItemSelected IsNot Nothing AndAlso value Is Nothing Then
                LicensePlateItemSelected.Country = Nothing
                LicensePlateItemSelected.CountryName = Nothing
            End If
        End Set
    End Property

    Public Property States As ObservableCollection(Of DataItem)
        Get
            Return _States
        End Get
        Set(value As ObservableCollection(Of DataItem))
            _States = value
            OnPropertyChanged("States")
        End Set
    End Property

    ''' <summary>
    ''' Writes the state code into the edited record's IssuingEntity, or clears it when the
    ''' selection is Nothing.
    ''' </summary>
    Public Property SelectedState As DataItem
        Get
            Return _SelectedState
        End Get
        Set(value As DataItem)
            _SelectedState = value
            OnPropertyChanged("SelectedState")
            If LicensePlateItemSelected IsNot Nothing AndAlso value IsNot Nothing Then
                LicensePlateItemSelected.IssuingEntity = _SelectedState.ValueText
            ElseIf LicensePlateItemSelected IsNot Nothing AndAlso value Is Nothing Then
                LicensePlateItemSelected.IssuingEntity = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any assignment, including Nothing, marks the selected record as edited. SaveDataChanged
    ''' copies a non-Nothing preview into BitmapOwnerPhoto.
    ''' </summary>
    Public Property PreviewImage As ImageSource
        Get
            Return _PreviewImage
        End Get
        Set(value As ImageSource)
            _PreviewImage = value
            If LicensePlateItemSelected IsNot Nothing Then
                LicensePlateItemSelected.IsEdited = True
            End If
            OnPropertyChanged("PreviewImage")
        End Set
    End Property

    ''' <summary>
    ''' Text form of the preview photo. SaveDataChanged stores it in the record's Image, which
    ''' CreateBodyContentRequest sends when the owner column is shown.
    ''' </summary>
    Public Property Base64Image As String
        Get
            Return _Base64Image
        End Get
        Set(value As String)
            _Base64Image = value
            OnPropertyChanged("Base64Image")
        End Set
    End Property

    Public Property IsLoadingPhoto As Boolean
        Get
            Return _IsLoadingPhoto
        End Get
        Set(value As Boolean)
            _IsLoadingPhoto = value
            OnPropertyChanged("IsLoadingPhoto")
        End Set
    End Property

    ''' <summary>
    ''' IsSliderValueChanged is True only while the ZoomValue notification is raised. Since
    ''' RaiseEvent is synchronous, handlers can tell the change came through this setter.
    ''' </summary>
    Public Property ZoomValue As Integer
        Get
            Return _ZoomValue
        End Get
        Set(value As Integer)
            _ZoomValue = value
            IsSliderValueChanged = True
            OnPropertyChanged("ZoomValue")
            IsSliderValueChanged = False
        End Set
    End Property

    Public Property IsSliderValueChanged As Boolean
        Get
            Return _IsSliderValueChanged
        End Get
        Set(value As Boolean)
            _IsSliderValueChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Raises no PropertyChanged, unlike ZoomValue.
    ''' </summary>
    Public Property ZoomImage As Double
        Get
            Return _ZoomImage
        End Get
        Set(value As Double)
            _ZoomImage = value
        End Set
    End Property

    Public Property IsNewRegistration As Boolean
        Get
            Return _IsNewRegistration
        End Get
        Set(value As Boolean)
            _IsNewRegistration = value
            OnPropertyChanged("IsNewRegistration")
        End Set
    End Property

    Public Property IsImporting As Boolean
        Get
            Return _IsImporting
        End Get
        Set(value As Boolean)
            _IsImporting = value
            OnPropertyChanged("IsImporting")
        End Set
    End Property

    Public Property LicensePlateCSVFile As String
        Get
            Return _LicensePlateCSVFile
        End Get
        Set(value As String)
            _LicensePlateCSVFile = value
            OnPropertyChanged("LicensePlateCSVFile")
        End Set
    End Property

    ''' <summary>
    ''' One switch drives the grid: True enables it at full opacity, False disables it at 0.5
    ''' opacity. The search and sort workers set it False on start, and their completion handlers
    ''' set it True.
    ''' </summary>
    Public Property IsLoaded As Boolean
        Get
            Return _IsLoaded
        End Get
        Set(value As Boolean)
            _IsLoaded = value
            GridResultEnable = value
            If value Then
                GridResultOpacity = 1
            Else
                GridResultOpacity = 0.5
            End If
            OnPropertyChanged("IsLoaded")
            OnPropertyChanged("GridResultEnable")
            OnPropertyChanged("GridResultOpacity")
        End Set
    End Property

    Public Property GridResultOpacity As Double
        Get
            Return _GridResultOpacity
        End Get
        Set(value As Double)
            _GridResultOpacity = value
            OnPropertyChanged("GridResultOpacity")
        End Set
    End Property

    Public Property GridResultEnable As Boolean
        Get
            Return _GridResultEnable
        End Get
        Set(value As Boolean)
            _GridResultEnable = value
            OnPropertyChanged("GridResultEnable")
        End Set
    End Property

    Public Property LoadedCount As Integer
        Get
            Return _LoadedCount
        End Get
        Set(value As Integer)
            _LoadedCount = value
            OnPropertyChanged("LoadedCount")
        End Set
    End Property

    Public Property TotalCount As Integer
        Get
            Return _TotalCount
        End Get
        Set(value As Integer)
            _TotalCount = value
            OnPropertyChanged("TotalCount")
        End Set
    End Property

    Public Property IsLicensePlateListScreen As Boolean
        Get
            Return _IsLicensePlateListScreen
        End Get
        Set(value As Boolean)
            _IsLicensePlateListScreen = value
            OnPropertyChanged("IsLicensePlateListScreen")
        End Set
    End Property

    Public Property IsNotPopup As Boolean
        Get
            Return _IsNotPopup
        End Get
        Set(value As Boolean)
            _IsNotPopup = value
            OnPropertyChanged("IsNotPopup")
        End Set
    End Property

    Public Property RegistrationPlateTitle As String
        Get
            Return _RegistrationPlateTitle
        End Get
        Set(value As String)
            _RegistrationPlateTitle = value
            OnPropertyChanged("RegistrationPlateTitle")
        End Set
    End Property

    Public Property IsEnableFeatureItem As Boolean
        Get
            Return _IsEnableFeatureItem
        End Get
        Set(value As Boolean)
            _IsEnableFeatureItem = value
            OnPropertyChanged("IsEnableFeatureItem")
        End Set
    End Property

    Public Property CurrentSortColumn As DataGridColumn
        Get
            Return _CurrentSortColumn
        End Get
        Set(value As DataGridColumn)
            _CurrentSortColumn = value
            OnPropertyChanged("CurrentSortColumn")
        End Set
    End Property

    ''' <summary>
    ''' Also picks the photo hint. When the owner column is hidden, NoteUpoadPhotoTitle is formatted
    ''' with vbNewLine as its {0} argument.
    ''' </summary>
    Public Property IsVisibleOwner As Boolean
        Get
            Return _IsVisibleOwner
        End Get
        Set(value As Boolean)
            _IsVisibleOwner = value
            If value Then
                NoteUploadPhoto = My.Resources.Resources.DragAndDropImageHere
            Else
                NoteUploadPhoto = String.Format(My.Resources.Resources.NoteUpoadPhotoTitle, vbNewLine)
            End If
            OnPropertyChanged("IsVisibleOwner")
        End Set
    End Property

    Public Property IsVisibleCountry As Boolean
        Get
            Return _IsVisibleCountry
        End Get
        Set(value As Boolean)
            _IsVisibleCountry = value
            OnPropertyChanged("IsVisibleCountry")
        End Set
    End Property

    Public Property NoteUploadPhoto As String
        Get
            Return _NoteUploadPhoto
        End Get
        Set(value As String)
            _NoteUploadPhoto = value
            OnPropertyChanged("NoteUploadPhoto")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The three collections are created before InitData runs, and InitData adds the header row to
    ''' HeaderItems.
    ''' </summary>
    Public Sub New()
        If _LicensePlateItems Is Nothing Then
            _LicensePlateItems = New ObservableCollection(Of LicensePlateItem)
        End If

        If _HeaderItems Is Nothing Then
            _HeaderItems = New ObservableCollection(Of LicensePlateItem)
        End If

        If _MultiAIServerList Is Nothing Then
            _MultiAIServerList = New ObservableCollection(Of String)
        End If

        ' Must exist before InitData, which writes its Countries and States.
        FilterLicensePlateVM = New FilterLicensePlateViewModel

        _BackgroundWorkerSearch = New BackgroundWorker
        _BackgroundWorkerSearch.WorkerSupportsCancellation = True
        AddHandler _BackgroundWorkerSearch.DoWork, AddressOf BackgroundWorkerSearch_DoWork
        AddHandler _BackgroundWorkerSearch.RunWorkerCompleted, AddressOf BackgroundWorkerSearch_RunWorkerCompleted

        _BackgroundWorkerSortData = New BackgroundWorker
        _BackgroundWorkerSortData.WorkerSupportsCancellation = True
        AddHandler _BackgroundWorkerSortData.DoWork, AddressOf BackgroundWorkerSort_InProgress
        AddHandler _BackgroundWorkerSortData.RunWorkerCompleted, AddressOf BackgroundWorkerSort_WorkerCompleted

        ' Runs once per instance here. Calling it again would append a second header row, while
        ' all code reads only index 0.
        InitData()
    End Sub

#Region "public functions"

    ''' <summary>
    ''' Resets the edit state, adds the header row, copies the shared country list and derives
    ''' column visibility from the plugin attribute settings.
    ''' </summary>
    Public Sub InitData()
        IsChangedData = False
        IsEnableFeatureItem = False

        ' A blank record that serves only as the header row carrying IsEnableLinkDelete.
        Me.HeaderItems.Add(New LicensePlateItem)

        ' Two separate collections holding the same DataItem objects, so the filter and the edit
        ' form keep independent lists. Without shared countries, both keep their empty initial
        ' lists.
        If AIPluginViewModel.Countries IsNot Nothing AndAlso AIPluginViewModel.Countries.Any Then
            Me.FilterLicensePlateVM.Countries = New ObservableCollection(Of DataItem)(AIPluginViewModel.Countries)
            Me.Countries = New ObservableCollection(Of DataItem)(AIPluginViewModel.Countries)
        End If

        Me.FilterLicensePlateVM.States = New ObservableCollection(Of DataItem)
        Me.States = New ObservableCollection(Of DataItem)

        ' Without attribute settings both flags keep their initial True, so owner and country
        ' fields are sent and shown.
        If AIPluginViewModel.AttributeSettings IsNot Nothing Then
            ' A column is shown only when its LPR attribute is checked and named exactly
            ' "owner" or "countrystate".
            Me.IsVisibleOwner = AIPluginViewModel.AttributeSettings.Any(Function(x) x.Type = AttributeType.LPR AndAlso x.IsChecked AndAlso "owner".Equals(x.Name))
            Me.IsVisibleCountry = AIPluginViewModel.AttributeSettings.Any(Function(x) x.Type = AttributeType.LPR AndAlso x.IsChecked AndAlso "countrystate".Equals(x.Name))
        End If
    End Sub

    ''' <summary>
    ''' Handler for GroupViewModel.LPRGroupsChanged. It rebuilds both group lists as new DataItem
    ''' objects sorted by name and reselects the previous filter group by display name.
    ''' </summary>
    Public Sub LPRGroups_DataChanged(data As ObservableCollection(Of LPRGroupItem))
        Dim oldSelectedGroup = SelectedGroupFilter
        If data IsNot Nothing Then
            Dim groups As New List(Of DataItem)
            For Each item In data
                groups.Add(New DataItem With {.DisplayText = item.LPRGroupName, .ValueText = item.LPRGroupID})
            Next
            ' Sorted with the default string comparer. For example, groups "Visitors", "Fleet",
            ' "Staff" become "Fleet", "Staff", "Visitors".
            groups = groups.OrderBy(Function(x) x.DisplayText).ToList
            If FilterLicensePlateVM IsNot Nothing Then
                FilterLicensePlateVM.Groups = New ObservableCollection(Of DataItem)(groups)
                Me.Groups = New ObservableCollection(Of DataItem)(groups)
            End If
            ' A match is looked up by name because the old DataItem is not in the new list. If the
            ' group was renamed or removed, SelectedGroupFilter keeps the old object, and the edit
            ' form's SelectedGroup is not touched.
            If oldSelectedGroup IsNot Nothing Then
                Dim newData = FilterLicensePlateVM.Groups.FirstOrDefault(Function(x) x.DisplayText.Equals(oldSelectedGroup.DisplayText))
                If newData IsNot Nothing Then
                    SelectedGroupFilter = newData
                End If
            End If
        End If
        ' Forwards the raw collection even when it is Nothing, so listeners must handle that case.
        RaiseEvent EventLPRGroupChanged(data)
    End Sub

    ''' <summary>
    ''' Handler attached to every row's LicensePlateItemChecked. It keeps the header delete link
    ''' and, in multi-check mode, SelectedMode in step with the rows.
    ''' </summary>
    Public Sub LicensePlateItem_Checked(isChecked As Boolean)
        If Me.HeaderItems IsNot Nothing AndAlso Me.HeaderItems.Any Then
            If isChecked = True Then
                Me.HeaderItems(0).IsEnableLinkDelete = True
                ' Example with three rows: checking the last unchecked one makes all three
                ' checked, so the mode becomes SelectAll. If one row is still unchecked, the mode
                ' becomes Nothing, meaning mixed.
                If _IsNotSingleCheck = True Then
                    If Me.LicensePlateItems.Any(Function(x) x.IsChecked = False) Then
                        Me.SelectedMode = Nothing
                    Else
                        Me.SelectedMode = My.Resources.Resources.SelectAll
                    End If
                End If
            Else
                ' An uncheck can leave other rows checked, so the link is recomputed over all rows
                ' rather than set False.
                Me.HeaderItems(0).IsEnableLinkDelete = Me.LicensePlateItems.Any(Function(x) x.IsChecked)

                If _IsNotSingleCheck = True Then
                    If Me.LicensePlateItems.Any(Function(x) x.IsChecked = True) Then
                        Me.SelectedMode = Nothing
                    Else
                        Me.SelectedMode = My.Resources.Resources.DeselectAll
                    End If
                End If
            End If
        End If

        RaiseEvent LicensePlateItemChecked(isChecked)
    End Sub

    ''' <summary>
    ''' Any change to the supported camera items counts as an unsaved edit.
    ''' </summary>
    Public Sub SupportedCameraItemChanged()
        IsChangedData = True
    End Sub

    ''' <summary>
    ''' The token travels as the worker argument and is passed to each page task. RunWorkerAsync
    ''' failures are only logged.
    ''' </summary>
    Public Sub GetLicensePlateFromServer(token As CancellationToken)
        Try
            If Not _BackgroundWorkerSearch.IsBusy Then
                _BackgroundWorkerSearch.RunWorkerAsync(token)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the search filter sent both for a search and for an export. Text fields are trimmed
    ''' and blanks omitted, and the group is sent by display name.
    ''' </summary>
    Private Function GetLicensePlateRequest() As GetLicensePlateRequest
        Dim request As New GetLicensePlateRequest
        If Not String.IsNullOrWhiteSpace(Me.FilterLicensePlateVM.LicensePlateNumber) Then
            request.LicensePlateNumber = Me.FilterLicensePlateVM.LicensePlateNumber.Trim()
        End If
        ' Owner and country criteria are sent only when their columns are visible, so a hidden
        ' column cannot narrow the results.
        If Me.IsVisibleOwner Then
            If Not String.IsNullOrWhiteSpace(Me.FilterLicensePlateVM.OwnerFirstName) Then
                request.OwnerFirstName = Me.FilterLicensePlateVM.OwnerFirstName.Trim()
            End If
            If Not String.IsNullOrWhiteSpace(Me.FilterLicensePlateVM.OwnerLastName) Then
                request.OwnerLastName = Me.FilterLicensePlateVM.OwnerLastName.Trim()
            End If
        End If
        If Me.FilterLicensePlateVM.SearchWithExpireDate Then
            If Me.FilterLicensePlateVM.ExpireDate IsNot Nothing Then
                ' Converted to UTC before formatting with the en-US culture. For example, a local
                ' 14:30 in a UTC+2 zone is sent as 12:30 of the same day.
                request.ExpireDate = Me.FilterLicensePlateVM.ExpireDate.Value.ToUniversalTime.ToString("yyyy-MM-dd HH:mm", New CultureInfo("en-US"))
            End If
        End If
        ' The group filter is sent even when its column flags are off, because it does not depend
        ' on either visibility flag.
        If Me.SelectedGroupFilter IsNot Nothing Then
            request.GroupName = Me.SelectedGroupFilter.DisplayText
        End If
        If Me.IsVisibleCountry Then
            If Me.SelectedCountryFilter IsNot Nothing Then
                request.Country = SelectedCountryFilter.ValueText
            End If
            If Me.SelectedStateFilter IsNot Nothing Then
                request.IssuingEntity = Me.SelectedStateFilter.ValueText
            End If
        End If
        Return request
    End Function

    ''' <summary>
    ''' Runs on a worker thread. Values bound to UI state are changed through Dispatcher.Invoke, and
    ''' the server call and paging run off the UI thread.
    ''' </summary>
    Private Sub BackgroundWorkerSearch_DoWork(sender As Object, e As DoWorkEventArgs)
        ' Holds whatever token GetLicensePlateFromServer passed as the worker argument.
        Dim token As CancellationToken = e.Argument
        Try
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Me.IsLoaded = False
                                                      Me.LoadedCount = 0
                                                      Me.TotalCount = 0
                                                      Me.FilterButtonText = My.Resources.Resources.Cancel
                                                  End Sub)
            ' The list is emptied before the request so that rows from the previous search vanish
            ' while the new one loads.
            Me.LicensePlateItems = New ObservableCollection(Of LicensePlateItem)

            Dim result = RequestAPI.GetInstance.GetLicensePlateList(Me.GetLicensePlateRequest)
            If result IsNot Nothing AndAlso result.ResultBody IsNot Nothing AndAlso result.ResultBody.LicensePlateList IsNot Nothing Then
                Me.FillDataToList(result.ResultBody.LicensePlateList, token, e)
            End If
            ' The no-result message also appears when the request failed or returned no body,
            ' since all three cases leave the list empty.
            If Me.LicensePlateItems.Count = 0 Then
                Application.Current.Dispatcher.Invoke(Sub()
                                                          Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.TrySearchAgainMessage, My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, False),
                                                                                   False, True, 1)
                                                      End Sub)
            End If
            ' The completion handler does not read e.Result, so True and False lead to the same UI
            ' reset.
            e.Result = True
        Catch ex As Exception
            e.Result = False
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            ' Runs after success and failure alike: it forces a collection and calls the Utilities
            ' working-set helper.
            GC.Collect()
            GC.SuppressFinalize(Me)
            Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Sets TotalCount first, then converts server records to rows in pages of 100. Each page runs
    ''' on a task that the worker waits for, and each row is added on the UI thread.
    ''' </summary>
    Private Sub FillDataToList(licensePlates As List(Of LicensePlateDetailResponse), cancelToken As CancellationToken, e As DoWorkEventArgs)
        Try
            Dim licensePlateCount As Integer = licensePlates.Count
            Application.Current.Dispatcher.Invoke(Sub() Me.TotalCount = licensePlateCount)

            Dim numberOfRecordsPerPage As Integer = 100
            ' Example: 250 records give Ceiling(2.5) = 3, and 250 Mod 100 = 50 adds one more, so 4
            ' pages. Page 4 skips 300 and adds nothing. For 200 records the remainder is 0, so
            ' exactly 2 pages.
            Dim totalPage As Double = Math.Ceiling(licensePlateCount / numberOfRecordsPerPage)
            If licensePlateCount Mod numberOfRecordsPerPage > 0 Then
                totalPage += 1
            End If

            ' Replaces the list again, so the rows are always built into a fresh collection.
            Me.LicensePlateItems = New ObservableCollection(Of LicensePlateItem)
            For pageNumber As Double = 1 To totalPage
                Dim items = (From p In licensePlates
                             Skip (pageNumber - 1) * numberOfRecordsPerPage Take numberOfRecordsPerPage).ToList

                ' The token only stops a task that has not started yet. A cancelled token makes
                ' Wait throw an AggregateException, which the Catch logs, leaving the rows added
                ' so far and skipping the remaining pages.
                Task.Factory.StartNew(Sub()
                                          For Each item In items
                                              Dim tmpItem As New LicensePlateItem
                                              tmpItem.PlateListID = item.PlateListID
                                              tmpItem.LicensePlateNumber = item.LicensePlateNumber
                                              ' Owner and country values, including the photo, are
                                              ' copied only for visible columns. A hidden column
                                              ' leaves those fields empty in the row.
                                              If Me.IsVisibleCountry Then
                                                  tmpItem.Country = item.Country
                                                  tmpItem.IssuingEntity = item.IssuingEntity
                                              End If
                                              If Me.IsVisibleOwner Then
                                                  tmpItem.OwnerFirstName = item.OwnerFirstName
                                                  tmpItem.OwnerLastName = item.OwnerLastName
                                                  tmpItem.Image = item.Image
                                                  If Not String.IsNullOrEmpty(item.Image) Then
                                                      tmpItem.BitmapOwnerPhoto = BaseViewModel.Base64ToImage(item.Image)
                                                  End If
                                              End If
                                              tmpItem.GroupName = item.GroupName
                                              tmpItem.Remarks = item.Remarks

                                              Dim dtExpiredDate As DateTime
                                              ' The server text is parsed with the current
                                              ' culture, and ToLocalTime treats a zone-less result
                                              ' as UTC. The display uses the short date and time
                                              ' patterns, and ExpireDateValue keeps the DateTime
                                              ' for sorting.
                                              If Not String.IsNullOrEmpty(item.ExpireDate) AndAlso DateTime.TryParse(item.ExpireDate, dtExpiredDate) Then
                                                  dtExpiredDate = DateTime.Parse(item.ExpireDate).ToLocalTime()
                                                  tmpItem.ExpireDate = dtExpiredDate.ToShortDateString() & " " & dtExpiredDate.ToShortTimeString()
                                                  tmpItem.ExpireDateValue = dtExpiredDate
                                              End If

                                              ' Marks the row as having an expiry when the block
                                              ' above produced display text. An unparsable date
                                              ' leaves it without one.
                                              tmpItem.IsExpiredDateItem = tmpItem.ExpireDate IsNot Nothing
                                              tmpItem.DeleteType = item.DeleteType

                                              ' Rows are marshalled to the UI thread one at a
                                              ' time. The check handler is attached before the
                                              ' add, so the row's check events reach
                                              ' LicensePlateItem_Checked.
                                              Application.Current.Dispatcher.Invoke(Sub()
                                                                                        Me.LoadedCount += 1
                                                                                        AddHandler tmpItem.LicensePlateItemChecked, AddressOf Me.LicensePlateItem_Checked
                                                                                        Me.LicensePlateItems.Add(tmpItem)
                                                                                    End Sub)
                                          Next
                                      End Sub, cancelToken).Wait()

                GC.Collect()
                GC.SuppressFinalize(Me)
                Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
                ' Each page costs at least one second of sleep. For example, 1000 records make 10
                ' pages and take over 10 seconds to finish loading.
                Thread.Sleep(1000)
            Next
        Catch ex As Exception
            ' A failure while paging is only logged. The search worker still reports success, and
            ' the rows added before the failure stay in the list.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            GC.Collect()
            GC.SuppressFinalize(Me)
            Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
        End Try
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the synchronization context that was current at
    ''' RunWorkerAsync. It restores the grid and the button text whether the work succeeded, failed
    ''' or was cancelled.
    ''' </summary>
    Private Sub BackgroundWorkerSearch_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            Me.IsLoaded = True
            Me.FilterButtonText = My.Resources.Resources.Search

            GC.Collect()
            GC.SuppressFinalize(Me)
            Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' arguments holds a CancellationToken at 0, the DataGridColumn at 1 and the current rows at 2,
    ''' with an optional Boolean at 4 for the delete link. Sorting runs synchronously on the
    ''' caller's thread, and the worker only re-adds the rows.
    ''' </summary>
    Public Sub LicensePlateSortData(arguments As List(Of Object))
        Try
            Dim sortColumn As DataGridColumn = arguments(1)

            ' ToList takes a snapshot, so the rows are sorted into a new list and the source
            ' collection stays unchanged.
            Dim sortData As ObservableCollection(Of LicensePlateItem) = GetLicensePlateSortData(CType(arguments(1), DataGridColumn), CType(arguments(2), ObservableCollection(Of LicensePlateItem)).ToList)
            arguments(2) = New ObservableCollection(Of LicensePlateItem)(sortData)
            ' An empty result starts no worker, so the grid keeps showing what it had.
            If Not _BackgroundWorkerSortData.IsBusy AndAlso sortData IsNot Nothing AndAlso sortData.Any() Then
                _BackgroundWorkerSortData.RunWorkerAsync(arguments)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Re-adds the same row objects in their new order, paged like FillDataToList. TotalCount is
    ''' left alone because the set of rows does not change.
    ''' </summary>
    Private Sub BackgroundWorkerSort_InProgress(sender As Object, e As DoWorkEventArgs)
        Try
            Dim arguments As List(Of Object) = e.Argument
            Dim token As CancellationToken = arguments(0)
            Dim sortColumn As DataGridColumn = arguments(1)
            Dim sortData As ObservableCollection(Of LicensePlateItem) = arguments(2)

            ' Only LoadedCount is reset, so the counter climbs back up to the unchanged TotalCount
            ' as rows return.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Me.IsLoaded = False
                                                      Me.LoadedCount = 0
                                                      Me.FilterButtonText = My.Resources.Resources.Cancel
                                                  End Sub)
            ' Rows are removed from the grid and then re-added, and the check handler is attached
            ' again for each re-added row.
            Me.LicensePlateItems = New ObservableCollection(Of LicensePlateItem)
            If sortData IsNot Nothing AndAlso sortData.Any Then
                Dim numberOfRecordsPerPage As Integer = 100
                ' Same page arithmetic as FillDataToList. For example, 150 rows give Ceiling(1.5)
                ' = 2 plus 1 for the remainder 50, so 3 pages, the last one empty.
                Dim totalPage As Double = Math.Ceiling(sortData.Count / numberOfRecordsPerPage)
                If sortData.Count Mod numberOfRecordsPerPage > 0 Then
                    totalPage += 1
                End If
                For pageNumber As Double = 1 To totalPage
                    Dim items = (From p In sortData
                                 Skip (pageNumber - 1) * numberOfRecordsPerPage Take numberOfRecordsPerPage).ToList

                    Task.Factory.StartNew(Sub()
                                              For Each item In items
                                                  Application.Current.Dispatcher.Invoke(Sub()
                                                                                            Me.LoadedCount += 1
                                                                                            AddHandler item.LicensePlateItemChecked, AddressOf Me.LicensePlateItem_Checked
                                                                                            Me.LicensePlateItems.Add(item)
                                                                                        End Sub)
                                              Next
                                          End Sub, token).Wait()
                    GC.Collect()
                    GC.SuppressFinalize(Me)
                    Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
                    Thread.Sleep(1000)
                Next
            End If
            e.Result = True

            ' Index 4 is read only when the caller supplied it. Otherwise the link keeps its
            ' current state.
            If Me.HeaderItems IsNot Nothing AndAlso Me.HeaderItems.Any AndAlso arguments.Count > 4 Then
                Me.HeaderItems(0).IsEnableLinkDelete = CType(arguments(4), Boolean)
            End If
        Catch ex As Exception
            e.Result = False
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            GC.Collect()
            GC.SuppressFinalize(Me)
            Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Orders by the column's SortMemberPath. An unknown path keeps the incoming order. Strings use
    ''' the default comparer, and Nothing values sort first when ascending.
    ''' </summary>
    Private Function GetLicensePlateSortData(sortColumn As DataGridColumn, licensePlates As List(Of LicensePlateItem)) As ObservableCollection(Of LicensePlateItem)
        Try
            Select Case sortColumn.SortMemberPath
                Case "ExpireDate"
                    ' SortDirection is nullable. When it is Nothing, Equals returns False and the
                    ' descending branch runs.
                    If ListSortDirection.Ascending.Equals(sortColumn.SortDirection) Then
                        licensePlates = licensePlates.OrderBy(Function(x) x.ExpireDateValue).ToList
                    Else
                        licensePlates = licensePlates.OrderByDescending(Function(x) x.ExpireDateValue).ToList
                    End If
                Case "IssuingEntity"
                    If ListSortDirection.Ascending.Equals(sortColumn.SortDirection) Then
                        licensePlates = licensePlates.OrderBy(Function(x) x.IssuingEntity).ToList
                    Else
                        licensePlates = licensePlates.OrderByDescending(Function(x) x.IssuingEntity).ToList
                    End If
                Case "CountryName"
                    If ListSortDirection.Ascending.Equals(sortColumn.SortDirection) Then
                        licensePlates = licensePlates.OrderBy(Function(x) x.CountryName).ToList
                    Else
                        licensePlates = licensePlates.OrderByDescending(Function(x) x.CountryName).ToList
                    End If
                Case "GroupName"
                    If ListSortDirection.Ascending.Equals(sortColumn.SortDirection) Then
                        licensePlates = licensePlates.OrderBy(Function(x) x.GroupName).ToList
                    Else
                        licensePlates = licensePlates.OrderByDescending(Function(x) x.GroupName).ToList
                    End If
                Case "OwnerLastName"
                    If ListSortDirection.Ascending.Equals(sortColumn.SortDirection) Then
                        licensePlates = licensePlates.OrderBy(Function(x) x.OwnerLastName).ToList
                    Else
                        licensePlates = licensePlates.OrderByDescending(Function(x) x.OwnerLastName).ToList
                    End If
                Case "OwnerFirstName"
                    If ListSortDirection.Ascending.Equals(sortColumn.SortDirection) Then
                        licensePlates = licensePlates.OrderBy(Function(x) x.OwnerFirstName).ToList
                    Else
                        licensePlates = licensePlates.OrderByDescending(Function(x) x.OwnerFirstName).ToList
                    End If
                Case "LicensePlateNumber"
                    If ListSortDirection.Ascending.Equals(sortColumn.SortDirection) Then
                        licensePlates = licensePlates.OrderBy(Function(x) x.LicensePlateNumber).ToList
                    Else
                        licensePlates = licensePlates.OrderByDescending(Function(x) x.LicensePlateNumber).ToList
                    End If
            End Select
            ' Always a new collection, which LicensePlateSortData copies once more into
            ' arguments(2).
            Return New ObservableCollection(Of LicensePlateItem)(licensePlates)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Nothing signals a failed sort to the caller.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same reset as the search completion handler. It also runs after a sort that stopped early.
    ''' </summary>
    Private Sub BackgroundWorkerSort_WorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            Me.IsLoaded = True
            Me.FilterButtonText = My.Resources.Resources.Search

            GC.Collect()
            GC.SuppressFinalize(Me)
            Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one of two bodies. With a record it is a single plate for insert or update, and
    ''' without one it is a CSV import carrying only LicensePlateCSVFile. Any exception yields
    ''' Nothing, which callers treat as nothing to send.
    ''' </summary>
    Private Function CreateBodyContentRequest(Optional item As LicensePlateItem = Nothing) As SetLicensePlateRequest
        Dim request As SetLicensePlateRequest = Nothing
        Try
            If item IsNot Nothing Then
                request = New SetLicensePlateRequest
                ' Requires a non-Nothing plate number. SaveDataChanged validates that before
                ' calling.
                request.LicensePlateNumber = item.LicensePlateNumber.Trim()
                request.GroupName = item.GroupName
                request.Remarks = item.Remarks
                If Me.IsVisibleOwner Then
                    If Not String.IsNullOrEmpty(item.OwnerFirstName) Then
                        request.OwnerFirstName = item.OwnerFirstName.Trim()
                    End If
                    If Not String.IsNullOrEmpty(item.OwnerLastName) Then
                        request.OwnerLastName = item.OwnerLastName.Trim()
                    End If
                    request.Image = item.Image
                End If
                If Me.IsVisibleCountry Then
                    request.Country = item.Country
                    request.IssuingEntity = item.IssuingEntity
                End If
                ' The expiry is sent only when the record's expiry flag is on and a value exists.
                ' It is formatted as UTC "yyyy-MM-dd HH:mm" in the same way as the search filter.
                If item.IsExpiredDateItem Then
                    If item.ExpireDateValue IsNot Nothing Then
                        request.ExpireDate = item.ExpireDateValue.Value.ToUniversalTime().ToString("yyyy-MM-dd HH:mm", New CultureInfo("en-US"))
                    End If
                End If

                request.DeleteType = item.DeleteType
            Else
                ' Import mode. No record fields are set, so the server receives the CSV content
                ' field alone.
                request = New SetLicensePlateRequest
                request.LicensePlateCSVFile = Me.LicensePlateCSVFile
            End If
        Catch ex As Exception
            ' Returning Nothing makes both callers skip the server call and show no message.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            request = Nothing
        End Try

        Return request
    End Function

    ''' <summary>
    ''' Deletes the checked rows one by one and adds to the caller's counters, which are not reset
    ''' here. On cancellation it restores the check state of the rows not yet deleted before
    ''' returning.
    ''' </summary>
    Public Sub DeleteLicensePlates(ByRef intDeleteSuccess As Integer, ByRef intDeleteFailure As Integer, token As CancellationToken)
        If Me.LicensePlateItems IsNot Nothing AndAlso Me.LicensePlateItems.Any() Then
            Dim deletingLicensePlates = Me.LicensePlateItems.Where(Function(x) x.IsChecked = True).ToList
            Dim strSelectedMode = Me.SelectedMode
            If deletingLicensePlates IsNot Nothing Then
                Dim deletedLicensePlate As New List(Of LicensePlateItem)
                ' Cancellation is checked before each row, so the row in progress always
                ' completes.
                For Each item In deletingLicensePlates
                    If token.IsCancellationRequested Then
                        ' If the mode was SelectAll at the start, it is reapplied with
                        ' single-check mode off, so the setter re-checks every remaining row.
                        If My.Resources.Resources.SelectAll.Equals(strSelectedMode) Then
                            Me.IsNotSingleCheck = False
                            Me.SelectedMode = My.Resources.Resources.SelectAll
                            Exit Sub
                        Else
                            ' Otherwise only rows from the original selection that are still in
                            ' the list are re-checked, matched by PlateListID.
                            Dim luItems = Me.LicensePlateItems.Where(Function(x) deletingLicensePlates.Any(Function(c) c.PlateListID.Equals(x.PlateListID))).ToList
                            For Each luItem In luItems
                                luItem.IsChecked = True
                            Next
                            Exit Sub
                        End If
                    End If
                    ' Rows without a PlateListID are skipped and counted in neither total.
                    If Not String.IsNullOrEmpty(item.PlateListID) Then
                        Dim result = RequestAPI.GetInstance.DeleteLicensePlateList(item.PlateListID)
                        ' Success means Status is exactly the text "true", case-sensitive.
                        ' Anything else, including a Nothing response, counts as a failure and
                        ' keeps the row.
                        If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
                            intDeleteSuccess += 1
                            deletedLicensePlate.Add(item)
                            Application.Current.Dispatcher.Invoke(Sub()
                                                                      Me.TotalCount -= 1
                                                                      Me.LoadedCount -= 1
                                                                      Dim lockObj As Object = New Object
                                                                      BindingOperations.EnableCollectionSynchronization(Me.LicensePlateItems, lockObj)
                                                                      Me.LicensePlateItems.Remove(item)
                                                                  End Sub)
                        Else
                            intDeleteFailure += 1
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates, normalizes and saves the selected record. The first failed check shows a message
    ''' and returns False. It also returns True when nothing is selected, when no request could be
    ''' built, or after a logged exception.
    ''' </summary>
    Public Function SaveDataChanged() As Boolean
        Try
            If Me.LicensePlateItemSelected IsNot Nothing Then
                'Validate Data
                If Me.LicensePlateItemSelected.LicensePlateNumber Is Nothing OrElse String.IsNullOrEmpty(Me.LicensePlateItemSelected.LicensePlateNumber.Trim) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.LicensePlateNumberBlankMessage, My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                ElseIf Me.LicensePlateItemSelected.LicensePlateNumber.Length > 32 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.LicensePlateNumberExceedMessage, My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                ElseIf Me.LicensePlateItemSelected.OwnerFirstName IsNot Nothing AndAlso Me.LicensePlateItemSelected.OwnerFirstName.Length > 512 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.Resources.OwnerNameExceedMessage, My.Resources.Resources.OwnerFirstName), My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                ElseIf Me.LicensePlateItemSelected.OwnerLastName IsNot Nothing AndAlso Me.LicensePlateItemSelected.OwnerLastName.Length > 512 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.Resources.OwnerNameExceedMessage, My.Resources.Resources.OwnerLastName), My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                ElseIf Me.LicensePlateItemSelected.Remarks IsNot Nothing AndAlso Me.LicensePlateItemSelected.Remarks.Length > 250 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistRemarkExceedMessage, My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                End If

                ' IsDisableMatching picks the delete mode that is sent with the record:
                ' "stop-matching" when set, "physical" otherwise.
                If Me.LicensePlateItemSelected.IsDisableMatching Then
                    Me.LicensePlateItemSelected.DeleteType = "stop-matching"
                Else
                    Me.LicensePlateItemSelected.DeleteType = "physical"
                End If

                ' With the expiry switched off, both fields are cleared, so
                ' CreateBodyContentRequest sends no expiry.
                If Not Me.LicensePlateItemSelected.IsExpiredDateItem Then
                    Me.LicensePlateItemSelected.ExpireDate = Nothing
                    Me.LicensePlateItemSelected.ExpireDateValue = Nothing
                End If

                ' A Nothing preview leaves the record's existing photo and Image unchanged.
                If Me.PreviewImage IsNot Nothing Then
                    Me.LicensePlateItemSelected.BitmapOwnerPhoto = Me.PreviewImage
                    Me.LicensePlateItemSelected.Image = Me.Base64Image
                End If

                ' Trimming happens after validation and before the request is built, so the server
                ' and the grid get the same trimmed values.
                Me.LicensePlateItemSelected.LicensePlateNumber = Me.LicensePlateItemSelected.LicensePlateNumber.Trim()
                If Not String.IsNullOrEmpty(Me.LicensePlateItemSelected.OwnerFirstName) Then
                    Me.LicensePlateItemSelected.OwnerFirstName = Me.LicensePlateItemSelected.OwnerFirstName.Trim()
                End If
                If Not String.IsNullOrEmpty(Me.LicensePlateItemSelected.OwnerLastName) Then
                    Me.LicensePlateItemSelected.OwnerLastName = Me.LicensePlateItemSelected.OwnerLastName.Trim()
                End If

                If Not String.IsNullOrEmpty(Me.LicensePlateItemSelected.Remarks) Then
                    Me.LicensePlateItemSelected.Remarks = Me.LicensePlateItemSelected.Remarks.Trim()
                End If

                Dim request As SetLicensePlateRequest = CreateBodyContentRequest(Me.LicensePlateItemSelected)
                If request IsNot Nothing Then
                    ' NEW_RECORD inserts through SetLicensePlateList. Any other status updates the
                    ' record by its PlateListID.
                    If Me.LicensePlateItemSelected.ModifiedTextType = EditStatus.NEW_RECORD Then
                        Dim result As LicensePlateResultResponse
                        result = RequestAPI.GetInstance().SetLicensePlateList(request)
                        If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
                            Me.LicensePlateItemSelected.ModifiedTextType = EditStatus.NONE
                            Me.LicensePlateItemSelected.IsEdited = False
                            ' Storing the server's ID means later edits to this record take the
                            ' update path.
                            Me.LicensePlateItemSelected.PlateListID = result.ResultBody.PlateListID
                            Application.Current.Dispatcher.Invoke(Sub()
                                                                      Me.LicensePlateItems.Add(Me.LicensePlateItemSelected)
                                                                      AddHandler Me.LicensePlateItemSelected.LicensePlateItemChecked, AddressOf Me.LicensePlateItem_Checked
                                                                  End Sub)
                            ' The counters change here on the calling thread, not inside the
                            ' dispatcher call used for the list.
                            Me.TotalCount += 1
                            Me.LoadedCount += 1
                            Me.IsChangedData = False

                            Me.ResetExpireDateValue(request.ExpireDate)
                            Me.DisplayMessageAfterSave(String.Format(My.Resources.Resources.AddItemsSuccessMessage, 1))
                        Else
                            Me.DisplayMessageAfterSave(String.Format(My.Resources.Resources.AddItemsFailureMessage, 1))
                            Return False
                        End If
                    Else
                        ' An update leaves the row where it is and the counts unchanged.
                        Dim updateResult As BaseResponse
                        updateResult = RequestAPI.GetInstance().UpdateLicensePlateList(request, Me.LicensePlateItemSelected.PlateListID)
                        If updateResult IsNot Nothing AndAlso updateResult.StatusBody IsNot Nothing AndAlso "true".Equals(updateResult.StatusBody.Status) Then
                            Me.LicensePlateItemSelected.ModifiedTextType = EditStatus.NONE
                            Me.LicensePlateItemSelected.IsEdited = False
                            Me.IsChangedData = False

                            Me.ResetExpireDateValue(request.ExpireDate)
                            Me.DisplayMessageAfterSave(String.Format(My.Resources.Resources.UpdateItemsSuccessMessage, 1))
                        Else
                            Me.DisplayMessageAfterSave(String.Format(My.Resources.Resources.UpdateItemsFailureMessage, 1))
                            Return False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        ' Also reached after a caught exception, so True does not guarantee the server accepted
        ' the save.
        Return True
    End Function

    ''' <summary>
    ''' The string is the UTC "yyyy-MM-dd HH:mm" text built for the request. It is parsed with
    ''' the invariant culture and gives an Unspecified DateTime, which ToLocalTime treats as UTC
    ''' and converts back to local time. The display format comes from
    ''' LPRWatchlistViewModel.GetDefaultDateFormat, not the short date and time format used when loading.
    ''' </summary>
    Private Sub ResetExpireDateValue(expireDate As String)
        Dim strDefaultFormat = LPRWatchlistViewModel.GetDefaultDateFormat()
        Dim dtExpireDate As DateTime
        ' When no expiry was sent the request text is Nothing, so the record keeps the Nothing
        ' values SaveDataChanged gave it.
        If Not String.IsNullOrEmpty(expireDate) AndAlso DateTime.TryParse(expireDate, CultureInfo.InvariantCulture, DateTimeStyles.None, dtExpireDate) Then
            dtExpireDate = dtExpireDate.ToLocalTime()
            Me.LicensePlateItemSelected.ExpireDate = dtExpireDate.ToString(strDefaultFormat, CultureInfo.InvariantCulture)
            Me.LicensePlateItemSelected.ExpireDateValue = dtExpireDate
        End If
    End Sub

    ''' <summary>
    ''' Sends the CSV import body and reports the outcome through the dispatcher, so it can be
    ''' called from a worker thread. When the request is Nothing, nothing is sent and no message
    ''' appears.
    ''' </summary>
    Public Sub ImportLicensePlateListFromCSV()
        Dim request As SetLicensePlateRequest = CreateBodyContentRequest()
        If request IsNot Nothing Then
            Dim result As BaseResponse
            result = RequestAPI.GetInstance().SetLicensePlateList(request)
            If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
                If Me.LicensePlateItemSelected IsNot Nothing Then
                    Me.LicensePlateItemSelected.ModifiedTextType = EditStatus.NONE
                    Me.LicensePlateItemSelected.IsEdited = False

                    Me.IsChangedData = False
                End If
                ' A successful import does not reload the list. The rows on screen change only
                ' after the next search.
                Application.Current.Dispatcher.Invoke(Sub() Me.DisplayMessageAfterSave(My.Resources.Resources.FileImportSuccessful))
            Else
                Application.Current.Dispatcher.Invoke(Sub() Me.DisplayMessageAfterSave(My.Resources.Resources.FileImportFailed))
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty or Nothing message shows nothing.
    ''' </summary>
    Public Sub DisplayMessageAfterSave(strMessage As String)
        If Not String.IsNullOrEmpty(strMessage) Then
            Utilities.ShowMessageBox(New MessageBoxUI(strMessage, My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.ReopenEventMonitorMessage, False), False, True, 1)
        End If
    End Sub

    ''' <summary>
    ''' Disposes and releases the child view models this class holds. Dispose calls it last, after
    ''' the filter properties that use FilterLicensePlateVM have been cleared.
    ''' </summary>
    Private Sub ReleaseMemoryObject()
        If Me.CameraLPRWatchlistModel IsNot Nothing Then
            Me.CameraLPRWatchlistModel.Dispose()
            Me.CameraLPRWatchlistModel = Nothing
        End If
        If FilterLicensePlateVM IsNot Nothing Then
            FilterLicensePlateVM.Dispose()
            FilterLicensePlateVM = Nothing
        End If
        If GroupViewModel IsNot Nothing Then
            GroupViewModel.Dispose()
            GroupViewModel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds both group lists from GroupViewModel in its own order, which is not sorted like
    ''' LPRGroups_DataChanged. It then reselects the edited record's group by name.
    ''' </summary>
    Public Sub GetGroupData()
        Dim displayText As String = String.Empty
        Me.FilterLicensePlateVM.Groups.Clear()
        If LicensePlateItemSelected IsNot Nothing Then
            ' Read before the lists are cleared, so the lookup below uses the group name the
            ' record had on entry.
            displayText = LicensePlateItemSelected.GroupName
        End If
        Me.Groups.Clear()
        If GroupViewModel IsNot Nothing Then
            If GroupViewModel.LPRGroupItems IsNot Nothing AndAlso GroupViewModel.LPRGroupItems.Any Then
                For Each item In GroupViewModel.LPRGroupItems
                    Me.FilterLicensePlateVM.Groups.Add(New DataItem With {.ValueText = item.LPRGroupID, .DisplayText = item.LPRGroupName})
                    Me.Groups.Add(New DataItem With {.ValueText = item.LPRGroupID, .DisplayText = item.LPRGroupName})
                Next
            End If
            If Not String.IsNullOrEmpty(displayText) Then
                SelectedGroup = Me.Groups.Where(Function(x) x.DisplayText.Equals(displayText)).FirstOrDefault
            End If
            ' AddHandler runs on every call, so each call adds one more subscription to
            ' LPRGroupsChanged.
            AddHandler GroupViewModel.LPRGroupsChanged, AddressOf LPRGroups_DataChanged
        End If
    End Sub

    ''' <summary>
    ''' Undoes an edit by putting the LicensePlateItemOld snapshot back at the edited row's index
    ''' and selecting it. A record that is not in the list, such as an unsaved new one, is left as
    ''' is.
    ''' </summary>
    Public Sub CancelDataChanged()
        Try
            If Me.LicensePlateItemSelected IsNot Nothing AndAlso Me.LicensePlateItems IsNot Nothing Then
                Dim index As Integer = Me.LicensePlateItems.IndexOf(Me.LicensePlateItemSelected)
                If index >= 0 Then
                    ' The snapshot must be set before editing starts. Otherwise Nothing is placed
                    ' into the list.
                    Me.LicensePlateItems(index) = Me.LicensePlateItemOld
                    Me.LicensePlateItemSelected = Me.LicensePlateItemOld
                    ' The snapshot gets its own check handler, so its check changes keep updating
                    ' the header.
                    AddHandler Me.LicensePlateItems(index).LicensePlateItemChecked, AddressOf Me.LicensePlateItem_Checked
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' Context menu of the results grid: parameter "3" exports the plate list as CSV, "0" as PDF.
    ''' </summary>
    Public ReadOnly Property ExportResultLPRCMD As ICommand = New RelayCommand(AddressOf ExportLicensePlates)
    ''' <summary>
    ''' Context menu of the header grid: reads the plate list from the server again.
    ''' </summary>
    Public ReadOnly Property ReloadFacesCMD As ICommand = New RelayCommand(Sub(parameter) GetLicensePlateFromServer(New CancellationTokenSource().Token))
    ''' <summary>
    ''' Context menu of the header grid: empties the list on screen (nothing is deleted).
    ''' </summary>
    Public ReadOnly Property ClearFacesHeaderCMD As ICommand = New RelayCommand(AddressOf ClearLicensePlateItems)

    ''' <summary>
    ''' Asks where to save, then writes the server's plate list for the current filter.
    ''' </summary>
    Private Sub ExportLicensePlates(parameter As Object)
        Try
            ' Any parameter other than "3", including Nothing, produces a PDF.
            Dim isCSV As Boolean = "3".Equals(CStr(parameter))
            Using saveFileDialog As New System.Windows.Forms.SaveFileDialog() With {.Title = My.Resources.Resources.SaveFileDialogTitle, .RestoreDirectory = True,
                                                                                    .Filter = If(isCSV, "CSV File (.csv)|*.csv", "PDF File (.pdf)|*.pdf")}
                ' Cancelling the dialog returns before any server request is made.
                If saveFileDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                    Return
                End If
                Dim isSuccess As Boolean
                If isCSV Then
                    ' The export queries the server with GetLicensePlateRequest, so it follows the
                    ' filter fields rather than the rows on screen. Only the PDF receives the
                    ' column visibility flags.
                    isSuccess = LicensePlateExport.ExportCSV(Me.GetLicensePlateRequest(), saveFileDialog.FileName)
                Else
                    isSuccess = LicensePlateExport.ExportPDF(Me.GetLicensePlateRequest(), saveFileDialog.FileName, Me.IsVisibleOwner, Me.IsVisibleCountry)
                End If
                ' The last argument is True only on failure.
                Utilities.ShowMessageBox(New MessageBoxUI(If(isSuccess, My.Resources.Resources.DisplayTextSaveSuccess, My.Resources.Resources.DisplayTextSaveFailure), My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, Not isSuccess), False, True, 1)
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is sent to the server. The next search or reload repopulates the list.
    ''' </summary>
    Private Sub ClearLicensePlateItems(parameter As Object)
        Me.LicensePlateItems = New ObservableCollection(Of LicensePlateItem)
        ' Both counters go to 0 and the delete link is turned off, since no rows remain to check.
        Me.TotalCount = 0
        Me.LoadedCount = 0
        If Me.HeaderItems IsNot Nothing AndAlso Me.HeaderItems.Any Then
            Me.HeaderItems(0).IsEnableLinkDelete = False
        End If
    End Sub

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Clears bound properties through their setters, so PropertyChanged fires for each, and then
    ''' releases child view models. SelectedCountryFilter must be cleared while FilterLicensePlateVM
    ''' still exists, because its setter writes FilterLicensePlateVM.States.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If (disposing) Then
                If Me.LicensePlateItems IsNot Nothing Then
                    Me.LicensePlateItems = Nothing
                End If

                If LicensePlateItemSelected IsNot Nothing Then
                    LicensePlateItemSelected = Nothing
                End If

                ' LicensePlateItems is already Nothing at this point, so the SelectedMode setter
                ' changes no rows.
                Me.SelectedMode = Nothing
                SelectedGroupFilter = Nothing
                SelectedCountryFilter = Nothing
                SelectedStateFilter = Nothing
                FilterButtonText = Nothing
                HeaderItems = Nothing
                PreviewImage = Nothing
                CurrentSortColumn = Nothing
                ReleaseMemoryObject()
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
