' Backs the vehicle search filter. It keeps the selected vehicle types, colors and directions plus
' a black-and-white-only flag, mirrors them into one flat list of FilterDataItem objects, and
' turns them into a search request or a saved preset. The constructor builds that list once from
' VehicleParam and DirectionSearchModel and subscribes to their change events; each event rewrites
' the Selected flags of its own part of the list and hands the base class the selected count taken
' before the update. Presets round-trip through AddNewPresetVehicleSearch and
' RestorePresetVehicleSearch, and SetParameterSearchRequest fills the vehicle section of a
' ThumbnailSearchRequest. SetAttributeThumbnailItem asks the API for a thumbnail's vehicle
' attributes, after which ParseAttributeThumbnailItem selects the matching type and color and
' builds a display item in VehicleAttributes. Dispose detaches the event handlers before disposing
' and clearing the owned objects.
Imports System.Windows
Imports ElviVex.Media.Comparison

Public Class VehicleSearchViewModel
    Inherits ParentFilterControlViewModel

    ''' <summary>
    ''' Holds the AttributeItem most recently found or built by CreateNewFeatureItemAttribute; that
    ''' function returns this same object, and ReleaseMemoryObject disposes it.
    ''' </summary>
    Private _AttributeItem As AttributeItem

#Region "Properties"
    Private _VehicleParam As VehicleParam
    ''' <summary>
    ''' Like the other notifying properties here, the setter passes the property name to
    ''' OnPropertyChanged as a literal string, so a rename must update that string or bindings stop
    ''' refreshing. Assigning a new VehicleParam does not move the OnHandleDataItemChanged handler,
    ''' which stays attached to the instance created in AddHandlerVehicleSearch.
    ''' </summary>
    Public Property VehicleParam() As VehicleParam
        Get
            Return _VehicleParam
        End Get
        Set(value As VehicleParam)
            _VehicleParam = value
            Me.OnPropertyChanged("VehicleParam")
        End Set
    End Property

    Private _DirectionSearchModel As DirectionSearchViewModel
    Public Property DirectionSearchModel() As DirectionSearchViewModel
        Get
            Return _DirectionSearchModel
        End Get
        Set(value As DirectionSearchViewModel)
            _DirectionSearchModel = value
            Me.OnPropertyChanged("DirectionSearchModel")
        End Set
    End Property

    ''' <summary>
    ''' Flat list shown by the filter UI: vehicle types first, then colors, then whatever
    ''' InitializeFilterDataItem adds, and the black-and-white-only item last. The change handlers
    ''' and clear methods find items by DisplayText or ValueText, not by position.
    ''' </summary>
    Private _VehicleFeatureItemList As System.Collections.ObjectModel.ObservableCollection(Of FilterDataItem)

    Public Property VehicleFeatureItemList() As System.Collections.ObjectModel.ObservableCollection(Of FilterDataItem)
        Get
            Return _VehicleFeatureItemList
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of FilterDataItem))
            _VehicleFeatureItemList = value
            Me.OnPropertyChanged("VehicleFeatureItemList")
        End Set
    End Property

    Private _RegistrationViewModel As NewRegistrationViewModel

    ''' <summary>
    ''' RegistrationViewModel
    ''' </summary>
    Public Property RegistrationViewModel() As NewRegistrationViewModel
        Get
            Return _RegistrationViewModel
        End Get
        Set(value As NewRegistrationViewModel)
            _RegistrationViewModel = value
            Me.OnPropertyChanged("RegistrationViewModel")
        End Set
    End Property

    Private _RelationThumbnailParam As RelationThumbnailParam

    ''' <summary>
    ''' Relation Thumbnail Param
    ''' </summary>
    Public Property RelationThumbnailParam() As RelationThumbnailParam
        Get
            Return _RelationThumbnailParam
        End Get
        Set(value As RelationThumbnailParam)
            _RelationThumbnailParam = value
            Me.OnPropertyChanged("RelationThumbnailParam")
        End Set
    End Property

    Private _DisplayTooltipSimilarColor As Boolean

    ''' <summary>
    ''' DisplayTooltipSimilarColor
    ''' </summary>
    Public Property DisplayTooltipSimilarColor() As Boolean
        Get
            Return _DisplayTooltipSimilarColor
        End Get
        Set(value As Boolean)
            _DisplayTooltipSimilarColor = value
            Me.OnPropertyChanged("DisplayTooltipSimilarColor")
        End Set
    End Property

    Private _IsOpenVehiclePopup As Boolean

    ''' <summary>
    ''' IsOpenVehiclePopup
    ''' </summary>
    Public Property IsOpenVehiclePopup() As Boolean
        Get
            Return _IsOpenVehiclePopup
        End Get
        Set(value As Boolean)
            _IsOpenVehiclePopup = value
            Me.OnPropertyChanged("IsOpenVehiclePopup")
        End Set
    End Property

    Private _VehicleAttributes As System.Collections.ObjectModel.ObservableCollection(Of AttributeItem)
    ''' <summary>
    ''' VehicleAttributes
    ''' </summary>
    Public Property VehicleAttributes() As System.Collections.ObjectModel.ObservableCollection(Of AttributeItem)
        Get
            Return _VehicleAttributes
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of AttributeItem))
            _VehicleAttributes = value
            Me.OnPropertyChanged("VehicleAttributes")
        End Set
    End Property

    ''' <summary>
    ''' Starts True; ParseFeatureItemAttribute sets it False only when parsing leaves
    ''' VehicleAttributes empty, and ResetVehicleValue and ClearVehicleImage set it back to True.
    ''' </summary>
    Private _IsHasVehicleAttribute As Boolean = True
    Public Property IsHasVehicleAttribute() As Boolean
        Get
            Return _IsHasVehicleAttribute
        End Get
        Set(value As Boolean)
            _IsHasVehicleAttribute = value
            Me.OnPropertyChanged("IsHasVehicleAttribute")
        End Set
    End Property

    Private _SelectedFilterItemCount As Integer = 0

    ''' <summary>
    ''' SelectedFilterItemCount
    ''' </summary>
    Public Property SelectedFilterItemCount() As Integer
        Get
            Return _SelectedFilterItemCount
        End Get
        Set(value As Integer)
            _SelectedFilterItemCount = value
        End Set
    End Property

    ''' <summary>
    ''' Vehicle Search
    ''' </summary>
    Public Sub New()
        ' The list must exist before AddHandlerVehicleSearch runs, because that method appends to
        ' it through the property and would otherwise hit a null reference.
        If (_VehicleFeatureItemList Is Nothing) Then
            _VehicleFeatureItemList = New System.Collections.ObjectModel.ObservableCollection(Of FilterDataItem)
        End If
        Me.AddHandlerVehicleSearch()
        Me.FilterType = Constants.SystemType.Vehicle
    End Sub

    ''' <summary>
    ''' Add Handler Vehicle Search
    ''' </summary>
    Public Sub AddHandlerVehicleSearch()
        ' Each call creates fresh VehicleParam and DirectionSearchModel objects through the
        ' backing fields, so no PropertyChanged is raised. It also appends a full new set of items
        ' to VehicleFeatureItemList, so the constructor's single call is what keeps the list free
        ' of duplicates.
        _VehicleParam = New VehicleParam()
        AddHandler _VehicleParam.OnHandleDataItemChanged, AddressOf VehicleDataItemChanged

        _DirectionSearchModel = New DirectionSearchViewModel()
        AddHandler _DirectionSearchModel.OnHandleSetDirectionItem, AddressOf DirectionItemSelectionChanged

        ' Every item starts unselected; ValueText carries the request value that
        ' ClearFeatureItemSelected later compares with ValueRequest.
        For Each vehicleItem As VehicleTypeItem In _VehicleParam.VehicleTypeList
            VehicleFeatureItemList.Add(New FilterDataItem() With {.DisplayText = vehicleItem.DisplayStr, .ValueText = vehicleItem.ValueRequest, .Selected = False})
        Next

        For Each vehicleColorItem As VehicleColorItem In _VehicleParam.VehicleColorList
            VehicleFeatureItemList.Add(New FilterDataItem() With {.DisplayText = vehicleColorItem.DisplayStr, .ValueText = vehicleColorItem.ValueRequest, .Selected = False})
        Next

        ' Runs after the types and colors are in the list and before the black-and-white item is
        ' added, which fixes the order of the list.
        DirectionSearchModel.InitializeFilterDataItem(VehicleFeatureItemList)
        ' This item gets no ValueText, so the ValueRequest comparisons in ClearFeatureItemSelected
        ' never match it; it is recognised only by its DisplayText.
        VehicleFeatureItemList.Add(New FilterDataItem() With {.DisplayText = My.Resources.DisplayTextWithBlackWhiteImageOnly, .Selected = False})
        ' The type, color and black-and-white items are all added unselected, so any count here
        ' comes from direction items.
        SelectedFilterItemCount = VehicleFeatureItemList.Where(Function(a) a.Selected = True).Count
    End Sub

    ''' <summary>
    ''' Vehicle DataItem Changed
    ''' </summary>
    Private Sub VehicleDataItemChanged(listItemChanged As List(Of FilterDataItem))
        ' Raised by VehicleParam with the non-direction items now chosen. The count is taken
        ' before the loop below updates Selected, so IsCheckChangeStatusButton receives the
        ' previous count alongside the updated list. Example: two items are selected and the user
        ' picks a third; the count passed is 2 while three items are selected.
        SelectedFilterItemCount = VehicleFeatureItemList.Where(Function(a) a.Selected = True).Count
        ' Clears IncludeSimilarColor on every item, direction items included, so only items
        ' present in listItemChanged end up carrying the flag.
        For Each filterItem As FilterDataItem In VehicleFeatureItemList
            filterItem.IncludeSimilarColor = False
        Next
        For Each filterItem As FilterDataItem In VehicleFeatureItemList
            If (Not filterItem.IsDirectionItem) Then
                ' Matches by DisplayText, so the changed list must use the same display strings as
                ' the items built in AddHandlerVehicleSearch. Any non-direction item missing from
                ' it becomes unselected.
                Dim itemChanged As FilterDataItem =
                    listItemChanged.FirstOrDefault(Function(a As FilterDataItem) (a.DisplayText.Equals(filterItem.DisplayText)))
                If (Not itemChanged Is Nothing) Then
                    filterItem.Selected = True
                    filterItem.IncludeSimilarColor = itemChanged.IncludeSimilarColor
                Else
                    filterItem.Selected = False
                End If
            End If
        Next

        ' True when at least one item of either kind is selected after the update.
        IsDisplayFilterItemSelected = VehicleFeatureItemList.Where(Function(a) a.Selected = True).Any
        Me.IsCheckChangeStatusButton(SelectedFilterItemCount, VehicleFeatureItemList)
    End Sub

    ''' <summary>
    ''' Direction Item Selection Changed
    ''' </summary>
    Private Sub DirectionItemSelectionChanged(listItemChanged As List(Of FilterDataItem))
        ' Same pattern as VehicleDataItemChanged, limited to direction items and leaving
        ' IncludeSimilarColor alone; again the count is taken before the update.
        SelectedFilterItemCount = VehicleFeatureItemList.Where(Function(a) a.Selected = True).Count

        For Each filterItem As FilterDataItem In VehicleFeatureItemList
            If (filterItem.IsDirectionItem) Then
                Dim itemChanged As FilterDataItem = listItemChanged.FirstOrDefault(Function(a As FilterDataItem) (a.DisplayText.Equals(filterItem.DisplayText)))
                If (Not itemChanged Is Nothing) Then
                    filterItem.Selected = True
                Else
                    filterItem.Selected = False
                End If
            End If
        Next
        IsDisplayFilterItemSelected = VehicleFeatureItemList.Where(Function(a) a.Selected = True).Any
        Me.IsCheckChangeStatusButton(SelectedFilterItemCount, VehicleFeatureItemList)
    End Sub

    ''' <summary>
    ''' ResetVehicleValue
    ''' </summary>
    Public Sub ResetVehicleValue(Optional ByVal isDeselectAll As Boolean = False)
        Try
            ' The whole reset is skipped once VehicleParam is Nothing, for example after
            ' ReleaseMemoryObject.
            If (Not Me.VehicleParam Is Nothing) Then
                ' The base-class reset runs first with the caller's flag; the vehicle-specific
                ' state is then cleared whatever isDeselectAll is.
                Me.ResetDefaultConfig(isDeselectAll)
                For Each vehicleItem In Me.VehicleParam.VehicleTypeList
                    vehicleItem.IsSelect = False
                Next
                Me.VehicleParam.IsIncludeSimilar = False
                For Each vehicleItem In Me.VehicleParam.VehicleColorList
                    vehicleItem.IsSelect = False
                Next
                Me.VehicleParam.IsColorImageOnly = False
                ' Both thresholds return to 1, on the same scale that ApplyToAllThresholdFilters
                ' and the presets write.
                Me.VehicleParam.VehicleTypeSimilarity = 1
                Me.VehicleParam.VehicleColorSimilarity = 1

                If (Not Me.DirectionSearchModel Is Nothing) Then
                    Me.DirectionSearchModel.ResetDirectionValue()
                End If

                ' Attributes become Nothing here, whereas ClearVehicleImage installs an empty
                ' collection; ParseFeatureItemAttribute recreates the collection when it finds
                ' Nothing.
                Me.VehicleAttributes = Nothing
                Me.IsHasVehicleAttribute = True

                If Me.RelationThumbnailParam IsNot Nothing Then
                    ' Puts back the default vehicle icon shown when no thumbnail is related.
                    Me.RelationThumbnailParam.RelationThumbnailItem2.RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.VehicleIcon)
                End If

            End If
        Catch ex As Exception
            ' Any exception is logged and swallowed, so steps after the failing one are left
            ' undone and the caller is not told.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' ClearFeatureItemSelected
    ''' </summary>
    Public Sub ClearFeatureItemSelected(itemSelected As FilterDataItem)
        ' Removes one chip's selection from the underlying parameter. Both the type list and the
        ' color list are searched, and every entry whose ValueRequest equals the item's ValueText
        ' is deselected.
        For Each vehicleItem In Me.VehicleParam.VehicleTypeList
            If (vehicleItem.ValueRequest.Equals(itemSelected.ValueText)) Then
                vehicleItem.IsSelect = False
            End If
        Next
        For Each vehicleItem In Me.VehicleParam.VehicleColorList
            If (vehicleItem.ValueRequest.Equals(itemSelected.ValueText)) Then
                vehicleItem.IsSelect = False
            End If
        Next

        ' If(a.IsSelect, False) treats a Nothing IsSelect as unselected, so this finds the first
        ' color explicitly set to True; CurrentTag is left unchanged when none remains.
        Dim isColorSelected = Me.VehicleParam.VehicleColorList.FirstOrDefault(Function(a) (If(a.IsSelect, False)))
        If (Not isColorSelected Is Nothing) Then
            Utilities.CurrentTag = isColorSelected.DisplayStr
        End If
        ' The black-and-white item is identified only by its display text, so clearing it turns
        ' the color-image-only flag off.
        If (My.Resources.DisplayTextWithBlackWhiteImageOnly.Equals(itemSelected.DisplayText)) Then
            Me.VehicleParam.IsColorImageOnly = False
        End If
    End Sub

    ''' <summary>
    ''' ClearDirectionItemSelected
    ''' </summary>
    Public Sub ClearDirectionItemSelected(itemSelected As FilterDataItem)
        ' Direction items are handed to DirectionSearchModel, which holds their selection state.
        If (Not DirectionSearchModel Is Nothing) Then
            DirectionSearchModel.UncheckedDirectionItem(itemSelected)
        End If
    End Sub

    ''' <summary>
    ''' Remove Handle Vehicle Search
    ''' </summary>
    Private Sub RemoveHandleVehicleSearch()
        ' Detaches the handlers added in AddHandlerVehicleSearch so the param objects stop calling
        ' back into this view model. It must run before ReleaseMemoryObject sets the fields to
        ' Nothing, or the handlers could no longer be reached.
        If (Not _VehicleParam Is Nothing) Then
            RemoveHandler _VehicleParam.OnHandleDataItemChanged, AddressOf VehicleDataItemChanged
        End If
        If (Not _DirectionSearchModel Is Nothing) Then
            RemoveHandler _DirectionSearchModel.OnHandleSetDirectionItem, AddressOf DirectionItemSelectionChanged
        End If
    End Sub

    ''' <summary>
    ''' Applies a saved preset. The type and color lists are restored only when the preset carries
    ''' them, while both similarities, the color-only flag and the direction list are always
    ''' applied. A Nothing preset changes nothing.
    ''' </summary>
    Public Sub RestorePresetVehicleSearch(vehiclePreset As VehicleItemPreset)
        If vehiclePreset IsNot Nothing Then
            If vehiclePreset.ItemSelectList IsNot Nothing Then
                RestoreVehicleFeature(vehiclePreset.ItemSelectList, Me.VehicleParam.VehicleTypeList)
            End If

            If vehiclePreset.ItemColorSelectList IsNot Nothing Then
                ' Include-similar is switched off while the colors are rewritten and gets the
                ' preset's value only afterwards, once the color selection is in place.
                Me.VehicleParam.IsIncludeSimilar = False
                RestoreVehicleFeature(vehiclePreset.ItemColorSelectList, Me.VehicleParam.VehicleColorList)
                ' Only the exact, case-sensitive string "yes" counts as True; anything else,
                ' including Nothing, restores False.
                Dim isIncludeSimilar As Boolean = IIf("yes".Equals(vehiclePreset.IncludeSimilarSelect), True, False)
                If isIncludeSimilar Then
                    ' With include-similar on, CurrentTag is pointed at the first explicitly
                    ' selected color before the flag is set.
                    Dim colorSelected = Me.VehicleParam.VehicleColorList.FirstOrDefault(Function(a) (If(a.IsSelect, False)))
                    If colorSelected IsNot Nothing Then
                        Utilities.CurrentTag = colorSelected.DisplayStr
                    End If
                End If
                Me.VehicleParam.IsIncludeSimilar = isIncludeSimilar
            End If

            Me.VehicleParam.VehicleTypeSimilarity = vehiclePreset.ItemSimilarity
            Me.VehicleParam.VehicleColorSimilarity = vehiclePreset.ItemColorSimilarity
            ' Same "yes" rule as IncludeSimilarSelect, matching the strings written by
            ' AddNewPresetVehicleSearch.
            Me.VehicleParam.IsColorImageOnly = IIf("yes".Equals(vehiclePreset.ColorOnlyImage), True, False)

            If Not DirectionSearchModel Is Nothing Then
                DirectionSearchModel.RestoreDirectionItemFromPreset(vehiclePreset.ItemDirectionSelectList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets IsSelect and IsSelectSimilarColor on every feature, then selects each feature whose
    ''' ValueRequest equals a preset entry. Entries are split on "+": a plain entry such as "red"
    ''' has one part and selects the red feature, whereas "blue+similarColor" has two parts and is
    ''' not applied by this loop, so blue stays unselected.
    ''' </summary>
    Private Sub RestoreVehicleFeature(presetList As List(Of String), featureParamList As IEnumerable(Of FeatureItem))
        For Each itemFeature As FeatureItem In featureParamList
            itemFeature.IsSelect = False
            itemFeature.IsSelectSimilarColor = False
        Next

        If presetList IsNot Nothing Then
            For Each itemPreset As String In presetList

                Dim itemArray() As String = Split(itemPreset, "+")
                'Case only request
                If itemArray.Count = 1 Then
                    For Each itemFeature As FeatureItem In featureParamList
                        ' The lambda does not use its argument. FirstOrDefault yields the list's
                        ' first entry when the current entry equals this feature's ValueRequest
                        ' and Nothing otherwise, and that result decides the selection.
                        Dim requestItemPresetChecked As String = presetList.FirstOrDefault(Function(a) itemArray(0).Equals(itemFeature.ValueRequest))
                        If (Not String.IsNullOrEmpty(requestItemPresetChecked)) Then
                            itemFeature.IsSelect = True
                        End If
                    Next
                End If

            Next
        End If
    End Sub

#End Region


    ''' <summary>
    ''' AddNewPresetVehicleSearch
    ''' </summary>
    Public Sub AddNewPresetVehicleSearch(ByRef userPresetData As UserPresetData)

        ' VehiclePreset and its ItemColorSelectList must already exist. The type list is replaced,
        ' but color entries are appended to whatever the list already holds.
        Dim vehiclePreset As VehicleItemPreset = userPresetData.VehiclePreset
        vehiclePreset.ItemSelectList = Me.VehicleParam.VehicleTypeList.Where(Function(a) a.IsSelect.Value = True).Select(
                                            Function(b) b.ValueRequest
                                        ).ToList()

        ' Colors are saved in three ways: IsSelect True writes the plain value, Nothing writes
        ' value+similarColor, and False writes nothing. Example: red True, blue Nothing and green
        ' False give "red" and "blue+similarColor".
        For Each itemSimilarColor In Me.VehicleParam.VehicleColorList
            If (itemSimilarColor.IsSelect.HasValue) Then
                If (itemSimilarColor.IsSelect.Value = True) Then
                    userPresetData.VehiclePreset.ItemColorSelectList.Add(itemSimilarColor.ValueRequest)
                End If
            ElseIf (Not itemSimilarColor.IsSelect.HasValue) Then
                userPresetData.VehiclePreset.ItemColorSelectList.Add(String.Format("{0}{1}{2}", itemSimilarColor.ValueRequest, "+", "similarColor"))
            End If
        Next

        ' Booleans are stored as "yes" or "no", the strings RestorePresetVehicleSearch compares
        ' against.
        userPresetData.VehiclePreset.IncludeSimilarSelect = IIf(Me.VehicleParam.IsIncludeSimilar, "yes", "no")
        userPresetData.VehiclePreset.ItemSimilarity = Me.VehicleParam.VehicleTypeSimilarity
        userPresetData.VehiclePreset.ItemColorSimilarity = Me.VehicleParam.VehicleColorSimilarity
        userPresetData.VehiclePreset.ColorOnlyImage = IIf(Me.VehicleParam.IsColorImageOnly, "yes", "no")
        If (Not DirectionSearchModel Is Nothing) Then
            ' SetDirectionParameter supplies the direction list for both the preset and the search
            ' request.
            userPresetData.VehiclePreset.ItemDirectionSelectList = DirectionSearchModel.SetDirectionParameter()
        End If
    End Sub

    ''' <summary>
    ''' SetParameterSearchRequest
    ''' </summary>
    Public Sub SetParameterSearchRequest(ByRef request As ThumbnailSearchRequest)
        ' vehicle_type
        Dim vehicleTypeList As List(Of String) = Me.VehicleParam.VehicleTypeList.Where(Function(a) a.IsSelect.Value = True).Select(Function(b) b.ValueRequest.ToLower()).ToList()
        ' Type fields are set only when at least one type is selected, so an empty selection
        ' leaves the request's existing VehicleType and similarity untouched. Values are sent
        ' lowercased.
        If (Not vehicleTypeList Is Nothing AndAlso vehicleTypeList.Count > 0) Then
            request.SectionVehicle.VehicleType = vehicleTypeList
            ' The numeric threshold is converted by Utilities.Get3StepSimilarityText into the text
            ' form the request carries.
            request.SectionVehicle.VehicleTypeSimilarity = Utilities.Get3StepSimilarityText(Me.VehicleParam.VehicleTypeSimilarity)
        End If

        ' vehicle_color
        Dim vehicleColorList As List(Of String) = Me.VehicleParam.VehicleColorList.Where(Function(a) (If(a.IsSelect, True))).Select(Function(b) b.ValueRequest.ToLower()).ToList()
        ' Here If(a.IsSelect, True) counts a Nothing IsSelect as selected, so colors saved as
        ' similar-color choices are sent along with explicitly selected ones;
        ' ClearFeatureItemSelected uses the opposite default.
        If (Not vehicleColorList Is Nothing AndAlso vehicleColorList.Count > 0) Then
            request.SectionVehicle.VehicleColor = vehicleColorList
            request.SectionVehicle.VehicleColorSimilarity = Utilities.Get3StepSimilarityText(Me.VehicleParam.VehicleColorSimilarity)
        End If

        If (Not DirectionSearchModel Is Nothing) Then
            ' Direction is overwritten whenever the model exists, even when nothing is selected.
            request.SectionVehicle.Direction = DirectionSearchModel.SetDirectionParameter()
        End If

        ' DayNight is always set: monochrome when the color-image-only flag is on, color
        ' otherwise.
        If (Me.VehicleParam.IsColorImageOnly) Then
            request.SectionVehicle.DayNight = Constants.ColorImageOnlyParameter.monochrome.ToString
        Else
            request.SectionVehicle.DayNight = Constants.ColorImageOnlyParameter.color.ToString
        End If
    End Sub

    ''' <summary>
    ''' ApplyToAllThresholdFilters
    ''' </summary>
    Public Sub ApplyToAllThresholdFilters(value As Double)
        ' One value overrides both the type threshold and the color threshold.
        Me.VehicleParam.VehicleTypeSimilarity = value
        Me.VehicleParam.VehicleColorSimilarity = value
    End Sub

    ''' <summary>
    ''' ReleaseMemoryObject
    ''' </summary>
    Private Sub ReleaseMemoryObject()
        ' Each owned object is disposed and then cleared through its property, which also raises
        ' PropertyChanged; the Nothing checks let this run a second time without failing.
        If (Not Me.VehicleParam Is Nothing) Then
            Me.VehicleParam.Dispose()
            Me.VehicleParam = Nothing
        End If
        If (Not Me.DirectionSearchModel Is Nothing) Then
            Me.DirectionSearchModel.Dispose()
            Me.DirectionSearchModel = Nothing
        End If

        If (Not Me.VehicleFeatureItemList Is Nothing) Then
            ' Every FilterDataItem is disposed before the list is emptied and dropped.
            For Each itemDataFilter As FilterDataItem In Me.VehicleFeatureItemList
                itemDataFilter.Dispose()
            Next
            Me.VehicleFeatureItemList.Clear()
            Me.VehicleFeatureItemList = Nothing
        End If
        If (Not _AttributeItem Is Nothing) Then
            Me._AttributeItem.Dispose()
            Me._AttributeItem = Nothing
        End If
    End Sub

#Region "Parse Attributes for Vehicle"
    ''' <summary>
    ''' ParseAttributeThumbnailItem
    ''' </summary>
    Public Sub ParseAttributeThumbnailItem(attributeItem As VehicleAttributeResponseItem)
        Try
            ' Collects one HighScoreAttribute per non-empty attribute string, keyed "vehicle_type"
            ' or "vehicle_color". Those keys must match the lookups in ParseFeatureItemAttribute
            ' and the Select Case in CreateNewFeatureItemAttribute.
            Dim attributeVehicleList As List(Of HighScoreAttribute) = New List(Of HighScoreAttribute)

            'Vehicle Type
            If (Not String.IsNullOrEmpty(attributeItem.VehicleTypeList)) Then
                ' The returned type replaces the current type selection: all types are cleared,
                ' then the match is selected. An empty string leaves the selection as it was.
                For Each itemFeature As FeatureItem In Me.VehicleParam.VehicleTypeList
                    itemFeature.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.VehicleParam.VehicleTypeList.Cast(Of FeatureItem).ToList(), attributeItem.VehicleTypeList)
                attributeVehicleList.Add(New HighScoreAttribute() With {.AttributeItem = "vehicle_type", .AttributeValue = attributeItem.VehicleTypeList})
            End If

            'Vehicle Color
            If (Not String.IsNullOrEmpty(attributeItem.VehicleColorList)) Then
                For Each itemFeature As FeatureItem In Me.VehicleParam.VehicleColorList
                    itemFeature.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.VehicleParam.VehicleColorList.Cast(Of FeatureItem).ToList(), attributeItem.VehicleColorList)
                attributeVehicleList.Add(New HighScoreAttribute() With {.AttributeItem = "vehicle_color", .AttributeValue = attributeItem.VehicleColorList})
            End If
            ' Runs even when neither string is present; the empty list then produces no attribute
            ' item.
            ParseFeatureItemAttribute(attributeVehicleList)
        Catch ex As Exception
            ' A Nothing response fails inside the Try as soon as its lists are read, and ends up
            ' here, where it is only logged.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' ParseFeatureItemAttribute
    ''' </summary>
    Private Sub ParseFeatureItemAttribute(attributes As List(Of HighScoreAttribute))
        Try
            ' The collection is created before the Nothing check, so it exists afterwards even
            ' when attributes is Nothing.
            If (Me.VehicleAttributes Is Nothing) Then
                Me.VehicleAttributes = New ObjectModel.ObservableCollection(Of AttributeItem)
            End If
            If (attributes Is Nothing) Then
                Return
            End If
            Dim attributeItem As AttributeItem = Nothing

            'Vehicle Type
            Dim highScoreVehicleType = attributes.Where(Function(x) x.AttributeItem = "vehicle_type").FirstOrDefault
            'Vehicle Color
            Dim highScoreVehicleColor = attributes.Where(Function(x) x.AttributeItem = "vehicle_color").FirstOrDefault
            ' Type and color go into a single AttributeItem titled with the vehicle display text;
            ' either argument may be Nothing.
            attributeItem = CreateNewFeatureItemAttribute(highScoreVehicleType, highScoreVehicleColor, My.Resources.DisplayTextVehicle)

            If (attributeItem IsNot Nothing) Then
                Me.VehicleAttributes.Add(attributeItem)
            End If

            ' The flag is only ever set False here; it returns to True through ResetVehicleValue
            ' or ClearVehicleImage.
            If (Me.VehicleAttributes Is Nothing OrElse Me.VehicleAttributes.Count = 0) Then
                Me.IsHasVehicleAttribute = False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' CreateNewFeatureItemAttribute
    ''' </summary>
    Private Function CreateNewFeatureItemAttribute(highScoreVehicleType As HighScoreAttribute, highScoreVehicleColor As HighScoreAttribute, featureTitle As String) As AttributeItem
        ' Stays True unless the type branch or the color branch fills something in; while it is
        ' True the function returns Nothing.
        Dim isRemoveAttributeItem As Boolean = True
        Try
            _AttributeItem = Nothing
            ' Reuses an entry whose title contains featureTitle. The stored title is featureTitle
            ' plus a colon, so Contains still finds it.
            _AttributeItem = Me.VehicleAttributes.FirstOrDefault(Function(a) a.FeatureItemTitle.Contains(featureTitle))
            If (_AttributeItem Is Nothing) Then
                _AttributeItem = New AttributeItem() With {
                    .FeatureItemTitle = String.Format("{0}:", featureTitle)
                }
            End If

            'Initialize VehicleType
            If (Not highScoreVehicleType Is Nothing) Then
                ' AttributeValue serves both as display text and as request value, and
                ' FeatureItemType receives the key "vehicle_type".
                _AttributeItem.FeatureItemText = highScoreVehicleType.AttributeValue
                _AttributeItem.FeatureItemType = highScoreVehicleType.AttributeItem
                _AttributeItem.FeatureItemTypeValueRequest = highScoreVehicleType.AttributeValue
                isRemoveAttributeItem = False
            End If

            'Initialize Color
            If (Not highScoreVehicleColor Is Nothing) Then
                ' A color is built only when the item has no color content yet, so a reused item
                ' keeps its first color, and this branch then leaves the removal flag as it was.
                If (_AttributeItem.FeatureItemColor Is Nothing) OrElse (_AttributeItem.FeatureItemColor.Content Is Nothing) Then
                    Select Case highScoreVehicleColor.AttributeItem
                        Case "vehicle_color"
                            Dim colorValue As String = highScoreVehicleColor.AttributeValue
                            ' Maps the API's color value to a System.Drawing color name for the
                            ' brush; for example purple becomes DarkViolet and red becomes
                            ' OrangeRed. Any other value is passed to BrushConverter unchanged.
                            Select Case highScoreVehicleColor.AttributeValue
                                Case Constants.ColorValue.black.ToString
                                    colorValue = Drawing.Color.Black.Name
                                Case Constants.ColorValue.brown.ToString
                                    colorValue = Drawing.Color.SaddleBrown.Name
                                Case Constants.ColorValue.blue.ToString
                                    colorValue = Drawing.Color.Blue.Name
                                Case Constants.ColorValue.gray.ToString
                                    colorValue = Drawing.Color.Gray.Name
                                Case Constants.ColorValue.green.ToString
                                    colorValue = Drawing.Color.Green.Name
                                Case Constants.ColorValue.orange.ToString
                                    colorValue = Drawing.Color.Orange.Name
                                Case Constants.ColorValue.purple.ToString
                                    colorValue = Drawing.Color.DarkViolet.Name
                                Case Constants.ColorValue.pink.ToString
                                    colorValue = Drawing.Color.HotPink.Name
                                Case Constants.ColorValue.yellow.ToString
                                    colorValue = Drawing.Color.Yellow.Name
                                Case Constants.ColorValue.white.ToString
                                    colorValue = Drawing.Color.White.Name
                                Case Constants.ColorValue.red.ToString
                                    colorValue = Drawing.Color.OrangeRed.Name
                            End Select

                            ' Create content color item
                            Dim contentColor As New Controls.WrapPanel() With {.Orientation = Controls.Orientation.Horizontal}
                            ' BrushConverter parses the color name. A value it cannot parse
                            ' throws, and the Catch then logs it and the function returns Nothing.
                            Dim color As ColorSelection = New ColorSelection With {.BG = New System.Windows.Media.BrushConverter().ConvertFrom(colorValue)}
                            contentColor.Children.Add(color)

                            ' The WrapPanel and ContentControl are WPF elements, so they belong to
                            ' the thread running this code.
                            If (_AttributeItem.FeatureItemColor Is Nothing) Then
                                _AttributeItem.FeatureItemColor = New Controls.ContentControl()
                            End If
                            _AttributeItem.FeatureItemColor.Content = contentColor
                            ' The raw API value, not the mapped color name, is kept as the request
                            ' value.
                            _AttributeItem.FeatureItemColorValueRequest = highScoreVehicleColor.AttributeValue
                    End Select
                    isRemoveAttributeItem = False
                End If
            End If

            If (isRemoveAttributeItem) Then
                Return Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            _AttributeItem = Nothing
        End Try
        Return _AttributeItem
    End Function

    ''' <summary>
    ''' UpdateFilterItemSearch
    ''' </summary>
    Private Sub UpdateFilterItemSearch(lstFeatureItem As List(Of FeatureItem), attributeValue As String)
        ' Case-insensitive match of ValueRequest against the API value; for example "Red" selects
        ' a feature whose ValueRequest is "red". Only the first match is selected, and no match
        ' leaves the selection the caller cleared.
        Dim featureItemAttribute = lstFeatureItem.FirstOrDefault(Function(a) a.ValueRequest.ToLower().Equals(attributeValue.ToLower()))
        If (Not featureItemAttribute Is Nothing) Then
            featureItemAttribute.IsSelect = True
        End If
    End Sub

    ''' <summary>
    ''' ClearVehicleImage
    ''' </summary>
    Public Sub ClearVehicleImage()
        ' Restores the default vehicle icon, but only when both the thumbnail parameter and its
        ' RelationThumbnailItem2 exist.
        If (Not Me.RelationThumbnailParam Is Nothing) AndAlso (Not Me.RelationThumbnailParam.RelationThumbnailItem2 Is Nothing) Then
            Me.RelationThumbnailParam.RelationThumbnailItem2.RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.VehicleIcon)
        End If

        ' An empty collection rather than Nothing, so bindings see an empty list;
        ' IsHasVehicleAttribute goes back to True.
        Me.VehicleAttributes = New System.Collections.ObjectModel.ObservableCollection(Of AttributeItem)
        Me.IsHasVehicleAttribute = True
    End Sub
#End Region

    ''' <summary>
    ''' Dispose
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Handlers are detached before the objects they hang on are disposed and cleared, and the
        ' base class is disposed last.
        RemoveHandleVehicleSearch()
        Me.ReleaseMemoryObject()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Set Attribute Thumbnail Item
    ''' </summary>
    Public Async Sub SetAttributeThumbnailItem(ByVal relationThumbnailItem As VehicleRelationThumbnailItem)
        Try
            ' As an Async Sub it returns nothing to await, so the caller cannot observe completion
            ' and failures are only logged by the Catch below. The request covers the region
            ' starting at 0,0 with the Vehicle1 width and height.
            Dim thumbnailAttribute As ThumbnailAttributeRequest = New ThumbnailAttributeRequest()
            thumbnailAttribute.RequestType = "vehicle"
            thumbnailAttribute.Base64Image = relationThumbnailItem.Base64RelationThumbnaiItem
            thumbnailAttribute.CoordinateX = 0
            thumbnailAttribute.CoordinateY = 0
            thumbnailAttribute.Width = relationThumbnailItem.Vehicle1Width
            thumbnailAttribute.Height = relationThumbnailItem.Vehicle1Height

            ' Attributes are cleared before the await, so the previous result disappears while the
            ' request is outstanding.
            Me.VehicleAttributes = New System.Collections.ObjectModel.ObservableCollection(Of AttributeItem)

            Dim vehicleAttributeThumbnailList As Concurrent.ConcurrentBag(Of VehicleAttributeResponseItem) = New Concurrent.ConcurrentBag(Of VehicleAttributeResponseItem)
            ' Execution after the await, which builds WPF elements in
            ' CreateNewFeatureItemAttribute, resumes on the context captured at the await.
            Dim vehicleAttribute As VehicleAttributeResponseItem = Await RequestAPI.GetInstance().GetVehicleAttributeThumbnail(thumbnailAttribute)
            ' The bag only ever holds this one response, which is passed on as its first element.
            vehicleAttributeThumbnailList.Add(vehicleAttribute)
            If vehicleAttributeThumbnailList IsNot Nothing Then
                ParseAttributeThumbnailItem(vehicleAttributeThumbnailList.ToList().FirstOrDefault())
            End If

        Catch ex As System.Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
