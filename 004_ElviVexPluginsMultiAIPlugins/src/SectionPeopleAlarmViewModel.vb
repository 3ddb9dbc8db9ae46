' Builds and maintains the People alarm filter list. It fetches the watchlist through RequestAPI
' and turns each matching list into a checkable PeopleAlarmEventItem with images, an optional
' expiry date and tooltip detail rows. It also keeps the user's check marks across refreshes.
' GetDetailPeopleMatching turns the raw attribute strings (status, gender, age, hair, garments,
' accessories) into localized title/content rows, with display color names and exclusion flags.
' The MatchingListId values of checked items are what gets written into a past-event preset and
' later handed back to restore the selection. Failures in fetching or in building tooltip rows are
' logged, not thrown.
Imports System.Collections.ObjectModel
Imports System.Reflection


<Serializable>
Public Class SectionPeopleAlarmViewModel
    Inherits SectionAlarmEvent

    Private _PeopleAlarmViewModel As PeopleAlarmViewModel
    Public Property PeopleAlarmViewModel As PeopleAlarmViewModel
        Get
            Return _PeopleAlarmViewModel
        End Get
        Set(ByVal value As PeopleAlarmViewModel)
            _PeopleAlarmViewModel = value
        End Set
    End Property

    Private _PeopleAlarmEventItem As PeopleAlarmEventItem
    Public Property PeopleAlarmEventItem As PeopleAlarmEventItem
        Get
            Return _PeopleAlarmEventItem
        End Get
        Set(value As PeopleAlarmEventItem)
            _PeopleAlarmEventItem = value
        End Set
    End Property

    ''' <summary>
    ''' Tags this section as People so the base class can tell it apart from the other alarm
    ''' sections.
    ''' </summary>
    Sub New()
        MyBase.New()
        SectionEventType = Constants.SystemType.People
    End Sub

    ''' <summary>
    ''' Rebuilds AlarmEventList from the watchlist response while keeping the user's selection. It
    ''' snapshots the checked items, clears the list, adds one item per matching list, and then
    ''' re-checks items whose MatchingListId was checked before.
    ''' </summary>
    Public Sub CreatePeopleAlarmEvent()
        Try
            ' Created lazily so the Where and Clear calls below work on the first refresh.
            If AlarmEventList Is Nothing Then
                AlarmEventList = New ObservableCollection(Of AlarmEventItem)
            End If
            ' ToList copies the checked items out, so the snapshot survives the Clear on the next
            ' line.
            Dim lstSelectedPeopleMatching As List(Of AlarmEventItem) = AlarmEventList.Where(Function(a) a.IsCheckedEvent).ToList
            AlarmEventList.Clear()
            Dim PeopleRequestGetAPI = New GetMatchingRequest
            Dim response As SectionPeopleGetResponse = RequestAPI.GetInstance.GetPeopleWatchlist(PeopleRequestGetAPI)

            ' Items are added only when the whole response chain is present and Status is exactly
            ' the lowercase string "true". Otherwise the list stays empty, and no saved selection
            ' can be re-applied.
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) AndAlso response.ResultBody IsNot Nothing AndAlso response.ResultBody.MatchingList IsNot Nothing Then
                For Each _PeopleMatching As SectionPeopleGetResponseItem In response.ResultBody.MatchingList
                    ' Every new item starts unchecked; check state is restored only by the
                    ' matching pass at the end of the method.
                    Dim _PeopleAlarmEventItem = New PeopleAlarmEventItem With {
                            .AlarmType = Constants.SystemType.People,
                            .EventItemName = _PeopleMatching.MatchingListName,
                            .MatchingListId = _PeopleMatching.matching_list_id,
                            .IsCheckedEvent = False,
                            .Cameras = _PeopleMatching.Cameras,
                            .MatchingListName = _PeopleMatching.MatchingListName,
                            .Gender = _PeopleMatching.Gender,
                            .Age = _PeopleMatching.Age,
                            .HairStyle = _PeopleMatching.HairStyle,
                            .HairColor = _PeopleMatching.HairColor,
                            .ExcludeHairColorSelect = _PeopleMatching.ExcludeHairColorSelect,
                            .Uppergarment = _PeopleMatching.UpperGarment,
                            .UpperColor = _PeopleMatching.UpperColor,
                            .ExcludeUpperColorSelect = _PeopleMatching.ExcludeUpperColorSelect,
                            .Lowergarment = _PeopleMatching.LowerGarment,
                            .LowerColor = _PeopleMatching.LowerColor,
                            .ExcludeLowerColorSelect = _PeopleMatching.ExcludeLowerColorSelect,
                            .Belongings = _PeopleMatching.Belongings,
                            .Sunglasses = _PeopleMatching.Sunglasses,
                            .Beard = _PeopleMatching.Beard,
                            .Daynight = _PeopleMatching.DayNight,
                            .Deletetype = _PeopleMatching.DeleteType,
                            .Facemask = _PeopleMatching.FaceMask,
                            .Matchingstatus = _PeopleMatching.MatchingStatus,
                            .Remarks = _PeopleMatching.Remarks,
                            .Similarity = _PeopleMatching.Similarity
                        }
                    ' Copies each image's ID, thumbnail key and person bounding box into the
                    ' item's PeopleImageList, which is left untouched when ImageIDList is Nothing
                    ' or empty.
                    If _PeopleMatching.ImageIDList IsNot Nothing AndAlso _PeopleMatching.ImageIDList.Count > 0 Then
                        For Each item In _PeopleMatching.ImageIDList
                            Dim _PeopleImageIDAlarm = New PeopleImageIDAlarm With {
                            .ImageID = item.ImageID,
                            .ThumbnailKey = item.ThumbnailKey,
                            .PeopleCoordinateX = item.PeopleCoordinateX,
                            .PeopleCoordinateY = item.PeopleCoordinateY,
                            .PeopleWidth = item.PeopleWidth,
                            .PeopleHeight = item.PeopleHeight
                            }
                            _PeopleAlarmEventItem.PeopleImageList.Add(_PeopleImageIDAlarm)
                        Next
                    End If
                    ' ExpiredDate keeps its default when the string is empty. A value CDate cannot
                    ' convert throws, and the outer Catch then logs it, leaving only the items
                    ' added so far and skipping the re-check pass.
                    If Not String.IsNullOrEmpty(_PeopleMatching.ExpireDate) Then _PeopleAlarmEventItem.ExpiredDate = CDate(_PeopleMatching.ExpireDate)
                    ' Can be Nothing if building the rows failed, which the next condition allows
                    ' for.
                    _PeopleAlarmEventItem.ItemContentTooltips = GetDetailPeopleMatching(_PeopleMatching)
                    ' The tooltip is shown when there is at least one detail row or when a
                    ' watchlist bitmap is already set on the item.
                    If (_PeopleAlarmEventItem.ItemContentTooltips IsNot Nothing AndAlso _PeopleAlarmEventItem.ItemContentTooltips.Count > 0) OrElse _PeopleAlarmEventItem.BitmapWatchlistItem IsNot Nothing Then
                        _PeopleAlarmEventItem.IsShowTooltip = True
                    End If
                    AlarmEventList.Add(_PeopleAlarmEventItem)
                Next

            End If

            MyBase.AddHandlerForAlarmEventItem()
            ' Restores selection by id. For example, if A was checked and the refreshed list holds
            ' A and C, A comes back checked and C stays unchecked; a checked id missing from the
            ' new response is dropped.
            For Each selItem In lstSelectedPeopleMatching
                For Each item In AlarmEventList
                    If selItem.MatchingListId = item.MatchingListId Then
                        item.IsCheckedEvent = True
                    End If
                Next
            Next

        Catch ex As Exception
            ' Swallowed after logging, so callers see whatever partial list was built.
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates removal of a filter entry to the base ClearFilterDataItem.
    ''' </summary>
    Public Sub RemoveFilterDataItem(filterDataItem As FilterDataItem)
        MyBase.ClearFilterDataItem(filterDataItem)
    End Sub

    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
    End Sub

    ''' <summary>
    ''' Builds the tooltip rows for one matching list in a fixed order: status, gender, age, hair,
    ''' tops, bottoms, sunglasses, beard, mask. Each row's Attributes names the source fields it
    ''' shows. Returns an empty collection when no field is set, and Nothing if an exception occurs.
    ''' </summary>
    Public Function GetDetailPeopleMatching(ByVal item As SectionPeopleGetResponseItem) As ObservableCollection(Of DetailPeopleMatchingItem)
        Dim _ItemContentTooltips As ObservableCollection(Of DetailPeopleMatchingItem) = Nothing
        Try
            _ItemContentTooltips = New ObservableCollection(Of DetailPeopleMatchingItem)

            Dim displayTextGender As String

            ' "enable" shows the On text; any other non-empty status shows Off.
            If Not String.IsNullOrEmpty(item.MatchingStatus) Then
                _ItemContentTooltips.Add(New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.DisplayTextMatchingStatus),
                            .Content = IIf("enable".Equals(item.MatchingStatus), My.Resources.Resources.DisplayTextFaceOn, My.Resources.Resources.DisplayTextFaceOff),
                            .Attributes = New List(Of String) From {"Matching_Status"}
                        })
            End If

            ' Gender values other than "male" or "female" fall back to the Unknown text, but a row
            ' is added only when Gender is non-empty.
            Select Case item.Gender
                Case "male"
                    displayTextGender = My.Resources.Resources.DisplayTextGenderMale
                Case "female"
                    displayTextGender = My.Resources.Resources.DisplayTextGenderFemale
                Case Else
                    displayTextGender = My.Resources.Resources.DisplayTextGenderUnknow
            End Select
            If Not String.IsNullOrEmpty(item.Gender) Then
                _ItemContentTooltips.Add(New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.DisplayTextGender),
                            .Content = displayTextGender,
                            .Attributes = New List(Of String) From {"gender"}
                        })
            End If

            ' Age is shown as the raw string with no translation.
            If Not String.IsNullOrEmpty(item.Age) Then
                _ItemContentTooltips.Add(New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.FeatureAgesTitlte),
                            .Content = item.Age,
                            .Attributes = New List(Of String) From {"age"}
                        })
            End If

            ' One hair row covers style and color together, so it is added when either is present.
            ' Its Content or ColorContent may stay unset when only the other field is given.
            If Not String.IsNullOrEmpty(item.HairStyle) OrElse Not String.IsNullOrEmpty(item.HairColor) Then
                Dim hair As New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.DisplayTextHair)
                        }
                If Not String.IsNullOrEmpty(item.HairStyle) Then

                    ' The Using block disposes the HairParam after its HairTypeList has been
                    ' copied and searched.
                    Using hairParam As New HairParam
                        Dim hairTypeItems = New List(Of HairTypeItem)(hairParam.HairTypeList)
                        ' A style missing from HairTypeList leaves Content as Nothing.
                        hair.Content = hairTypeItems.FirstOrDefault(Function(x) x.HairType.Equals(item.HairStyle))?.ToolTipText
                        hair.Attributes.Add("hair_style")
                    End Using
                End If

                If Not String.IsNullOrEmpty(item.HairColor) Then
                    ' Only brown is remapped, to SaddleBrown; any other hair color string is
                    ' passed through as the color name.
                    If item.HairColor = Constants.ColorValue.brown.ToString() Then
                        hair.ColorContent = Drawing.Color.SaddleBrown.Name
                    Else
                        hair.ColorContent = item.HairColor
                    End If

                    hair.Attributes.Add("hair_color")
                    ' Exclusion is set only for the exact string "yes", and is then also recorded
                    ' as the exclude_hair_color attribute.
                    If "yes".Equals(item.ExcludeHairColorSelect) Then
                        hair.IsExcludedItem = True
                        hair.Attributes.Add("exclude_hair_color")
                    Else
                        hair.IsExcludedItem = False
                    End If
                End If
                _ItemContentTooltips.Add(hair)
            End If
            ' Tops row built like the hair row, but with a larger color remap.
            If Not String.IsNullOrEmpty(item.UpperGarment) OrElse Not String.IsNullOrEmpty(item.UpperColor) Then
                Dim top As New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.DisplayTextTops)
                        }
                If Not String.IsNullOrEmpty(item.UpperGarment) Then

                    Using upperParam As New UpperParam
                        Dim upperTypeItems = New List(Of UpperTypeItem)(upperParam.UpperTypeList)
                        ' As with hair, a garment value missing from UpperTypeList leaves
                        ' Content as Nothing.
                        top.Content = upperTypeItems.FirstOrDefault(Function(x) x.UpperType.Equals(item.UpperGarment))?.ToolTipText
                        top.Attributes.Add("upper_garment")
                    End Using
                End If

                If Not String.IsNullOrEmpty(item.UpperColor) Then

                    ' Brown, purple, pink and red are swapped for SaddleBrown, DarkViolet, HotPink
                    ' and OrangeRed names; any other value is used as the color name unchanged.
                    Select Case item.UpperColor
                        Case Constants.ColorValue.brown.ToString()
                            top.ColorContent = Drawing.Color.SaddleBrown.Name
                        Case Constants.ColorValue.purple.ToString()
                            top.ColorContent = Drawing.Color.DarkViolet.Name
                        Case Constants.ColorValue.pink.ToString()
                            top.ColorContent = Drawing.Color.HotPink.Name
                        Case Constants.ColorValue.red.ToString()
                            top.ColorContent = Drawing.Color.OrangeRed.Name
                        Case Else
                            top.ColorContent = item.UpperColor
                    End Select

                    top.Attributes.Add("upper_color")
                    If "yes".Equals(item.ExcludeUpperColorSelect) Then
                        top.IsExcludedItem = True
                        top.Attributes.Add("exclude_upper_color")
                    Else
                        top.IsExcludedItem = False
                    End If
                End If
                _ItemContentTooltips.Add(top)
            End If
            ' Bottoms row mirrors the tops row: same color remap and the same "yes" exclusion
            ' rule.
            If Not String.IsNullOrEmpty(item.LowerGarment) OrElse Not String.IsNullOrEmpty(item.LowerColor) Then
                Dim lower As New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.FeatureBottoms)
                        }
                If Not String.IsNullOrEmpty(item.LowerGarment) Then

                    Using lowerParam As New LowerParam
                        Dim lowerTypeItems = New List(Of LowerTypeItem)(lowerParam.LowerTypeList)
                        ' As with hair, a garment value missing from LowerTypeList leaves
                        ' Content as Nothing.
                        lower.Content = lowerTypeItems.FirstOrDefault(Function(x) x.LowerType.Equals(item.LowerGarment))?.ToolTipText
                        lower.Attributes.Add("lower_garment")
                    End Using
                End If

                If Not String.IsNullOrEmpty(item.LowerColor) Then
                    Select Case item.LowerColor
                        Case Constants.ColorValue.brown.ToString()
                            lower.ColorContent = Drawing.Color.SaddleBrown.Name
                        Case Constants.ColorValue.purple.ToString()
                            lower.ColorContent = Drawing.Color.DarkViolet.Name
                        Case Constants.ColorValue.pink.ToString()
                            lower.ColorContent = Drawing.Color.HotPink.Name
                        Case Constants.ColorValue.red.ToString()
                            lower.ColorContent = Drawing.Color.OrangeRed.Name
                        Case Else
                            lower.ColorContent = item.LowerColor
                    End Select

                    lower.Attributes.Add("lower_color")
                    If "yes".Equals(item.ExcludeLowerColorSelect) Then
                        lower.IsExcludedItem = True
                        lower.Attributes.Add("exclude_lower_color")
                    Else
                        lower.IsExcludedItem = False
                    End If
                End If
                _ItemContentTooltips.Add(lower)
            End If

            ' Only "none" and "yes" produce a sunglasses row; any other non-empty value leaves the
            ' text empty and no row is added.
            If Not String.IsNullOrEmpty(item.Sunglasses) Then
                Dim displayTextSunglasses As String = String.Empty
                Select Case item.Sunglasses
                    Case "none"
                        displayTextSunglasses = My.Resources.Resources.DisplayTextNoGlasses
                    Case "yes"
                        displayTextSunglasses = My.Resources.Resources.DisplayTextSungGlasses
                End Select
                If Not String.IsNullOrEmpty(displayTextSunglasses) Then
                    _ItemContentTooltips.Add(New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.DisplayTextSungGlasses),
                            .Content = displayTextSunglasses,
                            .Attributes = New List(Of String) From {"sunglasses"}
                        })
                End If

            End If
            ' Same rule as sunglasses: values other than "none" or "yes" add no beard row.
            If Not String.IsNullOrEmpty(item.Beard) Then
                Dim displayTextBeard As String = String.Empty
                Select Case item.Beard
                    Case "none"
                        displayTextBeard = My.Resources.Resources.DisplayTextNoBeard
                    Case "yes"
                        displayTextBeard = My.Resources.Resources.DisplayTextBeard
                End Select
                If Not String.IsNullOrEmpty(displayTextBeard) Then
                    _ItemContentTooltips.Add(New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.DisplayTextBeard),
                            .Content = displayTextBeard,
                            .Attributes = New List(Of String) From {"beard"}
                        })
                End If
            End If
            ' Unlike sunglasses and beard, any non-empty FaceMask adds a row; a value other than
            ' "yes" or "none" gives it empty Content.
            If Not String.IsNullOrEmpty(item.FaceMask) Then
                Dim displayTextMask As String = String.Empty
                Select Case item.FaceMask
                    Case "yes"
                        displayTextMask = My.Resources.Resources.DisplayTextMask
                    Case "none"
                        displayTextMask = My.Resources.Resources.DisplayTextNoMask
                End Select
                _ItemContentTooltips.Add(New DetailPeopleMatchingItem With {
                            .Title = String.Format("{0}:", My.Resources.Resources.DisplayTextMask),
                            .Content = displayTextMask,
                            .Attributes = New List(Of String) From {"face_mask"}
                        })
            End If

        Catch ex As Exception
            ' Rows built before the failure are discarded; the caller gets Nothing.
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            _ItemContentTooltips = Nothing
        End Try
        Return _ItemContentTooltips

    End Function

    ''' <summary>
    ''' Prepares the list for the past-event tab by calling the base AddHandlerForAlarmEventItem and
    ''' decoding watchlist images.
    ''' </summary>
    Public Sub InitPeopleAlarmEventPastEventTab()
        MyBase.AddHandlerForAlarmEventItem()
        If AlarmEventList IsNot Nothing Then
            For Each item In AlarmEventList
                ' Decodes only when there is base64 data and no bitmap yet, so repeated calls do
                ' not decode the same image again.
                If Not String.IsNullOrEmpty(item.base64Watchlist) AndAlso item.BitmapWatchlistItem Is Nothing Then
                    item.BitmapWatchlistItem = BaseViewModel.Base64ToImage(item.base64Watchlist)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the MatchingListId of every checked item into the preset, in list order. If nothing
    ''' is checked or the list is missing or empty, the preset gets an empty list.
    ''' </summary>
    Public Sub AddNewPresetRegisteredPeopleSearch(ByRef userPresetData As PastEventUserPresetData)
        Dim lstKeywordString As List(Of String) = New List(Of String)
        userPresetData.PeoplePreset.MatchingListId = New List(Of String)
        If AlarmEventList IsNot Nothing AndAlso AlarmEventList.Count > 0 Then
            userPresetData.PeoplePreset.MatchingListId.Clear()
            For Each item In AlarmEventList.Where(Function(a) a.IsCheckedEvent).ToList

                lstKeywordString.Add(item.MatchingListId)
            Next
        End If
        ' Replaces the preset's list as a whole, so ids from an earlier save are not kept.
        userPresetData.PeoplePreset.MatchingListId = lstKeywordString
    End Sub

    ''' <summary>
    ''' Hands the ids saved by AddNewPresetRegisteredPeopleSearch to the base
    ''' PresetFilterItemSelectionChanged.
    ''' </summary>
    Public Sub RestorePresetPeopleSearch(presetData As PastEventUserPresetData)
        PresetFilterItemSelectionChanged(presetData.PeoplePreset.MatchingListId)
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class
