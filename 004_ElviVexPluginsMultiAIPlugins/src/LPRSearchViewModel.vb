' Backs the licence-plate-recognition search filter. It owns an LPRParam holding the editable
' criteria and a flat list of FilterDataItem chips, one for every selectable value.
' AddHandlerLPRParamSearch, run from the constructor, creates the LPRParam, subscribes to its two
' events and builds the chip list. After that, LPRParam raises OnHandleDataItemChanged with the
' active items, and LPRParamDataItemChanged mirrors them onto the chips. Clearing one chip,
' clearing all, saving to or restoring from a UserPresetData, and filling a ThumbnailSearchRequest
' all read or write the same LPRParam fields, so the string keys they share ("licenseplate",
' "country_code", "issuing_entity", "vehicle_brand", "vehicle_model", "speed") must stay
' consistent. Most public methods log and swallow any exception.
Imports System.Collections.ObjectModel
Imports ElviVex.Plugins.MultiAIPlugins.Constants

''' <summary>
''' The clear-all step is reached through MyBase.ResetDefaultConfig, and disposal is forwarded to
''' the base class.
''' </summary>
Public Class LPRSearchViewModel
    Inherits ParentFilterControlViewModel
#Region "Variables"
    ''' <summary>
    ''' Kept in step by ResetValueToDefault and LPRParamDataItemChanged; its property setter writes
    ''' the field without raising a change notification, unlike the other two properties.
    ''' </summary>
    Private _SelectedFilterItemCount As Integer
    ''' <summary>
    ''' Chip list for every selectable LPR value; it must exist before AddHandlerLPRParamSearch
    ''' runs, because that method adds to it directly.
    ''' </summary>
    Private _LPRFilterData As ObservableCollection(Of FilterDataItem)
    ''' <summary>
    ''' Criteria object read and written by every method here; AddHandlerLPRParamSearch creates it
    ''' and attaches its event handlers.
    ''' </summary>
    Private _LPRParam As LPRParam
#End Region '#Region "Variables"

