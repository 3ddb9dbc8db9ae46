' A view model for searching LPR events by filter. It loads plate groups from the plugin data
' store and takes a group choice, an owner name and a plate text. ApplyLPRFilterData narrows the
' data store's plates by these criteria and turns the matches into FilterDataItem chips in
' LPRFilterData, merging into existing chips rather than duplicating them. DisplayLPRFilterData
' then recomputes IsDisplayFilterData and raises OnHandleFilterControlChanged when the chip count
' differs from the SelectedFilterItemCount snapshot, so callers that change the list take that
' snapshot first. Presets save and restore the chips, and GetPlateIds flattens them into plate ids
' for the search.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports Elvivex.LIB
Imports ElviVex.PluginSDK
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.FaceMatching.Controls

Public Class LPREventSearchViewModel
  Implements INotifyPropertyChanged
  Implements IDisposable

  Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Public Sub OnPropertyChanged(propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

  Public Event OnHandleFilterControlChanged()
  Public Event OnHandleRefreshBorderBrush(systemType As SystemType)
  ''' <summary>
  ''' Count of LPRFilterData captured before a change; DisplayLPRFilterData compares the current
  ''' count against it to decide whether the filter control must be rebuilt.
  ''' </summary>
  Public Property SelectedFilterItemCount As Integer = 0

#Region "LPR Properties"

  Public Property LPRGroups As ObservableCollection(Of LPRPlateGroup)
    Get
      Return _LPRGroups
    End Get
    Set(value As ObservableCollection(Of LPRPlateGroup))
      _LPRGroups = value
      OnPropertyChanged("LPRGroups")
    End Set
  End Property
  Private _LPRGroups As ObservableCollection(Of LPRPlateGroup)

  Public Property LPRGroupSelected As LPRPlateGroup
    Get
      Return _LPRGroupSelected
    End Get
    Set(value As LPRPlateGroup)
      _LPRGroupSelected = value
      OnPropertyChanged("LPRGroupSelected")
    End Set
  End Property
  Private _LPRGroupSelected As LPRPlateGroup

  Public Property OwnerNameInput As String
    Get
      Return _OwnerNameInput
    End Get
    Set(value As String)
      _OwnerNameInput = value
      OnPropertyChanged("OwnerNameInput")
    End Set
  End Property
  Private _OwnerNameInput As String

  Public Property LicensePlateInput As String
    Get
      Return _LicensePlateInput
    End Get
    Set(value As String)
      _LicensePlateInput = value
      OnPropertyChanged("LicensePlateInput")
    End Set
  End Property
  Private _LicensePlateInput As String

  Public Property IsOnFilter As Boolean
    Get
      Return _IsOnFilter
    End Get
    Set(value As Boolean)
      ' Events fire only on a real change, so setting True while already True raises neither
      ' PropertyChanged nor OnHandleFilterControlChanged.
      If Not Object.Equals(_IsOnFilter, value) Then
        _IsOnFilter = value
        OnPropertyChanged("IsOnFilter")

        RaiseEvent OnHandleFilterControlChanged()
      End If
    End Set
  End Property
  Private _IsOnFilter As Boolean = False
  Public Property FilterBorderThickness As FilterBorderThicknessStyle
    Get
      Return _FilterBorderThickness
    End Get
    Set(value As FilterBorderThicknessStyle)
      _FilterBorderThickness = value
      OnPropertyChanged("FilterBorderThickness")
    End Set
  End Property
  Private _FilterBorderThickness As FilterBorderThicknessStyle = FilterBorderThicknessStyle.Bottom

  Public Property IsDisplayFilterData As Boolean
    Get
      Return _IsDisplayFilterData
    End Get
    Set(value As Boolean)
      If Not Object.Equals(_IsDisplayFilterData, value) Then
        _IsDisplayFilterData = value
        OnPropertyChanged("IsDisplayFilterData")
      End If
      ' Raised on every set, even when the value is unchanged, so each DisplayLPRFilterData call
      ' refreshes the LPR border brush.
      RaiseEvent OnHandleRefreshBorderBrush(SystemType.LPR)
    End Set
  End Property
  Private _IsDisplayFilterData As Boolean

  Public Property LPRFilterData As ObservableCollection(Of FilterDataItem)
    Get
      Return _LPRFilterData
    End Get
    Set(ByVal value As ObservableCollection(Of FilterDataItem))
      _LPRFilterData = value
      OnPropertyChanged("LPRFilterData")
    End Set
  End Property
  Private _LPRFilterData As ObservableCollection(Of FilterDataItem)

#End Region
  Public Sub New()

    ' The field has no initializer, so the filter list always starts empty here; later methods
    ' still check for Nothing because the public setter can assign Nothing.
    If _LPRFilterData Is Nothing Then
      _LPRFilterData = New ObservableCollection(Of FilterDataItem)()
    End If
  End Sub

  Public Sub SetGroups()
    Dim Groups As List(Of LPRPlateGroup) = ClientPlugin.GetDataStore().GetLPRPlateGroups(0)
    ' Keeps the first group for each Id, so ids 1, 1, 2 give two entries. It assigns the backing
    ' field, so no LPRGroups change notification is raised.
    _LPRGroups = New ObservableCollection(Of LPRPlateGroup)((From item In Groups).GroupBy(Function(s) s.Id).Select(Function(group) group.First()))
  End Sub

#Region "Filter"

  Public Sub CheckLPREventFilterStatus()
    ' Turns the filter on, raising OnHandleFilterControlChanged only if it was off, then empties
    ' the input fields for a new search.
    If Not IsOnFilter Then IsOnFilter = True

    ClearLPRFilterData()
  End Sub

  Public Sub ClearLPRFilterData()
    ' Cleared through the properties rather than the fields so bound input controls see the
    ' change.
    LPRGroupSelected = Nothing
    OwnerNameInput = String.Empty
    LicensePlateInput = String.Empty
  End Sub

  ''' <summary>
  ''' Criteria combine in a fixed order: the group picks the first set, the owner name narrows it
  ''' and the plate text narrows it further. lprSearchType ends as the last non-empty criterion and
  ''' decides the chip kind, so group "Staff" plus plate "ABC123" gives per-plate chips. It returns
  ''' False after a message when there are no plates or no match.
  ''' </summary>
  Public Function ApplyLPRFilterData() As Boolean
    Dim dataStore = ElviVex.PluginSDK.ClientPlugin.GetDataStore()
    Dim licensePlates = dataStore.GetLPRPlates(0)
    Dim selectedPlates As New List(Of LPRPlate)

    If Not licensePlates Is Nothing AndAlso licensePlates.Count > 0 Then
      Dim lprSearchType As LPRSearchType = LPRSearchType.None
      If LPRGroupSelected IsNot Nothing Then
        lprSearchType = LPRSearchType.GroupName
        ' A plate is added once for each of its group entries whose name equals the selected
        ' group's name, compared exactly and case-sensitively.
        For Each plate In licensePlates
          For Each plateGroupName In plate.PlateGroups
            If plateGroupName.PlateGroupName.Equals(LPRGroupSelected.PlateGroupName) Then selectedPlates.Add(plate)
          Next
        Next
      End If

      ' Owner match is trimmed and case-insensitive against the first name, the last name or
      ' "First Last", so " john smith " matches John Smith.
      If Not String.IsNullOrWhiteSpace(OwnerNameInput) Then
        If lprSearchType = LPRSearchType.None Then
          selectedPlates = (From plate In licensePlates Where plate.FirstName.Trim().ToLower().Equals(OwnerNameInput.Trim().ToLower()) OrElse plate.LastName.Trim().ToLower().Equals(OwnerNameInput.Trim().ToLower()) OrElse $"{plate.FirstName} {plate.LastName}".Trim().ToLower().Equals(OwnerNameInput.Trim().ToLower())).ToList()
        Else
          selectedPlates = (From plate In selectedPlates Where plate.FirstName.Trim().ToLower().Equals(OwnerNameInput.Trim().ToLower()) OrElse plate.LastName.Trim().ToLower().Equals(OwnerNameInput.Trim().ToLower()) OrElse $"{plate.FirstName} {plate.LastName}".Trim().ToLower().Equals(OwnerNameInput.Trim().ToLower())).ToList()
        End If

        lprSearchType = LPRSearchType.OwnerName
      End If

      If Not String.IsNullOrWhiteSpace(LicensePlateInput) Then
        If lprSearchType = LPRSearchType.None Then
          selectedPlates = (From plate In licensePlates Where plate.LicensePlate.Trim().ToLower().Equals(LicensePlateInput.Trim().ToLower())).ToList()
        Else
          selectedPlates = (From plate In selectedPlates Where plate.LicensePlate.Trim().ToLower().Equals(LicensePlateInput.Trim().ToLower())).ToList()
        End If

        lprSearchType = LPRSearchType.LicensePlate
      End If

      ' Also reached when a group is selected but has no members, because the later filters then
      ' narrow an empty list.
      If selectedPlates.Count < 1 Then
        Dim msg = New MessageBoxUI(My.Resources.TrySearchAgainMessage, String.Empty, MessageLayoutType.OKLayout, String.Empty, True, My.Resources.NoSearchResults)
        msg.ShowDialog()
        Return False
      Else
        CreateFilterLPRDataSelect(selectedPlates, lprSearchType)
      End If
    Else
      ' No license plates available
      Dim msg = New MessageBoxUI(My.Resources.TrySearchAgainMessage, String.Empty, MessageLayoutType.OKLayout, String.Empty, True, My.Resources.NoSearchResults)
      msg.ShowDialog()
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' The count snapshot comes before any change so DisplayLPRFilterData can tell whether a chip was
  ''' added. Group and owner searches make one chip named after the criterion that holds all plates
  ''' and has an empty ValueText. Plate searches make one chip per plate, with ValueText and PlateId
  ''' set.
  ''' </summary>
  Private Sub CreateFilterLPRDataSelect(plateList As List(Of LPRPlate), searchType As LPRSearchType)
    SelectedFilterItemCount = Me.LPRFilterData.Count
    Dim itemFilter As FilterDataItem = Nothing
    Select Case searchType
      Case LPRSearchType.GroupName
        Dim name = LPRGroupSelected.PlateGroupName
        If Not CheckDuplicaLPRFilterDataItem(name, plateList) Then 'search plate by name
          itemFilter = GetLPRFilterDataItem(name, plateList)
          If Not itemFilter Is Nothing Then Me.LPRFilterData.Add(itemFilter)
        End If


      Case LPRSearchType.OwnerName
        Dim name = OwnerNameInput
        If Not CheckDuplicaLPRFilterDataItem(name, plateList) Then 'search plate by name
          itemFilter = GetLPRFilterDataItem(name, plateList)
          If Not itemFilter Is Nothing Then Me.LPRFilterData.Add(itemFilter)
        End If

      Case LPRSearchType.LicensePlate
        For Each item In plateList
          ' Skips a plate whose text already appears as a chip's DisplayText (trimmed,
          ' case-insensitive), so repeating a plate search adds nothing.
          If Not Me.LPRFilterData.Where(Function(a) a.DisplayText.ToString().Trim().ToLower().Equals(item.LicensePlate.ToString().Trim().ToLower())).Any() Then
            itemFilter = New FilterDataItem
            itemFilter.DisplayText = item.LicensePlate
            itemFilter.Selected = True
            itemFilter.ValueText = item.LicensePlate
            itemFilter.PlateId = item.Id
            If Not itemFilter Is Nothing Then Me.LPRFilterData.Add(itemFilter)
          End If
        Next
    End Select

    DisplayLPRFilterData()
  End Sub

  ''' <summary>
  ''' Builds a name chip whose PlateList and PlateIDList stay parallel: each plate text added is
  ''' paired with its id at the same index, and a repeated plate text (case-insensitive) is added
  ''' only once.
  ''' </summary>
  Private Function GetLPRFilterDataItem(name As String, plateList As List(Of LPRPlate)) As FilterDataItem
    Dim item As New FilterDataItem
    With item
      .DisplayText = name
      .Selected = True
      .ValueText = String.Empty
      For Each plate In plateList
        If (From a In .PlateList Where a.Trim().ToLower().Equals(plate.LicensePlate.ToLower())).Any() = False Then
          .PlateList.Add(plate.LicensePlate)
          .PlateIDList.Add(plate.Id)
        End If
      Next
    End With
    Return item
  End Function

  ''' <summary>
  ''' Returns True when a chip with the same display text exists, and in that case merges the new
  ''' plates into it in place. For example, an existing "Staff" chip holding ABC that receives ABC
  ''' and XYZ gains only XYZ, and the caller creates no new chip.
  ''' </summary>
  Private Function CheckDuplicaLPRFilterDataItem(name As String, plateList As List(Of LPRPlate)) As Boolean
    Dim isDuplicafilterDataItem As Boolean = False
    If Me.LPRFilterData IsNot Nothing Then
      Dim filterDataItem = Me.LPRFilterData.FirstOrDefault(Function(a) a.DisplayText.Trim().ToLower().Equals(name.Trim().ToLower()))
      If Not filterDataItem Is Nothing Then
        isDuplicafilterDataItem = True
        For Each plate In plateList
          If (From a In filterDataItem.PlateList Where a.Trim().ToLower().Equals(plate.LicensePlate.Trim().ToLower())).Any() = False Then
            filterDataItem.PlateList.Add(plate.LicensePlate)
            filterDataItem.PlateIDList.Add(plate.Id)
          End If
        Next
      End If
    End If
    Return isDuplicafilterDataItem
  End Function

  ''' <summary>
  ''' The snapshot is taken before removal. The item is removed only if the loop finds an entry with
  ''' the same non-empty ValueText, or one with equal PlateIDList and PlateList sizes.
  ''' </summary>
  Public Sub CloseLPRDataFilter(item As FilterDataItem)
    SelectedFilterItemCount = Me.LPRFilterData.Count
    If Not Me.LPRFilterData Is Nothing Then
      Dim isRemoveFilterDataItem As Boolean = False
      For Each filterData In Me.LPRFilterData
        ' Only per-plate chips carry a ValueText, so this branch matches plate chips by plate
        ' text.
        If Not String.IsNullOrEmpty(filterData.ValueText) AndAlso filterData.ValueText.Equals(item.ValueText) Then
          isRemoveFilterDataItem = True
          Exit For
        ElseIf filterData.PlateIDList.Count = item.PlateIDList.Count AndAlso filterData.PlateList.Count = item.PlateList.Count Then
          isRemoveFilterDataItem = True
          Exit For
        End If
      Next
      If isRemoveFilterDataItem Then
        Me.LPRFilterData.Remove(item)
      End If
    End If
    DisplayLPRFilterData()
  End Sub

  ''' <summary>
  ''' Empties the inputs and all chips and turns the filter off. Because the snapshot holds the old
  ''' count, any removed chips make DisplayLPRFilterData raise the control-changed event.
  ''' </summary>
  Public Sub ResetValueToDefault()
    ClearLPRFilterData()
    SelectedFilterItemCount = Me.LPRFilterData.Count
    If Not Me.LPRFilterData Is Nothing Then
      Me.LPRFilterData.Clear()
    End If
    IsOnFilter = False
    DisplayLPRFilterData()
  End Sub

  ''' <summary>
  ''' Preset items are replaced only when chips exist; with an empty filter, the preset's existing
  ''' items are left as they are. Plate chips store PlateID, and name chips store their plate text
  ''' and id lists.
  ''' </summary>
  Public Sub AddNewPresetLPRSearch(ByRef userPresetData As UserPresetData)
    If Not Me.LPRFilterData Is Nothing AndAlso Me.LPRFilterData.Count > 0 Then
      userPresetData.LPRPreset.LPRItems.Clear()
      For Each item In Me.LPRFilterData
        Dim lprItem As New LPRItem
        With lprItem
          .DisplayText = item.DisplayText
          If Not String.IsNullOrEmpty(item.ValueText) Then
            .PlateID = item.PlateId
          Else
            .LicensePlateList = item.PlateList
            .PlateIDList = item.PlateIDList
          End If
        End With
        userPresetData.LPRPreset.LPRItems.Add(lprItem)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Rebuilds the chips from a preset: items with a PlateID become plate chips whose ValueText is
  ''' the display text, and the others become name chips. SelectedFilterItemCount is not refreshed
  ''' here, so the change event depends on the last snapshot taken elsewhere.
  ''' </summary>
  Public Sub RestorePresetLPRSearch(LPRItemPreset As LPRItemPreset)
    If Me.LPRFilterData Is Nothing Then Me.LPRFilterData = New ObservableCollection(Of FilterDataItem)
    Me.LPRFilterData.Clear()
    If Not LPRItemPreset Is Nothing AndAlso Not LPRItemPreset.LPRItems Is Nothing Then
      For Each item In LPRItemPreset.LPRItems
        Dim filterDataItem As New FilterDataItem
        With filterDataItem
          .DisplayText = item.DisplayText
          If Not String.IsNullOrEmpty(item.PlateID) Then
            .ValueText = item.DisplayText
            .PlateId = item.PlateID
          Else
            .ValueText = String.Empty
            .PlateIDList = item.PlateIDList
            .PlateList = item.LicensePlateList
          End If
          .Selected = True
        End With
        Me.LPRFilterData.Add(filterDataItem)
      Next
    End If
    DisplayLPRFilterData()
  End Sub

  Private Sub DisplayLPRFilterData()
    ' True when any chip is Selected. Every chip created in this class starts Selected, so in
    ' practice this means any chip exists.
    IsDisplayFilterData = If(Not Me.LPRFilterData Is Nothing AndAlso Me.LPRFilterData.Where(Function(a) a.Selected).Any, True, False)

    ' Example: with a snapshot of 2, adding a chip gives 3, so the event fires; merging plates
    ' into an existing chip keeps 2, so it does not.
    If SelectedFilterItemCount <> Me.LPRFilterData.Count Then
      RaiseEvent OnHandleFilterControlChanged()
    End If
  End Sub

  ''' <summary>
  ''' Plate chips contribute their single PlateId and name chips their whole id list. Ids are not
  ''' de-duplicated, so a plate in two chips appears twice; with no chips, the result is empty.
  ''' </summary>
  Public Function GetPlateIds() As List(Of Integer)
    Dim lstIDPlate As New List(Of Integer)
    If Not Me.LPRFilterData Is Nothing Then
      For Each filterdata In Me.LPRFilterData
        If Not String.IsNullOrEmpty(filterdata.ValueText) Then
          lstIDPlate.Add(filterdata.PlateId)
        Else
          lstIDPlate.AddRange(filterdata.PlateIDList)
        End If
      Next
    End If
    Return lstIDPlate
  End Function

#End Region

#Region "IDisposable Support"
  Private _DisposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only the flag is set; the class releases nothing else on dispose.
    If Not Me._DisposedValue Then
      Me._DisposedValue = True
    End If
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
