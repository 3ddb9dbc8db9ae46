' Backs the saved-search preset panel. It keeps the observable list of presets, tracks the name
' and the date and camera include switches for a new preset, and turns each preset's stored data
' into tooltip rows for face, people and vehicle filters. Saving, deleting and the latest-search
' snapshot all go through SaveSettingConfig. That method loads the shared preset settings and
' raises OnHandleSetPresetItem so the host can edit the current user's entry, then serializes the
' whole structure to JSON and stores it under one fixed setting ID. The host supplies filter
' state, camera tooltip text and restore behaviour through events whose ByRef arguments carry
' answers back.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports ElviVex.Plugins.Core
Imports Newtonsoft.Json

Public Class FilterSearchViewModel
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Raised by RestorePresetItem with the stored preset data; applying that data to the search
    ''' filters is left to the handler.
    ''' </summary>
    Public Event OnHandleRestorePresetItem(presetData As UserPresetData)
    ''' <summary>
    ''' Raised by ChangeStatusSaveButton; handlers report through the ByRef flag whether the filter
    ''' controls hold anything worth saving, and with no handler attached the flag stays False.
    ''' </summary>
    Public Event OnHandleGetStatusFilterControl(ByRef isEnable As Boolean)
    ''' <summary>
    ''' Raised once for each preset that includes cameras; whatever text a handler leaves in
    ''' strTooltip becomes that preset's CameraNotFoundTooltip.
    ''' </summary>
    Public Event OnHandleGetTooltipCameraPresetItem(cameras As List(Of CameraItemSelectPreset), ByRef strTooltip As String)
    ''' <summary>
    ''' Raised by SaveSettingConfig just before serializing; the handler gets the current user's
    ''' entry by reference with the preset name and the delete and latest-search flags, and whatever
    ''' it leaves in userSettingPreset is what gets stored.
    ''' </summary>
    Public Event OnHandleSetPresetItem(ByRef userSettingPreset As UserPresetSetting, presetName As String, isDeletePreset As Boolean, isLastestConditionSearch As Boolean)

#Region "Properties"

    ''' <summary>
    ''' Property names are passed as literal strings, so renaming a property means updating its
    ''' string here too, or bindings stop refreshing.
    ''' </summary>
    Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Backing list of presets, including the latest-search-condition entry, which the naming and
    ''' limit counts below leave out through IsLatestSearchCondition.
    ''' </summary>
    Dim _PresetList As ObservableCollection(Of PresetItemViewModel)
    Public Property PresetList As ObservableCollection(Of PresetItemViewModel)
        Get
            Return _PresetList
        End Get
        Set(value As ObservableCollection(Of PresetItemViewModel))
            ' Replacing the whole collection raises PropertyChanged; adding or removing items
            ' relies on the collection's own change notifications instead.
            _PresetList = value
            OnPropertyChanged("PresetList")
        End Set
    End Property

    ''' <summary>
    ''' Both include switches start on, so a new preset captures the date range and cameras unless
    ''' the user turns them off.
    ''' </summary>
    Dim _IsIncludeDateTime As Boolean = True
    Public Property IsIncludeDateTime As Boolean
        Get
            Return _IsIncludeDateTime
        End Get
        Set(value As Boolean)
            _IsIncludeDateTime = value
            OnPropertyChanged("IsIncludeDateTime")
            ' Each of these setters re-runs ChangeStatusSaveButton because the save button depends
            ' on the name and on both switches.
            ChangeStatusSaveButton()
        End Set
    End Property

    Dim _IsIncludeCameras As Boolean = True
    Public Property IsIncludeCameras As Boolean
        Get
            Return _IsIncludeCameras
        End Get
        Set(value As Boolean)
            _IsIncludeCameras = value
            OnPropertyChanged("IsIncludeCameras")
            ChangeStatusSaveButton()
        End Set
    End Property

    ''' <summary>
    ''' Name typed for the next preset; SavePresetSetting compares it with existing names ignoring
    ''' case, and a successful named save clears it.
    ''' </summary>
    Dim _PresetNameSetting As String
    Public Property PresetNameSetting As String
        Get
            Return _PresetNameSetting
        End Get
        Set(value As String)
            _PresetNameSetting = value
            OnPropertyChanged("PresetNameSetting")
            ChangeStatusSaveButton()
        End Set
    End Property

    ''' <summary>
    ''' Written only by ChangeStatusSaveButton; the view binds to it to enable or disable saving.
    ''' </summary>
    Dim _IsEnableSaveButton As Boolean
    Public Property IsEnableSaveButton As Boolean
        Get
            Return _IsEnableSaveButton
        End Get
        Set(value As Boolean)
            _IsEnableSaveButton = value
            OnPropertyChanged("IsEnableSaveButton")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The list is created empty here so the LINQ queries used in saving and naming have a
    ''' collection to work on before any host assigns PresetList.
    ''' </summary>
    Public Sub New(bestShotList As List(Of BestShotType))

        If _PresetList Is Nothing Then
            _PresetList = New ObservableCollection(Of PresetItemViewModel)
        End If

    End Sub

    ''' <summary>Enter in the preset name box saves the preset, as the save button does.</summary>
    Public ReadOnly Property UpdatePresetCommand As ICommand = New RelayCommand(Sub(name) SavePresetSetting())

    ''' <summary>
    ''' Chooses between overwrite, limit and plain save. If the trimmed name matches an existing
    ''' preset ignoring case, the user must confirm before saving under that same name. Otherwise
    ''' the save is refused once 12 or more regular presets exist: with 11 the check passes and the
    ''' twelfth is saved, while with 12 only the limit message appears. Errors are logged, not
    ''' rethrown.
    ''' </summary>
    Public Sub SavePresetSetting()
        Try
            ' Leading or trailing spaces and letter case are ignored, so " Preset A" and "preset
            ' a" count as the same name.
            If (PresetNameSetting.Trim().Length > 0 AndAlso
                    PresetList.FirstOrDefault(Function(a) a.PresetName.Trim().ToLower.Equals(PresetNameSetting.Trim().ToLower)) IsNot Nothing) Then
                ' Only a Yes answer goes on to save; No leaves both the list and the stored
                ' settings unchanged.
                If (Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PresetNameExistMessage, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, True),
                                    False, True, 1)) Then
                    SaveSettingConfig()
                End If
            Else
                ' The latest-search entry is not counted, so it never takes up one of the regular
                ' slots.
                If PresetList.Where(Function(a) a.IsLatestSearchCondition = False).Count > 11 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.MaxLengthPresetNameMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True),
                                    False, True, 1)
                Else
                    SaveSettingConfig()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the current search under the fixed latest-search-condition name; PresetNameSetting is
    ''' left as the user typed it.
    ''' </summary>
    Public Sub SaveLastestConditionSearch()
        SaveSettingConfig(isLastestConditionSearch:=True)
    End Sub

    ''' <summary>
    ''' Rewrites the stored settings with the color-only-image flag turned off on every preset; the
    ''' work happens in UpdateSettingConfig.
    ''' </summary>
    Public Sub UpdateColorImageOnlySearch()
        UpdateSettingConfig()
    End Sub

    ''' <summary>
    ''' The item leaves the bound list first, then the save passes isDeletePreset so the handler can
    ''' drop it from the stored user entry as well. Because SaveSettingConfig is an Async Sub, this
    ''' method returns before the write finishes.
    ''' </summary>
    Public Sub DeletePresetItem(presetItem As PresetItemViewModel)
        Try
            PresetList.Remove(presetItem)
            SaveSettingConfig(isDeletePreset:=True)
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Only forwards the stored data; nothing in this class changes the filters itself.
    ''' </summary>
    Public Sub RestorePresetItem(presetItem As PresetItemViewModel)
        RaiseEvent OnHandleRestorePresetItem(presetItem.PresetData)
    End Sub

    ''' <summary>
    ''' Prepares the form for a new preset with a suggested name and both switches on. Each setter
    ''' already refreshes the save button, so the final call is one more evaluation made after all
    ''' three values are in place.
    ''' </summary>
    Public Sub InitCurrentSettingPreset()
        PresetNameSetting = GetPresetName()
        IsIncludeDateTime = True
        IsIncludeCameras = True
        ChangeStatusSaveButton()
    End Sub

    ''' <summary>
    ''' Suggests the next sequential name from the count of regular presets plus one, padded to two
    ''' digits. With 3 regular presets the index is 4 and the name ends in " 04"; with 9 the index
    ''' is 10 and no zero is added. The latest-search entry does not affect the numbering.
    ''' </summary>
    Private Function GetPresetName()
        Dim presetName As String = String.Empty
        Dim index As Integer = PresetList.Where(Function(a) a.IsLatestSearchCondition = False).Count + 1

        If index > 9 Then
            presetName = String.Format("{0} {1}", My.Resources.DisplayTextPresetName, index.ToString())
        Else
            presetName = String.Format("{0} 0{1}", My.Resources.DisplayTextPresetName, index.ToString())
        End If
        Return presetName
    End Function

    ''' <summary>
    ''' Fills the display properties a preset's tooltip binds to. The date and camera rows appear
    ''' only when the stored flag is exactly "yes". The face, people and vehicle lists are cleared
    ''' and replaced on each call, so calling it again replaces the earlier rows instead of
    ''' appending to them.
    ''' </summary>
    Public Sub SetTooltipForPresetItem(presetItem As PresetItemViewModel)
        If presetItem Is Nothing Then Exit Sub

        If "yes".Equals(presetItem.PresetData.IncludeDatetime) Then
            ' Uses the current culture's short date pattern followed by its long time pattern
            ' (under en-US "M/d/yyyy h:mm:ss tt"), so the tooltip follows the user's regional
            ' settings.
            Dim shortDateTranformat As String = String.Intern($"{CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern} {CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern}")
            ' Builds a single "from ~ to" line; the leading colon follows a label that the view
            ' shows in front of it.
            presetItem.DateTimeSettingPresetItem = $": {presetItem.PresetData.DatetimePreset.DateFrom.ToString(shortDateTranformat)} ~ {presetItem.PresetData.DatetimePreset.DateTo.ToString(shortDateTranformat)}"
        Else
            presetItem.DateTimeSettingPresetItem = String.Empty
        End If

        If "yes".Equals(presetItem.PresetData.IncludeCamera) Then
            Dim tooltipCameraNotFound As String = String.Empty
            ' tooltipCameraNotFound starts empty and stays that way when no handler writes to it.
            RaiseEvent OnHandleGetTooltipCameraPresetItem(presetItem.PresetData.CameraSelectPreset, tooltipCameraNotFound)
            presetItem.CameraNotFoundTooltip = tooltipCameraNotFound
            ' The count is the number of cameras stored in the preset, whatever the handler
            ' reported as not found.
            presetItem.CameraSettingPresetItem = $" {presetItem.PresetData.CameraSelectPreset.Count} {My.Resources.Cameras}"
        Else
            presetItem.CameraSettingPresetItem = String.Empty
        End If

        'Face
        If presetItem.PresetData.FacePreset IsNot Nothing Then
            ' Visibility follows the stored control visibility. Rows are built only when the face
            ' filter was switched on; otherwise the list is replaced with an empty one so old rows
            ' disappear.
            presetItem.IsShowFacePresetSetting = presetItem.PresetData.FacePreset.IsFilterControlVisible
            If presetItem.PresetData.FacePreset.IsFilterControlTurnOn Then
                ' Clearing first empties anything still bound to the old collection; the reference
                ' is then swapped for a new collection built from the row list.
                If presetItem.FacePresetSettingList Is Nothing Then
                    presetItem.FacePresetSettingList = New ObservableCollection(Of SettingPresetItem)
                Else
                    presetItem.FacePresetSettingList.Clear()
                End If

                Dim facePresetSettingList = SetFacePresetSetting(presetItem.PresetData)
                If facePresetSettingList IsNot Nothing Then
                    presetItem.FacePresetSettingList = New ObservableCollection(Of SettingPresetItem)(facePresetSettingList)
                End If
            Else
                presetItem.FacePresetSettingList = New ObservableCollection(Of SettingPresetItem)
            End If
        End If

        'People
        If presetItem.PresetData.PeoplePreset IsNot Nothing Then
            ' People rows are built whenever PeoplePreset exists, with no turned-on check, unlike
            ' the face section.
            presetItem.IsShowPeoplePresetSetting = presetItem.PresetData.PeoplePreset.IsFilterControlVisible

            If presetItem.PeoplePresetSettingList Is Nothing Then
                presetItem.PeoplePresetSettingList = New ObservableCollection(Of SettingPresetItem)
            Else
                presetItem.PeoplePresetSettingList.Clear()
            End If

            ' Takes the whole preset data because gender, age, clothing and accessory presets are
            ' held outside PeoplePreset.
            Dim peoplePresetSettingList = SetPeoplePresetSetting(presetItem.PresetData)
            If peoplePresetSettingList IsNot Nothing Then
                presetItem.PeoplePresetSettingList = New ObservableCollection(Of SettingPresetItem)(peoplePresetSettingList)
            End If
        End If

        'Vehicle
        If presetItem.PresetData.VehiclePreset IsNot Nothing Then
            ' On failure SetVehiclePresetSetting returns an empty list rather than Nothing, so the
            ' vehicle section just shows no rows.
            presetItem.IsShowVehiclePresetSetting = presetItem.PresetData.VehiclePreset.IsFilterControlVisible

            If presetItem.VehiclePresetSettingList Is Nothing Then
                presetItem.VehiclePresetSettingList = New ObservableCollection(Of SettingPresetItem)
            Else
                presetItem.VehiclePresetSettingList.Clear()
            End If

            ' Vehicle rows come from VehiclePreset alone, unlike the people rows.
            Dim vehiclePresetSettingList = SetVehiclePresetSetting(presetItem.PresetData.VehiclePreset)
            If vehiclePresetSettingList IsNot Nothing Then
                presetItem.VehiclePresetSettingList = New ObservableCollection(Of SettingPresetItem)(vehiclePresetSettingList)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds up to three rows: similarity as a percentage, then a search-type row for image search
    ''' and another for watchlist search. If both flags are set, both search-type rows appear in
    ''' that order. FacePreset and FaceMatchingItem1 must be set; the caller checks only FacePreset.
    ''' </summary>
    Public Function SetFacePresetSetting(presetData As UserPresetData) As List(Of SettingPresetItem)
        Dim result As New List(Of SettingPresetItem)
        Dim presetSettingItem As SettingPresetItem = Nothing
        'Similarity
        If Not String.IsNullOrEmpty(presetData.FacePreset.ItemSimilarity) Then
            ' A stored similarity of "80" shows as "80%"; the text is not parsed, so whatever is
            ' stored is shown with a percent sign after it.
            presetSettingItem = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextFaceSimilarityTooltip}: ", .ContentText = $"{presetData.FacePreset.ItemSimilarity}%", .HasContent = True}
            result.Add(presetSettingItem)
        End If
        'Search by picture
        If presetData.FacePreset.FaceMatchingItem1.IsSearchByImage Then
            presetSettingItem = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextFaceSearchType}: ", .ContentText = My.Resources.DisplayTextFacePicture, .HasContent = True}
            result.Add(presetSettingItem)
        End If
        'Search by watchlist
        If presetData.FacePreset.FaceMatchingItem1.IsSearchByMachingListId Then
            presetSettingItem = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextFaceSearchType}: ", .ContentText = My.Resources.WatchlistItemsTitle, .HasContent = True}
            result.Add(presetSettingItem)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Collects one row per people attribute in a fixed order: gender, age, hair, tops, bottoms,
    ''' glasses, beard, mask, direction, then other features. Each helper returns Nothing when it
    ''' has nothing to show, so a missing attribute leaves no empty row.
    ''' </summary>
    Public Function SetPeoplePresetSetting(presetData As UserPresetData) As List(Of SettingPresetItem)
        Dim result As New List(Of SettingPresetItem)
        Dim presetSettingItem As SettingPresetItem

        'Gender
        presetSettingItem = GetGenderPresetSetting(presetData.GenderPreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Age
        presetSettingItem = GetAgePresetSetting(presetData.AgePreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Hair
        presetSettingItem = GetHairPresetSetting(presetData.HairPreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Upper
        presetSettingItem = GetUpperPresetSetting(presetData.UpperPreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Lower
        presetSettingItem = GetLowerPresetSetting(presetData.LowerPreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Glasses
        presetSettingItem = GetGlassesPresetSetting(presetData.GlassesPreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Beard
        presetSettingItem = GetBeardPresetSetting(presetData.BeardPreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Mask
        presetSettingItem = GetMaskPresetSetting(presetData.FaceMaskPreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Movement direction
        presetSettingItem = GetDirectionPresetSetting(presetData.PeoplePreset.ItemDirectionSelectList)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If

        'Feature
        presetSettingItem = GetFeaturePeoplePresetSetting(presetData.PeoplePreset)
        If presetSettingItem IsNot Nothing Then
            result.Add(presetSettingItem)
        End If


        Return result
    End Function

    ''' <summary>
    ''' Maps the eight stored position codes to localized direction text and joins them with ", ".
    ''' Unknown codes are dropped, so ["top-middle", "unknown"] gives one up-direction entry.
    ''' Returns Nothing for a null or empty list, or when no code matched, so the caller adds no
    ''' row.
    ''' </summary>
    Private Function GetDirectionPresetSetting(directionPresets As List(Of String)) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        If directionPresets Is Nothing OrElse directionPresets.Count <= 0 Then Return result

        Dim directionList = New List(Of String)
        For Each direction In directionPresets
            Select Case direction
                Case "upper-left-corner"
                    directionList.Add(My.Resources.LeftUpDirectionValue)
                Case "middle-left"
                    directionList.Add(My.Resources.LeftDirectionValue)
                Case "lower-left-corner"
                    directionList.Add(My.Resources.LeftDownDirectionValue)
                Case "top-middle"
                    directionList.Add(My.Resources.UpDirectionValue)
                Case "bottom-middle"
                    directionList.Add(My.Resources.DownDirectionValue)
                Case "upper-right-corner"
                    directionList.Add(My.Resources.RightUpDirectionValue)
                Case "middle-right"
                    directionList.Add(My.Resources.RightDirectionValue)
                Case "lower-right-corner"
                    directionList.Add(My.Resources.RightDownDirectionValue)
            End Select
        Next

        If directionList.Count > 0 Then
            result = New SettingPresetItem With {.Title = $"{My.Resources.MovingDirection}: ", .ContentText = String.Join(", ", directionList), .HasContent = True}
        End If

        Return result
    End Function

    ''' <summary>
    ''' Puts the recognizable-face and black-and-white-only flags into a single "others" row; only
    ''' the exact lowercase "yes" counts as set.
    ''' </summary>
    Private Function GetFeaturePeoplePresetSetting(peoplePreset As PeopleItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        If peoplePreset Is Nothing Then Return result

        Dim featureList = New List(Of String)
        'Recognizable face
        If "yes".Equals(peoplePreset.RecognizableFace) Then
            featureList.Add(My.Resources.DisplayTextRecognizableFaceOnly)
        End If

        'black or white Image
        If "yes".Equals(peoplePreset.ColorOnlyImage) Then
            featureList.Add(My.Resources.DisplayTextWithBlackWhiteImageOnly)
        End If

        If featureList.Count > 0 Then
            result = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextOthers}: ", .ContentText = String.Join(", ", featureList), .HasContent = True}
        End If

        Return result
    End Function

    ''' <summary>
    ''' Each entry is compared with the enum member names Male and Female from
    ''' Constants.GenderValue, so stored strings must match those names exactly, case included;
    ''' other values are ignored.
    ''' </summary>
    Private Function GetGenderPresetSetting(genderPreset As GenderItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing
        Dim settingList As List(Of String)

        If genderPreset Is Nothing OrElse genderPreset.ItemSelectList.Count <= 0 Then Return result

        settingList = New List(Of String)
        For Each settingItem In genderPreset.ItemSelectList
            If (settingItem = Constants.GenderValue.Male.ToString) Then
                settingList.Add(My.Resources.DisplayTextGenderMale)
            ElseIf settingItem = Constants.GenderValue.Female.ToString() Then
                settingList.Add(My.Resources.DisplayTextGenderFemale)
            End If
        Next

        If settingList.Count > 0 Then
            result = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextGender}: ", .ContentText = String.Join(", ", settingList), .HasContent = True}
        End If

        Return result
    End Function

    ''' <summary>
    ''' Age codes are fixed bucket strings mapped to localized labels, kept in stored order; an
    ''' unrecognized bucket is skipped.
    ''' </summary>
    Private Function GetAgePresetSetting(agePreset As AgeItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing
        Dim settingList As List(Of String)

        If agePreset Is Nothing OrElse agePreset.ItemSelectList.Count <= 0 Then Return result

        settingList = New List(Of String)
        For Each settingItem In agePreset.ItemSelectList
            Select Case settingItem
                Case "0-10"
                    settingList.Add(My.Resources.DisplayTextChildAge)
                Case "11-20"
                    settingList.Add(My.Resources.DisplayTextYoungAdultAge)
                Case "21-60"
                    settingList.Add(My.Resources.DisplayTextAdultAge)
                Case "61+"
                    settingList.Add(My.Resources.DisplayTextSeniorAge)
            End Select
        Next

        ' Built only when at least one code matched.
        If settingList.Count > 0 Then
            result = New SettingPresetItem With {.Title = $"{My.Resources.FeatureAgesTitlte}: ", .ContentText = String.Join(", ", settingList), .HasContent = True}
        End If

        Return result
    End Function

    ''' <summary>
    ''' Hair type and hair colour go into one row: types as joined text, colours as ColorContentItem
    ''' entries that all carry the same exclude flag. Unlike tops and bottoms, colour entries are
    ''' looked up whole, so an entry containing "+" finds no colour and is dropped. Any exception is
    ''' logged and the hair row is left out.
    ''' </summary>
    Private Function GetHairPresetSetting(hairPreset As HairItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        Try
            If hairPreset Is Nothing Then Return result

            Dim settingTypeList As New List(Of String)
            Dim settingColorList As New List(Of ColorContentItem)

            'Hair type
            If hairPreset.ItemSelectList IsNot Nothing AndAlso hairPreset.ItemSelectList.Count > 0 Then
                For Each settingItem In hairPreset.ItemSelectList
                    Select Case settingItem
                        Case "long-hair"
                            settingTypeList.Add(My.Resources.DisplayTextLongHair)
                        Case "short-hair"
                            settingTypeList.Add(My.Resources.DisplayTextShortHair)
                        Case "hat"
                            ' "hat" is shown with the no-hair text.
                            settingTypeList.Add(My.Resources.DisplayTextNoHair)
                    End Select
                Next
            End If

            'Hair color
            If hairPreset.ItemColorSelectList IsNot Nothing AndAlso hairPreset.ItemColorSelectList.Count > 0 Then
                ' A single exclude flag from the preset applies to every colour in the list, not
                ' to each colour separately.
                Dim isExcludeColor As Boolean = IIf("yes".Equals(hairPreset.ExcludeColorSelect), True, False)
                For Each settingItem In hairPreset.ItemColorSelectList
                    Dim colorName As String = GetColorNameText(settingItem)
                    If Not String.IsNullOrEmpty(colorName) Then
                        settingColorList.Add(New ColorContentItem With {.ColorName = colorName,
                                                                        .IsExcludeColor = isExcludeColor})
                    End If
                Next
            End If

            If settingTypeList.Count > 0 OrElse settingColorList.Count > 0 Then
                result = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextHair}: ", .HasContent = True}
                If settingTypeList.Count > 0 Then
                    result.ContentText = String.Join(", ", settingTypeList)
                End If
                If settingColorList.Count > 0 Then
                    result.ColorItems = New ObservableCollection(Of ColorContentItem)(settingColorList)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Works like hair, except that colour entries may take a "+" form. Only the part before the
    ''' first "+" is mapped. A plain entry carries the preset's exclude flag, while a "+" entry
    ''' carries the include-similar flag instead and keeps the default exclude value. Any exception
    ''' is logged and the tops row is left out.
    ''' </summary>
    Private Function GetUpperPresetSetting(upperPreset As UpperItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        Try
            If upperPreset Is Nothing Then Return result

            Dim settingTypeList As New List(Of String)
            Dim settingColorList As New List(Of ColorContentItem)
            'Upper type
            If upperPreset.ItemSelectList IsNot Nothing AndAlso upperPreset.ItemSelectList.Count > 0 Then
                For Each settingItem In upperPreset.ItemSelectList
                    Select Case settingItem
                        Case "short-sleeves"
                            settingTypeList.Add(My.Resources.DisplayTextShortShirt)
                        Case "long-sleeves"
                            settingTypeList.Add(My.Resources.DisplayTextLongShirt)
                    End Select
                Next
            End If
            'Upper color
            If upperPreset.ItemColorSelectList IsNot Nothing AndAlso upperPreset.ItemColorSelectList.Count > 0 Then
                Dim isExcludeColor As Boolean = IIf("yes".Equals(upperPreset.ExcludeColorSelect), True, False)
                Dim isInCludeSimilarColor As Boolean = IIf("yes".Equals(upperPreset.IncludeSimilarSelect), True, False)
                For Each colorItem In upperPreset.ItemColorSelectList
                    ' Split returns a one-element array when there is no "+", so a count of 1
                    ' means a plain colour code.
                    Dim splitItem = Split(colorItem, "+")
                    If splitItem.Count = 1 Then
                        Dim colorName As String = GetColorNameText(splitItem(0))
                        If Not String.IsNullOrEmpty(colorName) Then
                            settingColorList.Add(New ColorContentItem With {.ColorName = colorName,
                                                                                .IsExcludeColor = isExcludeColor})
                        End If
                    Else
                        Dim colorName As String = GetColorNameText(splitItem(0))
                        If Not String.IsNullOrEmpty(colorName) Then
                            settingColorList.Add(New ColorContentItem With {.ColorName = colorName,
                                                                                .IsInCludeSimilarColor = isInCludeSimilarColor})
                        End If
                    End If

                Next
            End If

            If settingTypeList.Count > 0 OrElse settingColorList.Count > 0 Then
                result = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextTops}: ", .HasContent = True}
                If settingTypeList.Count > 0 Then
                    result.ContentText = String.Join(", ", settingTypeList)
                End If
                If settingColorList.Count > 0 Then
                    result.ColorItems = New ObservableCollection(Of ColorContentItem)(settingColorList)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same handling as tops, applied to pants length and bottom colours; any exception is logged
    ''' and Nothing is returned, so no bottoms row appears.
    ''' </summary>
    Private Function GetLowerPresetSetting(lowerPreset As LowerItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        Try
            If lowerPreset Is Nothing Then Return result

            Dim settingTypeList As New List(Of String)
            Dim settingColorList As New List(Of ColorContentItem)
            'Lower type
            If lowerPreset.ItemSelectList.Count > 0 Then
                For Each settingItem In lowerPreset.ItemSelectList
                    Select Case settingItem
                        Case "long"
                            settingTypeList.Add(My.Resources.DisplayTextLongPants)
                        Case "short"
                            settingTypeList.Add(My.Resources.DisplayTextShortPants)
                    End Select
                Next
            End If
            'Lower color
            If lowerPreset.ItemColorSelectList.Count > 0 Then
                Dim isExcludeColor As Boolean = IIf("yes".Equals(lowerPreset.ExcludeColorSelect), True, False)
                Dim isInCludeSimilarColor As Boolean = IIf("yes".Equals(lowerPreset.IncludeSimilarSelect), True, False)
                For Each colorItem In lowerPreset.ItemColorSelectList
                    Dim splitItem = Split(colorItem, "+")
                    If splitItem.Count = 1 Then
                        Dim colorName As String = GetColorNameText(splitItem(0))
                        If Not String.IsNullOrEmpty(colorName) Then
                            settingColorList.Add(New ColorContentItem With {.ColorName = colorName,
                                                                                .IsExcludeColor = isExcludeColor})
                        End If
                    Else
                        Dim colorName As String = GetColorNameText(splitItem(0))
                        If Not String.IsNullOrEmpty(colorName) Then
                            settingColorList.Add(New ColorContentItem With {.ColorName = colorName,
                                                                                .IsInCludeSimilarColor = isInCludeSimilarColor})
                        End If
                    End If
                Next
            End If

            If settingTypeList.Count > 0 OrElse settingColorList.Count > 0 Then
                result = New SettingPresetItem With {.Title = $"{My.Resources.FeatureBottoms}: ", .HasContent = True}
                If settingTypeList.Count > 0 Then
                    result.ContentText = String.Join(", ", settingTypeList)
                End If
                If settingColorList.Count > 0 Then
                    result.ColorItems = New ObservableCollection(Of ColorContentItem)(settingColorList)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            result = Nothing
        End Try


        Return result
    End Function

    ''' <summary>
    ''' "yes" and "none" map to with and without texts; if both are selected, both are joined in
    ''' stored order. Returns Nothing for a null list or when no entry is recognized.
    ''' </summary>
    Private Function GetGlassesPresetSetting(glassesPreset As GlassesItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        If glassesPreset Is Nothing OrElse glassesPreset.ItemSelectList Is Nothing Then Return result
        Dim settingList As New List(Of String)
        For Each settingItem In glassesPreset.ItemSelectList
            Select Case settingItem
                Case "yes"
                    settingList.Add(My.Resources.DisplayTextSungGlasses)
                Case "none"
                    settingList.Add(My.Resources.DisplayTextNoGlasses)
            End Select
        Next

        If settingList.Count > 0 Then
            result = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextSungGlasses}: ", .ContentText = String.Join(", ", settingList), .HasContent = True}
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same yes/none mapping as glasses, using the beard texts.
    ''' </summary>
    Private Function GetBeardPresetSetting(beardPreset As BeardItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        If beardPreset Is Nothing OrElse beardPreset.ItemSelectList Is Nothing Then Return result
        Dim settingList As New List(Of String)
        For Each settingItem In beardPreset.ItemSelectList
            Select Case settingItem
                Case "yes"
                    settingList.Add(My.Resources.DisplayTextBeard)
                Case "none"
                    settingList.Add(My.Resources.DisplayTextNoBeard)
            End Select
        Next

        If settingList.Count > 0 Then
            result = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextBeard}: ", .ContentText = String.Join(", ", settingList), .HasContent = True}
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same yes/none mapping as glasses, using the mask texts.
    ''' </summary>
    Private Function GetMaskPresetSetting(maskPreset As FaceMaskItemPreset) As SettingPresetItem
        Dim result As SettingPresetItem = Nothing

        If maskPreset Is Nothing OrElse maskPreset.ItemSelectList Is Nothing Then Return result
        Dim settingList As New List(Of String)
        For Each settingItem In maskPreset.ItemSelectList
            Select Case settingItem
                Case "yes"
                    settingList.Add(My.Resources.DisplayTextMask)
                Case "none"
                    settingList.Add(My.Resources.DisplayTextNoMask)
            End Select
        Next

        If settingList.Count > 0 Then
            result = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextMask}: ", .ContentText = String.Join(", ", settingList), .HasContent = True}
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds up to four vehicle rows in order: type, colour, direction, then black-and-white only.
    ''' Each row appears only when it has content. On any exception the partial list is discarded
    ''' and an empty list is returned.
    ''' </summary>
    Private Function SetVehiclePresetSetting(vehiclePreset As VehicleItemPreset) As List(Of SettingPresetItem)
        Dim result As New List(Of SettingPresetItem)

        Try
            If vehiclePreset Is Nothing Then Return result

            'Vehicle Type
            If vehiclePreset.ItemSelectList IsNot Nothing Then
                Dim settingTypeList As New List(Of String)
                For Each settingItem In vehiclePreset.ItemSelectList
                    Select Case settingItem
                        Case "sedan"
                            settingTypeList.Add(My.Resources.VehicleSedanName)
                        Case "van"
                            settingTypeList.Add(My.Resources.VanVehicleName)
                        Case "suv"
                            settingTypeList.Add(My.Resources.VehicleSUVName)
                        Case "truck"
                            settingTypeList.Add(My.Resources.VehicleTruckName)
                        Case "bus"
                            settingTypeList.Add(My.Resources.VehicleBusName)
                        Case "pickup"
                            settingTypeList.Add(My.Resources.VehiclePickUpTruckName)
                        Case "two-wheels"
                            settingTypeList.Add(My.Resources.TwoWheelsVehicleName)
                    End Select
                Next
                If settingTypeList.Count > 0 Then
                    result.Add(New SettingPresetItem With {.Title = $"{My.Resources.Type}: ", .ContentText = String.Join(", ", settingTypeList), .HasContent = True})
                End If
            End If

            'Vehicle Color
            If vehiclePreset.ItemColorSelectList IsNot Nothing Then
                Dim settingColorList As New List(Of ColorContentItem)
                ' Colour handling mirrors tops and bottoms: plain entries carry the exclude flag,
                ' and "+" entries carry the include-similar flag.
                Dim isExcludeColor As Boolean = IIf("yes".Equals(vehiclePreset.ExcludeColorSelect), True, False)
                Dim isIncludeSimilarColor As Boolean = IIf("yes".Equals(vehiclePreset.IncludeSimilarSelect), True, False)
                For Each colorItem In vehiclePreset.ItemColorSelectList
                    Dim splitItem = Split(colorItem, "+")
                    If splitItem.Count = 1 Then
                        Dim colorName As String = GetColorNameText(splitItem(0))
                        If Not String.IsNullOrEmpty(colorName) Then
                            settingColorList.Add(New ColorContentItem With {.ColorName = colorName,
                                                                                .IsExcludeColor = isExcludeColor})

                        End If
                    Else
                        Dim colorName As String = GetColorNameText(splitItem(0))
                        If Not String.IsNullOrEmpty(colorName) Then
                            settingColorList.Add(New ColorContentItem With {.ColorName = colorName,
                                                                                .IsInCludeSimilarColor = isIncludeSimilarColor})
                        End If
                    End If
                Next

                If settingColorList.Count > 0 Then
                    ' The colour row carries only ColorItems and no ContentText.
                    Dim presetSettingItem As New SettingPresetItem With {.Title = $"{My.Resources.Color}: ", .HasContent = True}
                    presetSettingItem.ColorItems = New ObservableCollection(Of ColorContentItem)(settingColorList)
                    result.Add(presetSettingItem)
                End If
            End If

            'Vehicle Direction
            If vehiclePreset.ItemDirectionSelectList IsNot Nothing AndAlso vehiclePreset.ItemDirectionSelectList.Count > 0 Then
                ' Reuses the people direction mapper, which returns Nothing when no code is
                ' recognized, so no empty row is added.
                Dim presetSettingItem = GetDirectionPresetSetting(vehiclePreset.ItemDirectionSelectList)
                If presetSettingItem IsNot Nothing Then
                    result.Add(presetSettingItem)
                End If
            End If

            'Black Or White Color
            If "yes".Equals(vehiclePreset.ColorOnlyImage) Then
                Dim presetSettingItem As SettingPresetItem = New SettingPresetItem With {.Title = $"{My.Resources.DisplayTextOthers}: ", .ContentText = My.Resources.DisplayTextWithBlackWhiteImageOnly, .HasContent = True}
                result.Add(presetSettingItem)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            result = New List(Of SettingPresetItem)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Maps stored colour codes (the ColorValue enum member names) to System.Drawing known-colour
    ''' names. Several use a nearby shade: brown becomes SaddleBrown, purple DarkViolet, pink
    ''' HotPink and red OrangeRed. An unknown code returns String.Empty, which every caller checks
    ''' with IsNullOrEmpty and skips.
    ''' </summary>
    Private Function GetColorNameText(colorName As String) As String
        Dim result As String = String.Empty
        Select Case colorName
            Case Constants.ColorValue.black.ToString()
                result = Color.Black.Name
            Case Constants.ColorValue.gray.ToString()
                result = Color.Gray.Name
            Case Constants.ColorValue.white.ToString()
                result = Color.White.Name
            Case Constants.ColorValue.brown.ToString
                result = Color.SaddleBrown.Name
            Case Constants.ColorValue.orange.ToString
                result = Color.Orange.Name
            Case Constants.ColorValue.yellow.ToString
                result = Color.Yellow.Name
            Case Constants.ColorValue.green.ToString()
                result = Color.Green.Name
            Case Constants.ColorValue.blue.ToString()
                result = Color.Blue.Name
            Case Constants.ColorValue.purple.ToString()
                result = Color.DarkViolet.Name
            Case Constants.ColorValue.pink.ToString()
                result = Color.HotPink.Name
            Case Constants.ColorValue.red.ToString
                result = Color.OrangeRed.Name
            Case Constants.ColorValue.gold.ToString()
                result = Color.Gold.Name
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Save is disabled when the name is blank or whitespace, or when date, cameras and filter
    ''' controls are all excluded. For example, a name "Preset 02" with both switches off is enabled
    ''' only if the handler reports filter content; with a blank name saving is disabled whatever
    ''' the switches say. If the handler throws, the error is logged and the button keeps its
    ''' previous state.
    ''' </summary>
    Public Sub ChangeStatusSaveButton()
        Dim isEnableSaveFilterControl As Boolean
        Try
            RaiseEvent OnHandleGetStatusFilterControl(isEnableSaveFilterControl)
            If String.IsNullOrWhiteSpace(PresetNameSetting) OrElse (IsIncludeCameras = False AndAlso IsIncludeDateTime = False AndAlso isEnableSaveFilterControl = False) Then
                IsEnableSaveButton = False
            Else
                IsEnableSaveButton = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the tooltip flag on each preset whose trimmed name equals the given name exactly, case
    ''' included, and clears it on every other preset, so showing one tooltip hides the rest.
    ''' Presets with no name are always cleared.
    ''' </summary>
    Public Sub DisplayTooltipPresetName(presetName As String)
        Try
            If PresetList IsNot Nothing Then
                For Each preset In PresetList
                    If preset.PresetName IsNot Nothing AndAlso preset.PresetName.Trim().Equals(presetName.Trim()) Then
                        preset.IsDisplayTooltip = True
                    Else
                        preset.IsDisplayTooltip = False
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Once set, later Dispose calls skip the cleanup.
    ''' </summary>
    Private _DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposes every preset and the cached settings object, then drops the references; setting
        ' PresetList to Nothing raises PropertyChanged, so bindings see the list go away.
        If Not Me._DisposedValue Then
            If disposing Then
                If Me.PresetList IsNot Nothing Then
                    For Each preset In PresetList
                        preset.Dispose()
                    Next
                    PresetList.Clear()
                    PresetList = Nothing
                End If

                If _PresetSetting IsNot Nothing Then
                    _PresetSetting.Dispose()
                    _PresetSetting = Nothing
                End If
            End If
        End If
        ' The object is marked disposed even when disposing is False, a case in which no managed
        ' cleanup runs.
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Saving User Preferences"
    ''' <summary>
    ''' Holds the settings object used by the most recent SaveSettingConfig; each save resets it,
    ''' and Dispose releases it.
    ''' </summary>
    Private _PresetSetting As PresetSetting
    ''' <summary>
    ''' Central save path. It takes PluginConfigUtils.PresetSettings, or a new object when none is
    ''' loaded, and finds the entry whose Username equals the current user, creating one if needed.
    ''' OnHandleSetPresetItem edits that entry, which is added to UserList when no trimmed name
    ''' matches. The whole settings object is then serialized with Json.NET and saved under a fixed
    ''' setting ID. As an Async Sub it cannot be awaited, and its exceptions are only logged.
    ''' </summary>
    Private Async Sub SaveSettingConfig(Optional isDeletePreset As Boolean = False, Optional isLastestConditionSearch As Boolean = False)
        Try
            Dim currentUser As String

            Dim settingInfoList As New List(Of SettingInfo)

            'Clear all user settings before save new data to config
            _PresetSetting = Nothing

            Dim userSettingPreset As UserPresetSetting = Nothing

            currentUser = ASM300Service.CurrentUser()

            If PluginConfigUtils.PresetSettings IsNot Nothing Then
                _PresetSetting = PluginConfigUtils.PresetSettings
                userSettingPreset = _PresetSetting.UserList.FirstOrDefault(Function(a) a.Username.Equals(currentUser))
            Else
                _PresetSetting = New PresetSetting
            End If

            If userSettingPreset Is Nothing Then
                userSettingPreset = New UserPresetSetting
            End If

            ' A latest-search save always uses the fixed resource name, so each snapshot is handed
            ' to the handler under the same name.
            Dim presetName As String = IIf(isLastestConditionSearch, My.Resources.DisplayTextLatestSearchCondition, Me.PresetNameSetting)

            RaiseEvent OnHandleSetPresetItem(userSettingPreset, presetName, isDeletePreset, isLastestConditionSearch)

            If userSettingPreset IsNot Nothing Then
                ' Only a user with no matching trimmed name is appended; an existing user's entry
                ' is left for the handler to have edited in place.
                If (Not _PresetSetting.UserList.Where(Function(a) a.Username.Trim().Equals(currentUser.Trim())).Any()) Then
                    userSettingPreset.Username = currentUser
                    _PresetSetting.UserList.Add(userSettingPreset)
                End If

                settingInfoList.Add(New SettingInfo() With
                                        {
                                            .SettingID = New Guid("b7d27780-6e25-4048-ab7a-61bdd1da0598"),
                                            .PluginID = PluginDefinitions.PluginID,
                                            .CharData = JsonConvert.SerializeObject(_PresetSetting)
                                        }) 'Serialize data with json from cache and push to config'
            End If

            ' The name box is cleared only after a successful save of a named preset;
            ' latest-search snapshots leave what the user typed.
            If (Await ASMPluginSetting.SaveSettingsAsync(settingInfoList, True)) AndAlso Not isLastestConditionSearch Then
                PresetNameSetting = String.Empty
            End If

        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the color-only-image flag to "no" on every stored preset of every user, saves the whole
    ''' settings object under the same setting ID, and on success writes the running assembly
    ''' version to the registry value "LatestVersionOfPlugin". When no settings are loaded, an empty
    ''' list is still passed to the save call. Every stored preset must have PeoplePreset and
    ''' VehiclePreset; otherwise the loop throws and the error is logged without saving.
    ''' </summary>
    Private Async Sub UpdateSettingConfig()
        Try
            Dim settingInfoList As New List(Of SettingInfo)
            Dim settingConfig As PresetSetting = Nothing
            Dim currentUser As String = ASM300Service.CurrentUser()

            If PluginConfigUtils.PresetSettings IsNot Nothing Then
                settingConfig = PluginConfigUtils.PresetSettings 'Map to current user data
                For Each _userSetting In settingConfig.UserList
                    For Each _individualPreset In _userSetting.PresetData
                        _individualPreset.PeoplePreset.ColorOnlyImage = "no"
                        _individualPreset.VehiclePreset.ColorOnlyImage = "no"
                    Next
                Next

                ' Uses the same setting GUID as SaveSettingConfig, so this replaces the same
                ' stored record.
                settingInfoList.Add(New SettingInfo() With
                                        {
                                            .SettingID = Guid.Parse("b7d27780-6e25-4048-ab7a-61bdd1da0598"),
                                            .PluginID = PluginDefinitions.PluginID,
                                            .CharData = JsonConvert.SerializeObject(settingConfig)
                                        }) 'Serialize data with json from cache and push to config'
            End If

            If (Await ASMPluginSetting.SaveSettingsAsync(settingInfoList)) Then
                Utilities.VISetRegistryValue("LatestVersionOfPlugin", Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString, "LatestVersionOfPlugin")
            End If

        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


#End Region

End Class