#Region "Public Property"
    Public Property SelectedFilterItemCount As Integer
        Get
            Return _SelectedFilterItemCount
        End Get
        Set(value As Integer)
            _SelectedFilterItemCount = value
        End Set
    End Property

    ''' <summary>
    ''' Additions and removals are reported by the ObservableCollection itself; this notification
    ''' only covers swapping in a different collection.
    ''' </summary>
    Public Property LPRFilterData As ObservableCollection(Of FilterDataItem)
        Get
            Return _LPRFilterData
        End Get
        Set(value As ObservableCollection(Of FilterDataItem))
            _LPRFilterData = value
            OnPropertyChanged("LPRFilterData")
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new LPRParam notifies bindings but attaches no handlers; only the instance
    ''' created in AddHandlerLPRParamSearch has its events subscribed.
    ''' </summary>
    Public Property LPRParam As LPRParam
        Get
            Return _LPRParam
        End Get
        Set(value As LPRParam)
            _LPRParam = value
            OnPropertyChanged("LPRParam")
        End Set
    End Property

    ''' <summary>
    ''' True while the mouse is over the LPR filter popup (SearchLPRControl sets it).
    ''' </summary>
    Public Property IsMouseEnter As Boolean
#End Region '#Region "Public Property"

#Region "Public Method"
    Public Sub New()
        SelectedFilterItemCount = 0
        ' The field is Nothing in a new instance, so a fresh collection is created here for
        ' AddHandlerLPRParamSearch to fill.
        If (_LPRFilterData Is Nothing) Then
            _LPRFilterData = New ObservableCollection(Of FilterDataItem)
        End If

        AddHandlerLPRParamSearch()
        ' Runs last, so it acts on the filled chip list and the new LPRParam; False is the same
        ' flag ResetValueToDefault forwards as isDeselectAll.
        ResetDefaultConfig(False)
    End Sub

    ''' <summary>
    ''' Idempotent: it only flips IsOnFilterItem from False to True and never back.
    ''' </summary>
    Public Sub CheckLPREventFilterStatus()
        If IsOnFilterItem = False Then
            IsOnFilterItem = True
        End If
    End Sub

    ''' <summary>
    ''' Undoes the LPRParam state behind one removed chip by dispatching on its Category and
    ''' matching its ValueText against the related LPRParam list or a fixed key. A chip can stand
    ''' either for a listed entry (a dropdown selection) or for a key value that represents typed
    ''' text, so several cases check both. Any exception, for example from a null LPRParam or list,
    ''' is logged and the method returns without rethrowing.
    ''' </summary>
    Public Sub ClearFeatureItemSelected(itemSelected As FilterDataItem)
        Try

            Select Case itemSelected.Category
                Case FeatureCategory.LPRBrand
                    ' Brand chips carry the brand's display text as their ValueText (see
                    ' AddHandlerLPRParamSearch), so brands are matched on DisplayText while models
                    ' below are matched on ValueText.
                    If (LPRParam.VehicleBrands.Any(Function(p) p.DisplayText = itemSelected.ValueText)) Then
                        LPRParam.SelectVehicleBrand = Nothing
                    End If

                    ' A chip with the key value vehicle_brand clears the typed brand text rather
                    ' than the dropdown selection.
                    If ("vehicle_brand".Equals(itemSelected.ValueText)) Then
                        LPRParam.VehicleBrandText = String.Empty
                    End If
                    Exit Select
                Case FeatureCategory.LPRModel
                    If (LPRParam.VehicleModels.Any(Function(p) p.ValueText = itemSelected.ValueText)) Then
                        LPRParam.SelectVehicleModel = Nothing
                    End If

                    ' Same split as brands: a listed model clears SelectVehicleModel, and the
                    ' vehicle_model key clears the typed model text.
                    If ("vehicle_model".Equals(itemSelected.ValueText)) Then
                        LPRParam.VehicleModelText = String.Empty
                    End If
                    Exit Select
                Case FeatureCategory.LPRType
                    ' Every vehicle type whose ValueRequest equals the chip value is deselected;
                    ' no other type is touched.
                    For Each item In LPRParam.VehicleTypeList
                        If (item.ValueRequest.Equals(itemSelected.ValueText)) Then
                            item.IsSelect = False
                        End If
                    Next
                    Exit Select
                Case FeatureCategory.LPRColor
                    For Each item In LPRParam.VehicleColorList
                        If (item.ValueRequest.Equals(itemSelected.ValueText)) Then
                            ' Removing a colour chip while similar colours are included turns
                            ' IsIncludeSimilar off. It also deselects every colour named in
                            ' that colour's ListVehicleSimilarColors, matched by DisplayStr.
                            If (LPRParam.IsIncludeSimilar = True) Then
                                LPRParam.IsIncludeSimilar = False
                                For Each ordinaryColor In item.ListVehicleSimilarColors
                                    For Each vehiceColor In LPRParam.VehicleColorList
                                        If (ordinaryColor.Equals(vehiceColor.DisplayStr)) Then
                                            vehiceColor.IsSelect = False
                                        End If
                                    Next
                                Next
                            End If
                            ' The chip's own colour is deselected whether or not similar colours
                            ' were included.
                            item.IsSelect = False
                        End If
                    Next
                    Exit Select
                Case FeatureCategory.Country
                    ' Clearing a listed country also clears the state, since a state is only sent
                    ' or saved together with a selected country.
                    If (LPRParam.Countries.Any(Function(p) p.ValueText = itemSelected.ValueText)) Then
                        LPRParam.SelectCountry = Nothing
                        LPRParam.SelectState = Nothing
                    End If

                    ' The country_code key stands for typed country text, and the typed state text
                    ' is cleared with it.
                    If ("country_code".Equals(itemSelected.ValueText)) Then
                        LPRParam.CountryText = String.Empty
                        LPRParam.StateText = String.Empty
                    End If
                    Exit Select
                Case FeatureCategory.State
                    If (LPRParam.States.Any(Function(p) p.ValueText = itemSelected.ValueText)) Then
                        LPRParam.SelectState = Nothing
                    End If

                    If ("issuing_entity".Equals(itemSelected.ValueText)) Then
                        LPRParam.StateText = String.Empty
                    End If
                    Exit Select
                Case FeatureCategory.OtherType
                    ' OtherType mixes direction chips with fixed keys, so directions are checked
                    ' first and the key switch below still runs for every OtherType chip.
                    For Each direct In LPRParam.DirectionItems
                        If (direct.DirectionValue.Equals(itemSelected.ValueText)) Then
                            direct.IsCheckedDirection = False
                        End If
                    Next

                    Select Case (itemSelected.ValueText)
                        Case "blackwhiteimageonly"
                            LPRParam.IsColorImageOnly = False
                            Exit Select
                        Case "licenseplate"
                            LPRParam.LicensePlate = String.Empty
                            Exit Select
                        Case "minspeed"
                            ' The reset values 0 and MaxValueVehicleSpeed are exactly the bounds
                            ' AddNewPresetLPRSearch and SetParameterSearchRequest treat as no
                            ' limit, so the cleared side drops out of the search.
                            LPRParam.VehicleSpeed.MinValue = 0
                            Exit Select
                        Case "maxspeed"
                            LPRParam.VehicleSpeed.MaxValue = LPRParam.MaxValueVehicleSpeed
                            Exit Select
                        Case Else
                            Exit Select
                    End Select
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Resets every LPR criterion to its default and then refreshes IsDisplayFilterItemSelected.
    ''' When LPRParam is Nothing, only the refresh runs.
    ''' </summary>
    Public Overloads Sub ResetValueToDefault(Optional isDeselectAll As Boolean = False)
        Try
            If (LPRParam IsNot Nothing) Then
                ' LPRParam sees IsClickClearAllFilter as True during every write in this block; it
                ' is set back to False only after the last criterion is reset.
                LPRParam.IsClickClearAllFilter = True

                MyBase.ResetDefaultConfig(isDeselectAll)

                ' Takes the total number of chips, selected or not, before any deselection below.
                SelectedFilterItemCount = LPRFilterData.Count

                ' Clears the similar-colour flag on every chip; this method does not change
                ' Selected directly.
                For Each item In LPRFilterData
                    item.IncludeSimilarColor = False
                Next
                For Each itm In LPRParam.VehicleTypeList
                    itm.IsSelect = False
                Next

                For Each itm In LPRParam.VehicleColorList
                    itm.IsSelect = False
                Next
                For Each direct In LPRParam.DirectionItems
                    direct.IsCheckedDirection = False
                Next

                LPRParam.IsColorImageOnly = False
                ' The speed range goes back to 0..MaxValueVehicleSpeed, the full range that means
                ' no speed filter.
                LPRParam.VehicleSpeed.MinValue = 0
                LPRParam.VehicleSpeed.MaxValue = LPRParam.MaxValueVehicleSpeed

                ' Both dropdown selections and their typed text are cleared, so neither source of
                ' a country, brand or model survives.
                LPRParam.SelectCountry = Nothing
                LPRParam.SelectState = Nothing
                LPRParam.SelectVehicleBrand = Nothing
                LPRParam.SelectVehicleModel = Nothing

                LPRParam.LicensePlate = String.Empty
                LPRParam.CountryText = String.Empty
                LPRParam.VehicleBrandText = String.Empty
                LPRParam.VehicleModelText = String.Empty

                LPRParam.IsClickClearAllFilter = False
                ' Restoring the popup height is the last change made to LPRParam, after the
                ' clear-all flag is lowered.
                LPRParam.SetDefaultPoupHeight()
            End If

            ' Runs even when LPRParam is Nothing, so the selected-chip indicator always matches
            ' the current list.
            DisplayLPRFilterData()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets IsDisplayFilterItemSelected to True only when the list exists and at least one chip is
    ''' Selected; an empty or missing list gives False.
    ''' </summary>
    Private Sub DisplayLPRFilterData()
        IsDisplayFilterItemSelected = LPRFilterData IsNot Nothing AndAlso LPRFilterData.Where(Function(a) a.Selected).Any()
        Dim selectedItemCount = SelectedFilterItemCount
        Dim filterDataCount = LPRFilterData.Count
    End Sub

    ''' <summary>
    ''' Saves the current LPR criteria into userPresetData.LPRPreset so RestorePresetLPRSearch can
    ''' reload them. Nothing is written when the chip list is missing or empty. Single-value
    ''' criteria become LPRItem entries keyed by KeyValue. Vehicle types, colours and directions go
    ''' into separate string lists of their request values.
    ''' </summary>
    Public Sub AddNewPresetLPRSearch(ByRef userPresetData As UserPresetData)
        Try
            If (LPRFilterData IsNot Nothing AndAlso LPRFilterData.Count > 0) Then
                ' The lists are cleared first so that a preset being overwritten keeps no stale
                ' entries. SelectedItems and SelectedItemColors are later replaced outright, and
                ' LPRItems is rebuilt.
                userPresetData.LPRPreset.LPRItems.Clear()
                userPresetData.LPRPreset.SelectedItems.Clear()
                userPresetData.LPRPreset.SelectedItemColors.Clear()

                If (LPRParam IsNot Nothing) Then
                    ' The unit is stored so a speed saved in one unit can be converted when
                    ' restored under another, as RestorePresetLPRSearch does.
                    userPresetData.LPRPreset.CurrentVechileSpeedUnit = LPRParam.VehicleSpeedUnitLocal
                    If (Not String.IsNullOrWhiteSpace(LPRParam.LicensePlate)) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LicensePlateTitle,
                            .ValueText = Me.LPRParam.LicensePlate,
                            .KeyValue = "licenseplate"
                            })
                    End If

                    ' A dropdown country takes priority over typed text; CountryText is saved
                    ' under the same country_code key only when no country is selected.
                    If (LPRParam.SelectCountry IsNot Nothing) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LPRCountryTitle,
                            .ValueText = LPRParam.SelectCountry.DisplayText,
                            .KeyValue = "country_code"
                            })

                        ' The state is saved only for lowercase country codes listed in
                        ' AppConstant.CountryCodeSupport, and always directly after its country
                        ' item, which is the order RestorePresetLPRSearch relies on.
                        Dim currentCountryCode As String = String.Format("{0}", LPRParam.SelectCountry.ValueText.ToLower())
                        If (AppConstant.CountryCodeSupport.Any(Function(code) code.Equals(currentCountryCode)) AndAlso LPRParam.SelectState IsNot Nothing) Then
                            userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LPRStateTitle,
                            .ValueText = LPRParam.SelectState.DisplayText,
                            .KeyValue = "issuing_entity"
                            })
                        End If
                    ElseIf (Not String.IsNullOrWhiteSpace(LPRParam.CountryText)) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LPRCountryTitle,
                            .ValueText = LPRParam.CountryText,
                            .KeyValue = "country_code"
                            })
                    End If

                    ' Directions are saved by DirectionValue, the same value
                    ' RestorePresetLPRSearch compares against.
                    userPresetData.LPRPreset.SelectedDirections = LPRParam.DirectionItems.Where(Function(p) p.IsCheckedDirection = True).Select(Function(x) x.DirectionValue).ToList()

                    ' A speed item is written only when a bound differs from the full range. For
                    ' example, with unit mph, min 20 and max 80 below the ceiling give ValueText
                    ' "20 mph-80 mph", which RestorePresetLPRSearch splits on the hyphen and then
                    ' on the space. Min 0 with max at the ceiling saves nothing.
                    If (LPRParam.VehicleSpeed.MinValue > 0 OrElse (LPRParam.VehicleSpeed.MaxValue > 0 AndAlso LPRParam.VehicleSpeed.MaxValue < LPRParam.MaxValueVehicleSpeed)) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                          .DisplayText = My.Resources.LPRVehicleSpeedTitle,
                           .ValueText = String.Format("{0} {2}-{1} {2}", LPRParam.VehicleSpeed.MinValue, LPRParam.VehicleSpeed.MaxValue, LPRParam.VehicleSpeedUnitLocal),
                           .KeyValue = "speed"
                           })
                    End If

                    ' Only items whose IsSelect is True are saved, by ValueRequest; these
                    ' assignments replace the lists cleared above.
                    userPresetData.LPRPreset.SelectedItems = LPRParam.VehicleTypeList.Where(Function(p) p.IsSelect.Value = True).Select(Function(x) x.ValueRequest).ToList()
                    userPresetData.LPRPreset.SelectedItemColors = LPRParam.VehicleColorList.Where(Function(p) p.IsSelect.Value = True).Select(Function(x) x.ValueRequest).ToList()


                    ' Brand, like model below, follows the country rule: the selected entry's
                    ' DisplayText is saved, otherwise any non-blank typed text, both under one
                    ' key.
                    If (LPRParam.SelectVehicleBrand IsNot Nothing) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LPRVehicleBrandTitle,
                            .ValueText = LPRParam.SelectVehicleBrand.DisplayText,
                            .KeyValue = "vehicle_brand"
                            })
                    ElseIf (Not String.IsNullOrWhiteSpace(LPRParam.VehicleBrandText)) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LPRVehicleBrandTitle,
                            .ValueText = LPRParam.VehicleBrandText,
                            .KeyValue = "vehicle_brand"
                            })
                    End If


                    If (LPRParam.SelectVehicleModel IsNot Nothing) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LPRVehicleModelTitle,
                            .ValueText = LPRParam.SelectVehicleModel.DisplayText,
                            .KeyValue = "vehicle_model"
                            })
                    ElseIf (Not String.IsNullOrWhiteSpace(LPRParam.VehicleModelText)) Then
                        userPresetData.LPRPreset.LPRItems.Add(New LPRItem With {
                           .DisplayText = My.Resources.LPRVehicleModelTitle,
                            .ValueText = LPRParam.VehicleModelText,
                            .KeyValue = "vehicle_model"
                            })
                    End If

                    ' Stored as the strings yes or no; RestorePresetLPRSearch treats only "yes" as
                    ' True.
                    userPresetData.LPRPreset.ColorOnlyImage = IIf(LPRParam.IsColorImageOnly, "yes", "no")
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Applies a saved LPRItemPreset to LPRParam. Single-value fields are reset first, then each
    ''' LPRItem is applied by KeyValue. An item is applied only when the Type 3 attribute setting
    ''' with the matching name (countrystate, brandmodel or vehiclespeed) is checked; the licence
    ''' plate is applied regardless. Items with unknown keys are skipped.
    ''' </summary>
    Public Sub RestorePresetLPRSearch(lprItemPreset As LPRItemPreset)
        Try
            If (lprItemPreset IsNot Nothing AndAlso lprItemPreset.LPRItems IsNot Nothing) Then
                ' When a setting is unchecked or absent, the matching single-value criterion stays
                ' at the reset value below, and the colour, type or direction lists are left
                ' untouched.
                Dim attSettings = AIPluginViewModel.AttributeSettings.Where(Function(x) x.Type = 3).ToList()
                ' The single-value fields are reset so criteria absent from the preset do not
                ' carry over from the previous search.
                LPRParam.LicensePlate = String.Empty
                LPRParam.SelectCountry = Nothing
                LPRParam.VehicleSpeed.MinValue = 0
                LPRParam.VehicleSpeed.MaxValue = LPRParam.MaxValueVehicleSpeed
                LPRParam.SelectVehicleBrand = Nothing
                LPRParam.SelectVehicleModel = Nothing

                For Each lprItem In lprItemPreset.LPRItems
                    Select Case lprItem.KeyValue
                        Case "country_code"
                            If (attSettings.Any(Function(x) "countrystate".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                                ' Matches on DisplayText because AddNewPresetLPRSearch saved the
                                ' country's DisplayText; no match leaves SelectCountry Nothing.
                                LPRParam.SelectCountry = LPRParam.Countries.FirstOrDefault(Function(p) p.DisplayText.Equals(lprItem.ValueText))
                            End If
                            Exit Select
                        Case "issuing_entity"
                            If (attSettings.Any(Function(x) "countrystate".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                                ' Relies on an earlier country_code item in the list having set
                                ' SelectCountry; AddNewPresetLPRSearch writes the state item
                                ' directly after its country.
                                Dim currentCountryCode As String = String.Format("{0}", LPRParam.SelectCountry.ValueText.ToLower())
                                If (AppConstant.CountryCodeSupport.Any(Function(code) code.Equals(currentCountryCode))) Then
                                    LPRParam.SelectState = LPRParam.States.FirstOrDefault(Function(p) p.DisplayText.Equals(lprItem.ValueText))
                                End If
                            End If
                            Exit Select
                        Case "vehicle_model"
                            If (attSettings.Any(Function(x) "brandmodel".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                                LPRParam.SelectVehicleModel = LPRParam.VehicleModels.FirstOrDefault(Function(p) p.DisplayText.Equals(lprItem.ValueText))
                            End If
                            Exit Select
                        Case "vehicle_brand"
                            If (attSettings.Any(Function(x) "brandmodel".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                                LPRParam.SelectVehicleBrand = LPRParam.VehicleBrands.FirstOrDefault(Function(p) p.DisplayText.Equals(lprItem.ValueText))
                            End If
                            Exit Select
                        Case "speed"
                            'Vehicle Speed
                            If (attSettings.Any(Function(x) "vehiclespeed".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                                ' Splits "20 mph-80 mph" into "20 mph" and "80 mph"; anything
                                ' without exactly two non-blank parts skips only this item via
                                ' Continue For.
                                Dim tempTxt = lprItem.ValueText.Split("-")
                                If (tempTxt Is Nothing OrElse tempTxt.Length <> 2 OrElse
                                    String.IsNullOrWhiteSpace(tempTxt(0)) OrElse
                                    String.IsNullOrWhiteSpace(tempTxt(1))) Then
                                    'Incorrect Vehicle Speed
                                    Continue For
                                End If
                                ' The number is the text before the first space, so "20 mph" gives
                                ' 20. CInt throws on non-numeric text, which ends the whole
                                ' restore in the Catch below.
                                Dim minSpeed = CInt(tempTxt(0).Split(" ")(0))
                                Dim maxSpeed = CInt(tempTxt(1).Split(" ")(0))
                                ' When the saved unit differs from the local unit, both bounds are
                                ' converted and only the maximum is capped at
                                ' MaxValueVehicleSpeed. With equal units, the saved numbers are
                                ' used unchanged.
                                If (Not lprItemPreset.CurrentVechileSpeedUnit.Equals(LPRParam.VehicleSpeedUnitLocal)) Then
                                    LPRParam.VehicleSpeed.MinValue = CInt(Utilities.ConvertVehicleSpeed(minSpeed, lprItemPreset.CurrentVechileSpeedUnit, LPRParam.VehicleSpeedUnitLocal))
                                    maxSpeed = CInt(Utilities.ConvertVehicleSpeed(maxSpeed, lprItemPreset.CurrentVechileSpeedUnit, LPRParam.VehicleSpeedUnitLocal))
                                    LPRParam.VehicleSpeed.MaxValue = IIf(maxSpeed > LPRParam.MaxValueVehicleSpeed, LPRParam.MaxValueVehicleSpeed, maxSpeed)
                                Else
                                    LPRParam.VehicleSpeed.MinValue = minSpeed
                                    LPRParam.VehicleSpeed.MaxValue = maxSpeed
                                End If
                            End If
                            Exit Select
                        Case "licenseplate"
                            LPRParam.LicensePlate = lprItem.ValueText
                            Exit Select
                        Case Else
                            Continue For
                    End Select
                Next

                'Color Image Only
                If (attSettings.Any(Function(x) "vehiclecolor".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                    ' Each colour is first deselected and its similar-colour flag cleared, then
                    ' selected only if its ValueRequest is in SelectedItemColors, so the result
                    ' matches the preset exactly.
                    If (LPRParam.VehicleColorList IsNot Nothing AndAlso LPRParam.VehicleColorList.Count > 0) Then
                        For Each vehicleColor In LPRParam.VehicleColorList
                            vehicleColor.IsSelect = False
                            vehicleColor.IsSelectSimilarColor = False
                            If (lprItemPreset.SelectedItemColors.Any(Function(p) p.Equals(vehicleColor.ValueRequest))) Then
                                vehicleColor.IsSelect = True
                            End If
                        Next
                    End If
                End If

                'Vehicle Type item
                If (attSettings.Any(Function(x) "vehicletype".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                    If (LPRParam.VehicleTypeList IsNot Nothing AndAlso LPRParam.VehicleTypeList.Count > 0) Then
                        ' Same reset-then-select pass, applied to vehicle types against
                        ' SelectedItems.
                        For Each vehicleColor In LPRParam.VehicleTypeList
                            vehicleColor.IsSelect = False
                            vehicleColor.IsSelectSimilarColor = False
                            If (lprItemPreset.SelectedItems.Any(Function(p) p.Equals(vehicleColor.ValueRequest))) Then
                                vehicleColor.IsSelect = True
                            End If
                        Next
                    End If
                End If

                'Direction item
                If (attSettings.Any(Function(x) "direction".Equals(x.Name) AndAlso (x.IsChecked = True))) Then
                    If (LPRParam.DirectionItems IsNot Nothing AndAlso LPRParam.DirectionItems.Count > 0) Then
                        ' Same pass for directions, matched by DirectionValue against
                        ' SelectedDirections.
                        For Each directionItem In LPRParam.DirectionItems
                            directionItem.IsCheckedDirection = False
                            If (lprItemPreset.SelectedDirections.Any(Function(p) p.Equals(directionItem.DirectionValue))) Then
                                directionItem.IsCheckedDirection = True
                            End If
                        Next
                    End If
                End If

                ' Applied regardless of the attribute settings; a missing value or any value other
                ' than "yes" gives False.
                LPRParam.IsColorImageOnly = IIf("yes".Equals(lprItemPreset.ColorOnlyImage), True, False)
            End If

            ' The refresh also runs for a Nothing preset, in which case LPRParam is unchanged.
            DisplayLPRFilterData()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the LPRParam, hooks its two events and builds one chip for every selectable value.
    ''' The chips are added in this order: licence plate, countries, US states, directions, min and
    ''' max speed, vehicle types, colours, brands, models, colour-image-only. UpdateLPRParams
    ''' inserts new brand chips at the position of the first existing brand chip, so this grouping
    ''' by category keeps inserted chips beside others of their kind.
    ''' </summary>
    Sub AddHandlerLPRParamSearch()
        Try
            LPRParam = New LPRParam(Nothing)
            AddHandler LPRParam.OnHandleDataItemChanged, AddressOf LPRParamDataItemChanged
            AddHandler LPRParam.DataLPRParamChanged, AddressOf DataLPRParamChanged
            ' An empty or missing registry value falls back to "mph"; otherwise the stored unit is
            ' used as read.
            LPRParam.VehicleSpeedUnitLocal = IIf(String.IsNullOrWhiteSpace(Utilities.VIGetRegistryValue("VehicleSpeedUnit")), "mph", Utilities.VIGetRegistryValue("VehicleSpeedUnit"))
            ' Starting the maximum at the ceiling makes the initial range mean no speed filter.
            LPRParam.VehicleSpeed.MaxValue = LPRParam.MaxValueVehicleSpeed

            LPRFilterData.Add(New FilterDataItem With {
                              .DisplayText = My.Resources.LicensePlateTitle,
                              .ValueText = "licenseplate",
                              .Category = FeatureCategory.OtherType,
                              .Selected = False})

            For Each data As DataItem In _LPRParam.Countries
                LPRFilterData.Add(New FilterDataItem With {
                                  .DisplayText = data.DisplayText,
                                  .ValueText = data.ValueText,
                                  .Category = FeatureCategory.Country,
                                  .Selected = False})
            Next

            ' State chips come from the "us" list only, whatever country LPRParam later selects.
            Dim states As List(Of DataItem) = Utilities.GetStates("us")
            For Each data As DataItem In states
                LPRFilterData.Add(New FilterDataItem With {
                                  .DisplayText = data.DisplayText,
                                  .ValueText = data.ValueText,
                                  .Category = FeatureCategory.State,
                                  .Selected = False})
            Next

            For Each data As DirectionItem In _LPRParam.DirectionItems
                LPRFilterData.Add(New FilterDataItem With {
                                  .DisplayText = data.DirectionText,
                                  .ValueText = data.DirectionValue,
                                  .Category = FeatureCategory.OtherType,
                                  .Selected = False})
            Next

            LPRFilterData.Add(New FilterDataItem With {
                              .DisplayText = My.Resources.MinVehicleSpeed,
                              .ValueText = "minspeed",
                              .Category = FeatureCategory.OtherType,
                              .Selected = False})

            LPRFilterData.Add(New FilterDataItem With {
                              .DisplayText = My.Resources.MaxVehicleSpeed,
                              .ValueText = "maxspeed",
                              .Category = FeatureCategory.OtherType,
                              .Selected = False})


            For Each data As VehicleTypeItem In _LPRParam.VehicleTypeList
                LPRFilterData.Add(New FilterDataItem With {
                                  .DisplayText = data.DisplayStr,
                                  .ValueText = data.ValueRequest,
                                  .Category = FeatureCategory.LPRType,
                                  .Selected = False})
            Next

            ' Colour chips display the colour's tooltip text and carry its ValueRequest.
            For Each data As VehicleColorItem In _LPRParam.VehicleColorList
                LPRFilterData.Add(New FilterDataItem With {
                                        .DisplayText = data.ToolTipText,
                                        .ValueText = data.ValueRequest,
                                        .Category = FeatureCategory.LPRColor,
                                        .Selected = False})
            Next


            Dim modelOfBrand As New List(Of DataItem)

            ' Brand chips use the brand's display text for ValueText too; ClearFeatureItemSelected
            ' and UpdateLPRParams match brands on that text.
            For Each data As DataItem In _LPRParam.VehicleBrands
                LPRFilterData.Add(New FilterDataItem With {
                                  .DisplayText = data.DisplayText,
                                  .ValueText = data.DisplayText,
                                  .Category = FeatureCategory.LPRBrand,
                                  .Selected = False})

                ' Models of all brands are pooled into one list; null or empty model names are
                ' dropped.
                If (data.Models IsNot Nothing AndAlso data.Models.Any()) Then
                    modelOfBrand.AddRange(data.Models.Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) New DataItem() With {
                        .DisplayText = x,
                        .ValueText = x
                        }).ToList())
                End If
            Next

            ' Models are deduplicated case-insensitively, keeping the first spelling seen, then
            ' sorted by DisplayText. For example, Civic, civic and Accord become Accord and Civic.
            modelOfBrand = modelOfBrand.GroupBy(Function(x) New With {Key .DisplayText = x.DisplayText.ToLower()}).[Select](Function(x) x.FirstOrDefault()).OrderBy(Function(x) x.DisplayText).ToList()

            For Each data As DataItem In modelOfBrand
                LPRFilterData.Add(New FilterDataItem With {
                                  .DisplayText = data.DisplayText,
                                  .ValueText = data.ValueText,
                                  .Category = FeatureCategory.LPRModel,
                                  .Selected = False})
            Next

            LPRFilterData.Add(New FilterDataItem With {
                              .DisplayText = My.Resources.DisplayTextWithColorImageOnly,
                              .ValueText = "blackwhiteimageonly",
                              .Category = FeatureCategory.OtherType,
                              .Selected = False})


            DisplayLPRFilterData()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for LPRParam.OnHandleDataItemChanged; listItemChanged carries the items now active.
    ''' Each non-direction chip becomes Selected exactly when an item with the same Category and
    ''' ValueText is in the list. Key chips also get their DisplayText rewritten from LPRParam.
    ''' </summary>
    Private Sub LPRParamDataItemChanged(ByVal listItemChanged As List(Of FilterDataItem))
        ' Counted from the Selected flags as they stand on entry, before the loop below updates
        ' them.
        SelectedFilterItemCount = LPRFilterData.Where(Function(a) a.Selected).Count()

        For Each item In LPRFilterData
            item.IncludeSimilarColor = False
        Next

        For Each filterDataItem In LPRFilterData
            ' Direction chips are skipped, so this handler does not change their Selected flag.
            If (Not filterDataItem.IsDirectionItem) Then
                Dim selectedItem = listItemChanged.FirstOrDefault(Function(a) (a.Category = filterDataItem.Category) AndAlso a.ValueText.Equals(filterDataItem.ValueText))
                If (selectedItem IsNot Nothing) Then

                    filterDataItem.Selected = True
                    filterDataItem.IncludeSimilarColor = selectedItem.IncludeSimilarColor

                    Select Case (filterDataItem.ValueText)
                        Case "country_code"
                            filterDataItem.DisplayText = Me.LPRParam.CountryText
                            Exit Select
                        Case "issuing_entity"
                            filterDataItem.DisplayText = LPRParam.StateText
                            Exit Select
                        Case "vehicle_model"
                            filterDataItem.DisplayText = LPRParam.VehicleModelText
                            Exit Select
                        Case "vehicle_brand"
                            filterDataItem.DisplayText = LPRParam.VehicleBrandText
                            Exit Select
                        Case "maxspeed"
                            ' For example, max 80 in mph shows "< 80 mph", and min 20 shows "20
                            ' mph <".
                            filterDataItem.DisplayText = String.Format("< {0} {1}", LPRParam.VehicleSpeed.MaxValue, LPRParam.VehicleSpeedUnitLocal)
                            Exit Select
                        Case "minspeed"
                            filterDataItem.DisplayText = String.Format("{0} {1} <", LPRParam.VehicleSpeed.MinValue, LPRParam.VehicleSpeedUnitLocal)
                            Exit Select
                        Case "licenseplate"
                            filterDataItem.DisplayText = LPRParam.LicensePlate
                            Exit Select
                        Case Else

                            Exit Select
                    End Select
                Else
                    ' A chip absent from the list is deselected, which is how a removed criterion
                    ' disappears from the selected chips.
                    filterDataItem.Selected = False
                End If
            End If
        Next

        DisplayLPRFilterData()
    End Sub


    ''' <summary>
    ''' Both data kinds are routed to the brand category; the type argument is not read.
    ''' </summary>
    Private Sub DataLPRParamChanged(data As List(Of DataItem), type As LPRDataType)
        UpdateLPRParams(data, FeatureCategory.LPRBrand)
    End Sub

    ''' <summary>
    ''' Synchronises the chips of one category with data, matching on DisplayText. Dispatcher.Invoke
    ''' runs the update synchronously on the application dispatcher thread, so the collection is
    ''' changed there whichever thread raised the event.
    ''' </summary>
    Private Sub UpdateLPRParams(data As List(Of DataItem), category As FeatureCategory)
        System.Windows.Application.Current.Dispatcher.Invoke(
        New System.Action(
             Sub()
                 If (LPRFilterData IsNot Nothing) Then
                     Dim index = 0
                     ' If the category has no chip yet, nothing is inserted or removed.
                     Dim firstItem = LPRFilterData.FirstOrDefault(Function(p) p.Category = category)
                     If (firstItem IsNot Nothing) Then
                         index = LPRFilterData.IndexOf(firstItem)
                     End If

                     If (firstItem IsNot Nothing) Then
                         For Each item In data
                             ' Missing entries are inserted starting at the first chip's position,
                             ' and index advances for every entry, present or not. For example,
                             ' with chips A and B at 5 and 6 and data A and C: A exists, so index
                             ' becomes 6; C is inserted at 6, pushing B to 7; B is then removed
                             ' below, leaving A and C.
                             If (Not LPRFilterData.Any(Function(p) (p.Category = category) AndAlso (p.ValueText.Equals(item.DisplayText)))) Then
                                 LPRFilterData.Insert(index, New FilterDataItem With {
                                           .DisplayText = item.DisplayText,
                                          .ValueText = item.DisplayText,
                                          .Category = category,
                                          .Selected = False})
                             End If

                             index += 1
                         Next

                         ' Collects chips of the category that are no longer in data; ToList takes
                         ' a snapshot so removing from LPRFilterData does not disturb the
                         ' enumeration.
                         Dim filterData = LPRFilterData.Where(Function(p) (p.Category = category AndAlso (Not data.Any(Function(x) x.DisplayText = p.ValueText)))).ToList()
                         If (filterData IsNot Nothing) Then
                             For Each lprModel In filterData
                                 ' Key chips that stand for typed country, brand or model text are
                                 ' kept even though they never appear in data.
                                 If (lprModel.ValueText = "country_code" OrElse lprModel.ValueText = "vehicle_brand" OrElse lprModel.ValueText = "vehicle_model") Then
                                     Continue For
                                 End If
                                 LPRFilterData.Remove(lprModel)
                             Next
                         End If
                     End If
                 End If
             End Sub))
    End Sub

    ''' <summary>
    ''' Copies the LPR criteria onto request.SectionLPR. A section is written only when its
    ''' IsVisible flag is set and it has a value, so unset fields keep whatever the request already
    ''' held. Returns early when the request, its SectionLPR or LPRParam is missing.
    ''' </summary>
    Public Sub SetParameterSearchRequest(ByRef request As ThumbnailSearchRequest)
        Try
            If (request Is Nothing OrElse request.SectionLPR Is Nothing) Then
                Return
            End If

            If (LPRParam Is Nothing) Then Return

            Dim listData As List(Of String) = Nothing
            If (LPRParam.IsVisibleVehicleType) Then
                ' Values are sent lowercased; an empty selection leaves VehicleType unchanged.
                listData = LPRParam.VehicleTypeList.Where(Function(a) a.IsSelect.Value = True).Select(Function(a) a.ValueRequest.ToLower()).ToList()
                If (listData IsNot Nothing AndAlso listData.Count > 0) Then
                    request.SectionLPR.VehicleType = listData
                End If
            End If

            If (LPRParam.IsVisibleVehicleColor) Then
                ' Colours whose IsSelect has no value count as selected along with True ones; only
                ' an explicit False excludes a colour.
                listData = LPRParam.VehicleColorList.Where(Function(a) Not a.IsSelect.HasValue OrElse a.IsSelect.Value = True).Select(Function(a) a.ValueRequest.ToLower()).ToList()
                If (listData IsNot Nothing AndAlso listData.Count > 0) Then
                    request.SectionLPR.VehicleColor = listData
                End If
            End If

            If (LPRParam.IsVisibleDirection) Then
                listData = LPRParam.DirectionItems.Where(Function(a) a.IsCheckedDirection = True).Select(Function(a) a.DirectionValue.ToLower()).ToList()
                If (listData IsNot Nothing AndAlso listData.Count > 0) Then
                    request.SectionLPR.Direction = listData
                End If
            End If

            If (LPRParam.IsColorImageOnly) Then
                ' DayNight is set only for the colour-image-only case and is otherwise left as it
                ' was.
                request.SectionLPR.DayNight = ColorImageOnlyParameter.color.ToString()
            End If

            If Not String.IsNullOrWhiteSpace(LPRParam.LicensePlate) Then
                request.SectionLPR.LicensePlate = LPRParam.LicensePlate
            End If

            ' Country sends the selected entry's ValueText, or typed text when nothing is
            ' selected. The state is added only when the lowercased code is in CountryCodeSupport
            ' and a state is selected.
            If (LPRParam.IsVisibleCountry) Then
                If (LPRParam.SelectCountry IsNot Nothing) Then
                    request.SectionLPR.Country = LPRParam.SelectCountry.ValueText

                    Dim currentCountryCode As String = String.Format("{0}", LPRParam.SelectCountry.ValueText.ToLower())
                    If (AppConstant.CountryCodeSupport.Any(Function(code) code.Equals(currentCountryCode)) AndAlso LPRParam.SelectState IsNot Nothing) Then
                        request.SectionLPR.State = LPRParam.SelectState.ValueText
                    End If
                ElseIf (LPRParam.SelectCountry Is Nothing AndAlso Not String.IsNullOrWhiteSpace(LPRParam.CountryText)) Then
                    request.SectionLPR.Country = LPRParam.CountryText
                End If
            End If

            If (LPRParam.IsVisibleBrandModel) Then
                ' Model sends the selected entry's ValueText while brand sends its DisplayText; in
                ' both cases non-blank typed text is the fallback.
                If (LPRParam.SelectVehicleModel IsNot Nothing) Then
                    request.SectionLPR.VehicleModel = LPRParam.SelectVehicleModel.ValueText
                ElseIf (LPRParam.SelectVehicleModel Is Nothing AndAlso Not String.IsNullOrWhiteSpace(LPRParam.VehicleModelText)) Then
                    request.SectionLPR.VehicleModel = LPRParam.VehicleModelText
                End If

                If (LPRParam.SelectVehicleBrand IsNot Nothing) Then
                    request.SectionLPR.VehicleBrand = LPRParam.SelectVehicleBrand.DisplayText
                ElseIf (LPRParam.SelectVehicleBrand Is Nothing AndAlso Not String.IsNullOrWhiteSpace(LPRParam.VehicleBrandText)) Then
                    request.SectionLPR.VehicleBrand = LPRParam.VehicleBrandText
                End If
            End If

            If (LPRParam.IsVisibleSpeed AndAlso LPRParam.VehicleSpeed IsNot Nothing) Then
                ' Three cases choose which bounds to send, each converted from the local unit to
                ' m/s. Min 0 with max below the ceiling sends only MaxValue. Min above 0 with max
                ' at the ceiling sends only MinValue. Both inside the range sends both. Min 0 with
                ' max at the ceiling sends no speed filter.
                If (LPRParam.VehicleSpeed.MinValue = 0 AndAlso LPRParam.VehicleSpeed.MaxValue < LPRParam.MaxValueVehicleSpeed) Then
                    request.SectionLPR.VehicleSpeed = New VehicleSpeedRequest With {.MaxValue = Utilities.ConvertVehicleSpeed(LPRParam.VehicleSpeed.MaxValue, LPRParam.VehicleSpeedUnitLocal, "m/s")}
                ElseIf (LPRParam.VehicleSpeed.MinValue > 0 AndAlso LPRParam.VehicleSpeed.MaxValue = LPRParam.MaxValueVehicleSpeed) Then
                    request.SectionLPR.VehicleSpeed = New VehicleSpeedRequest With {.MinValue = Utilities.ConvertVehicleSpeed(LPRParam.VehicleSpeed.MinValue, LPRParam.VehicleSpeedUnitLocal, "m/s")}
                ElseIf (LPRParam.VehicleSpeed.MinValue > 0 AndAlso LPRParam.VehicleSpeed.MaxValue < LPRParam.MaxValueVehicleSpeed) Then
                    request.SectionLPR.VehicleSpeed = New VehicleSpeedRequest With {.MinValue = Utilities.ConvertVehicleSpeed(LPRParam.VehicleSpeed.MinValue, LPRParam.VehicleSpeedUnitLocal, "m/s"), .MaxValue = Utilities.ConvertVehicleSpeed(LPRParam.VehicleSpeed.MaxValue, LPRParam.VehicleSpeedUnitLocal, "m/s")}
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region '#Region "Public Method"

    ''' <summary>
    ''' Adds nothing to the base class's disposal.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class
