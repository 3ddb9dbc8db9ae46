' Builds an HTML summary of the current past-event search filters and manages saved search presets
' for the logged-in user. SetPresetByPresetName snapshots the date range, checked cameras and each
' category's visibility, on/off state and details into a PastEventUserPresetData.
' SetPresetForCurrentUser stores that snapshot in PresetList and then rewrites the user's
' persisted preset data from the whole list. LoadPreset turns the stored data back into list
' items, and RestorePresetByItem writes one preset back onto the camera list and the category
' models. Both the save path and the load path call SetTooltipForPresetItem before
' IsConfigurationHasChanged.
#Region "Imports"

Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Caching
Imports MediaControl.DateTimePicker
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.MultiAIPlugins.ModelView.ButtonExport
Imports ElviVex.Plugins.MultiAIPlugins.ModelView.PastEventAlarmEvents
Imports ElviVex.Plugins.MultiAIPlugins.ModelView.SearchForm
Imports ElviVex.Plugins.MultiAIPlugins.UserSettings

#End Region

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

#Region "YoutubeLinks"
    ''' <summary>
    ''' Adds one line per filter: the date range, the camera count, then each category's on/off
    ''' state and, when on, its checked types. The lines are joined with "&lt;br&gt;". The path
    ''' argument only fixes the folder that receives the "Image" subfolder; the returned img tags
    ''' use paths relative to that folder. Any exception is logged and the method returns Nothing,
    ''' so callers must handle Nothing.
    ''' </summary>
    Public Function GetEventMonitorInfo(path As String) As String
        Try
            Dim listInfo As New List(Of String)
            ' Joins the current culture's short date pattern and long time pattern with a space;
            ' in en-US this is "M/d/yyyy h:mm:ss tt". Both ends of the range use the same format.
            Dim datetimeFilterFormat As String =
                String.Intern($"{CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern} {CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern}")

            listInfo.Add(String.Format("{0}: {1} ~ {2}", My.Resources.DateTimeTitle,
                                       SearchTimePastEventModel.DateFrom.ToString(datetimeFilterFormat),
                                       SearchTimePastEventModel.DateTo.ToString(datetimeFilterFormat)))

            ' A camera whose IsChecked is unset counts as unchecked. With no camera checked, the
            ' line shows the label with no count.
            Dim nCameras As Integer = CameraServerItem.CameraInfoList.Where(
                                          Function(a As CameraViewModel) a.IsChecked.GetValueOrDefault()).Count()
            If nCameras > 0 Then
                ' The camera label appears both as the title and after the count, so three checked
                ' cameras give "Cameras: 3 Cameras".
                listInfo.Add(String.Format("{0}: {1} {2}", My.Resources.Cameras, nCameras, My.Resources.Cameras))
            Else
                listInfo.Add(String.Format("{0}: {1}", My.Resources.Cameras, String.Empty))
            End If

            ' --face
            If FacePastEventModel IsNot Nothing AndAlso FacePastEventModel.IsOnFilter Then
                ' The face filter adds an On line, then details that depend on the selected tab.
                ' Any tab other than the two handled below adds only the On line.
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextFilterItemFaceSearch,
                                           My.Resources.ToggleOnText))
                Select Case FacePastEventModel.SelectedFaceAlarmTab
                    Case SectionFaceAlarmTab.WatchlistAlarmTab
                        ' With no watchlist item or an empty MatchingListId, no image is written
                        ' and no img line is added.
                        If FacePastEventModel.WatchlistItem IsNot Nothing _
                            AndAlso Not String.IsNullOrEmpty(FacePastEventModel.WatchlistItem.MatchingListId) Then
                            ' The image is shown at a fixed 120 by 120 size.
                            Dim imgHtmlFormat As String = "<img src=""{0}"" width=""120"" height=""120"">"

                            ' This relative path is what the img tag references, so the HTML must
                            ' be opened from the directory of path for the image to resolve.
                            Dim strImageMatchingItem As String = String.Format(
                                "Image\{0}.jpg",
                                FacePastEventModel.WatchlistItem.MatchingListId)

                            ' This is the absolute file target. For path "C:\out\report.html" and
                            ' id "42", imgPath is "C:\out\Image\42.jpg" and the tag's src is
                            ' "Image\42.jpg".
                            Dim imgPath As String = String.Format("{0}\{1}",
                                     IO.Path.GetDirectoryName(path), strImageMatchingItem)

                            ' The fetch runs on a thread-pool task, and Wait blocks this thread
                            ' until it ends. An exception inside the task is rethrown at Wait as
                            ' an AggregateException and caught below, so the whole summary returns
                            ' Nothing.
                            Dim syncImageTask = Task.Run(
                                Sub()
                                    ' The image is the person's representative registered face on
                                    ' the AI server, fetched as ReportEngine fetches it, and is
                                    ' written to imgPath, replacing any earlier file.
                                    Dim face = DetailFaceAlamList?.FirstOrDefault(Function(a) FacePastEventModel.WatchlistItem.MatchingListId.Equals(a.matching_list_id))
                                    ' The first image entry whose ImageRepresentive equals "yes"
                                    ' exactly (case-sensitive) is used. If no face or no such
                                    ' entry exists, nothing is written.
                                    Dim representive = face?.ImageIDList?.FirstOrDefault(Function(a) "yes".Equals(a.ImageRepresentive))
                                    If representive IsNot Nothing Then
                                        Dim base64 = ResponseWrapper.GetThumbnailImageToBase64(representive.ThumbnailKey)
                                        If Not String.IsNullOrEmpty(base64) Then
                                            ' CreateDirectory makes the Image folder if needed and
                                            ' does nothing if it already exists.
                                            Directory.CreateDirectory(IO.Path.GetDirectoryName(imgPath))
                                            File.WriteAllBytes(imgPath, Convert.FromBase64String(base64))
                                        End If
                                    End If
                                End Sub)
                            syncImageTask.Wait()

                            ' The tag is added whether or not the task wrote a file. When nothing
                            ' was written, the tag shows any file already at that path, or
                            ' nothing.
                            listInfo.Add(String.Format(imgHtmlFormat, strImageMatchingItem))
                        End If
                    Case SectionFaceAlarmTab.GeneralAlarmTab
                        ' This tab lists each checked item's EventItemValue, while the other
                        ' categories list EventItemName. With nothing checked, the line ends after
                        ' the colon.
                        Dim lstTypes As New List(Of String)
                        For Each item As AlarmEventItem In FacePastEventModel.AlarmEventList
                            If item.IsCheckedEvent Then
                                lstTypes.Add(item.EventItemValue)
                            End If
                        Next

                        listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextCategoryTypeFaceAlarmEvent,
                                                   String.Join(", ", lstTypes)))
                End Select
            Else
                ' A Nothing model and a model with its filter off both produce the Off line.
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextFilterItemFaceSearch,
                                           My.Resources.ToggleOffText))
            End If

            'people
            If PeoplePastEventModel IsNot Nothing AndAlso PeoplePastEventModel.IsOnFilter Then
                ' The people filter adds an On line followed by a Type line of checked event names
                ' joined with ", ".
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextFilterItemPeopleSearch,
                                           My.Resources.ToggleOnText))

                Dim lstTypes As New List(Of String)
                For Each item As AlarmEventItem In PeoplePastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        lstTypes.Add(item.EventItemName)
                    End If
                Next

                ' With no checked items, String.Join returns an empty string, giving "Type: ".
                listInfo.Add(String.Format("{0}: {1}", My.Resources.Type, String.Join(", ", lstTypes)))
            Else
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextFilterItemPeopleSearch,
                                           My.Resources.ToggleOffText))
            End If

            'vehicle
            If VehiclePastEventModel IsNot Nothing AndAlso VehiclePastEventModel.IsOnFilter Then
                ' The vehicle filter uses the same On-plus-Type pattern as people.
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextFilterItemVehicleSearch,
                                           My.Resources.ToggleOnText))

                Dim lstTypes As New List(Of String)
                For Each item As AlarmEventItem In VehiclePastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        lstTypes.Add(item.EventItemName)
                    End If
                Next

                listInfo.Add(String.Format("{0}: {1}", My.Resources.Type, String.Join(", ", lstTypes)))
            Else
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextFilterItemVehicleSearch,
                                           My.Resources.ToggleOffText))
            End If

            'ai vmd
            If AIVMDPastEventModel IsNot Nothing AndAlso AIVMDPastEventModel.IsOnFilter Then
                ' The AI VMD filter uses the same On-plus-Type pattern.
                listInfo.Add(String.Format("{0}: {1}", My.Resources.AIVMDEventControlTitle,
                                           My.Resources.ToggleOnText))

                Dim lstTypes As New List(Of String)
                For Each item As AlarmEventItem In AIVMDPastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        lstTypes.Add(item.EventItemName)
                    End If
                Next

                listInfo.Add(String.Format("{0}: {1}", My.Resources.Type, String.Join(", ", lstTypes)))
            Else
                listInfo.Add(String.Format("{0}: {1}", My.Resources.AIVMDEventControlTitle,
                                           My.Resources.ToggleOffText))
            End If

            'sound event
            If SoundPastEventModel IsNot Nothing AndAlso SoundPastEventModel.IsOnFilter Then
                ' The sound filter uses the same On-plus-Type pattern.
                listInfo.Add(String.Format("{0}: {1}", My.Resources.SoundEventControlTitle,
                                           My.Resources.ToggleOnText))

                Dim lstTypes As New List(Of String)
                For Each item As AlarmEventItem In SoundPastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        lstTypes.Add(item.EventItemName)
                    End If
                Next

                listInfo.Add(String.Format("{0}: {1}", My.Resources.Type, String.Join(", ", lstTypes)))
            Else
                listInfo.Add(String.Format("{0}: {1}", My.Resources.SoundEventControlTitle,
                                           My.Resources.ToggleOffText))
            End If

            'occupancy detection
            If OccupancyPastEventModel IsNot Nothing AndAlso OccupancyPastEventModel.IsOnFilter Then
                ' Occupancy and anomaly report only On or Off, with no type list.
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextOccupancyDetection,
                                           My.Resources.ToggleOnText))
            Else
                listInfo.Add(String.Format("{0}: {1}", My.Resources.DisplayTextOccupancyDetection,
                                           My.Resources.ToggleOffText))
            End If

            'anmaly detection
            If AnomalyPastEventModel IsNot Nothing AndAlso AnomalyPastEventModel.IsOnFilter Then
                listInfo.Add(String.Format("{0}: {1}", My.Resources.Anomaly,
                                           My.Resources.ToggleOnText))
            Else
                listInfo.Add(String.Format("{0}: {1}", My.Resources.Anomaly,
                                           My.Resources.ToggleOffText))
            End If

            ' Each entry becomes one HTML line; the entries ["a", "b", "c"] give "a<br>b<br>c".
            Return String.Join("<br>", listInfo)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Preset Past Event Search For All Search Condition"

    ''' <summary>
    ''' Unless isDeletePreset is set, this creates or refreshes the preset named presetName in
    ''' PresetList. In every case it then rebuilds userPresetSetting.PresetData from the full
    ''' PresetList. With isDeletePreset True, nothing in the list changes, so the persisted list
    ''' simply mirrors whatever PresetList holds now. On an exception, userPresetSetting is set to
    ''' Nothing through ByRef, which tells the caller the save failed.
    ''' </summary>
    Private Sub SetPresetForCurrentUser(ByRef userPresetSetting As PastEventUserPresetSetting,
                                        presetName As String, isDeletePreset As Boolean,
                                        isLastestConditionSearch As Boolean)
        Try
            If Not isDeletePreset Then
                ' The lookup matches presets by exact, case-sensitive name.
                Dim newPresetItem = PastEventFilterSearchModel.PresetList.FirstOrDefault(
                        Function(f) f.PresetName.Equals(presetName))

                If newPresetItem Is Nothing Then
                    ' A new item gets its own Guid. SetPresetByPresetName also makes a separate
                    ' Guid for PresetData.PresetID, so the two ids differ for a freshly saved
                    ' preset.
                    newPresetItem = New PastEventPresetItemViewModel() With {
                        .PresetId = Guid.NewGuid().ToString(),
                        .PresetName = presetName,
                        .PresetData = SetPresetByPresetName(presetName, isLastestConditionSearch),
                        .IsLatestSearchCondition = isLastestConditionSearch
                    }
                    PastEventFilterSearchModel.SetTooltipForPresetItem(newPresetItem, Me)
                    newPresetItem.IsEnablePresetSettingItem = IsConfigurationHasChanged(newPresetItem)

                    ' The latest-search-condition item goes to the front, so it is also written
                    ' first in the persisted list.
                    If isLastestConditionSearch Then
                        PastEventFilterSearchModel.PresetList.Insert(0, newPresetItem)
                    Else
                        PastEventFilterSearchModel.PresetList.Add(newPresetItem)
                    End If
                Else
                    ' An existing item keeps its PresetId, but its data is replaced by a fresh
                    ' snapshot that carries a new PresetData.PresetID.
                    newPresetItem.PresetData = SetPresetByPresetName(presetName, isLastestConditionSearch)
                    PastEventFilterSearchModel.SetTooltipForPresetItem(newPresetItem, Me)
                    newPresetItem.IsEnablePresetSettingItem = IsConfigurationHasChanged(newPresetItem)
                End If
            End If

            ' The persisted list is cleared and refilled every time, so its order and contents
            ' exactly follow PresetList, removals included.
            If userPresetSetting.PresetData Is Nothing Then
                userPresetSetting.PresetData = New List(Of PastEventUserPresetData)
            Else
                userPresetSetting.PresetData.Clear()
            End If

            For Each item In PastEventFilterSearchModel.PresetList
                userPresetSetting.PresetData.Add(item.PresetData)
            Next

            ' Only named saves show the success alert; saving the latest search condition shows
            ' nothing.
            If Not isLastestConditionSearch Then
                SettingAlertWorkspace(True, True, My.Resources.DisplayTextSuccessfullySaveFilters, False)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            userPresetSetting = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Snapshots the current filter state. The date range and cameras are included only when their
    ''' Include flags are set, or always when isLastestSearchCondition is True. Each category
    ''' records whether it is visible, and only a visible category records its on/off state and its
    ''' own settings. Hidden categories keep whatever values the new data object starts with.
    ''' </summary>
    Private Function SetPresetByPresetName(
                    presetName As String,
                    isLastestSearchCondition As Boolean) As PastEventUserPresetData
        Dim presetData As New PastEventUserPresetData With {
            .PresetID = Guid.NewGuid().ToString(),
            .PresetName = presetName,
            .LatestSearchCondition = isLastestSearchCondition
        }

        'the preset data will be change.
        If (PastEventFilterSearchModel.IsIncludeDateTime OrElse isLastestSearchCondition) Then
            presetData.IncludeDatetime = "yes"
            presetData.DatetimePreset.DateFrom = SearchTimePastEventModel.DateFrom
            presetData.DatetimePreset.DateTo = SearchTimePastEventModel.DateTo
        End If

        ' Or here and OrElse above give the same result, since both operands are plain Booleans.
        If (PastEventFilterSearchModel.IsIncludeCameras Or isLastestSearchCondition) Then
            presetData.IncludeCamera = "yes"

            ' Only checked cameras whose SrvId matches a known server are stored. A checked camera
            ' with no matching server is left out without notice.
            For Each camera As CameraViewModel In CameraServerItem.CameraInfoList
                If camera.IsChecked.GetValueOrDefault() Then
                    Dim serverMatching As ServerViewModel =
                            CameraServerItem.Servers.FirstOrDefault(Function(f) f.ServerId.Equals(camera.SrvId))

                    If serverMatching IsNot Nothing Then
                        presetData.CameraSelectPreset.Add(New PastEventCameraItemSelectPreset With {
                                                          .CameraID = camera.CameraId,
                                                          .CameraName = camera.CameraName,
                                                          .ServerID = camera.SrvId,
                                                          .ServerName = serverMatching.ServerName
                                                          })
                    End If
                End If
            Next
        End If

        ' Visibility is stored even when False, so RestorePresetByItem can hide the category
        ' again. The model is used only when visible, so a hidden category never touches its model
        ' here.
        presetData.FacePreset.IsFilterControlVisible = IsShowFacePastEventSearch
        If IsShowFacePastEventSearch Then
            FacePastEventModel.AddNewPresetFaceSearch(presetData)
            presetData.FacePreset.IsFilterControlTurnOn = FacePastEventModel.IsOnFilter
        End If

        presetData.PeoplePreset.IsFilterControlVisible = IsShowPeolePastEventSearch
        If IsShowPeolePastEventSearch Then
            PeoplePastEventModel.AddNewPresetRegisteredPeopleSearch(presetData)
            presetData.PeoplePreset.IsFilterControlTurnOn = PeoplePastEventModel.IsOnFilter
        End If

        presetData.AiVmdPreset.IsFilterControlVisible = IsShowAIVMDPastEventSearch
        If IsShowAIVMDPastEventSearch Then
            AIVMDPastEventModel.AddNewPresetAivmdSearch(presetData)
            presetData.AiVmdPreset.IsFilterControlTurnOn = AIVMDPastEventModel.IsOnFilter
        End If

        presetData.SoundPreset.IsFilterControlVisible = IsShowSoundPastEventSearch
        If IsShowSoundPastEventSearch Then
            SoundPastEventModel.AddNewPresetSoundSearch(presetData)
            presetData.SoundPreset.IsFilterControlTurnOn = SoundPastEventModel.IsOnFilter
        End If

        ' Occupancy stores only its on/off state and has no model-specific preset data.
        presetData.OccupancyPreset.IsFilterControlVisible = IsShowOccupancyPastEventSearch
        If IsShowOccupancyPastEventSearch Then
            presetData.OccupancyPreset.IsFilterControlTurnOn = OccupancyPastEventModel.IsOnFilter
        End If

        presetData.VehiclePreset.IsFilterControlVisible = IsShowVehiclePastEventSearch
        If IsShowVehiclePastEventSearch Then
            VehiclePastEventModel.AddNewPresetRegisteredVehicleSearch(presetData)
            presetData.VehiclePreset.IsFilterControlTurnOn = VehiclePastEventModel.IsOnFilter
        End If

        ' Anomaly, like occupancy, stores only its on/off state.
        presetData.AnomalyPreset.IsFilterControlVisible = IsShowAnomalyPastEventSearch
        If IsShowAnomalyPastEventSearch Then
            presetData.AnomalyPreset.IsFilterControlTurnOn = AnomalyPastEventModel.IsOnFilter
        End If

        Return presetData
    End Function

    ''' <summary>
    ''' Returns False when the preset has a camera-not-found tooltip, or when any category the
    ''' preset recorded as visible is now hidden; otherwise it returns True. A category that is
    ''' visible now but was hidden in the preset does not cause False. For example, a preset saved
    ''' with Sound visible returns False once IsShowSoundPastEventSearch is False.
    ''' </summary>
    Public Function IsConfigurationHasChanged(presetItem As PastEventPresetItemViewModel) As Boolean
        Dim isEnableChanges As Boolean = True

        If Not String.IsNullOrEmpty(presetItem.CameraNotFoundTooltip) Then
            isEnableChanges = False
        ElseIf (presetItem.PresetData.FacePreset.IsFilterControlVisible AndAlso Not IsShowFacePastEventSearch) OrElse
                ((presetItem.PresetData.AiVmdPreset.IsFilterControlVisible AndAlso Not IsShowAIVMDPastEventSearch) OrElse
                (presetItem.PresetData.SoundPreset.IsFilterControlVisible AndAlso Not IsShowSoundPastEventSearch) OrElse
                (presetItem.PresetData.PeoplePreset.IsFilterControlVisible AndAlso Not IsShowPeolePastEventSearch) OrElse
                (presetItem.PresetData.OccupancyPreset.IsFilterControlVisible AndAlso Not IsShowOccupancyPastEventSearch) OrElse
                (presetItem.PresetData.AnomalyPreset.IsFilterControlVisible AndAlso Not IsShowAnomalyPastEventSearch) OrElse
                (presetItem.PresetData.VehiclePreset.IsFilterControlVisible AndAlso Not IsShowVehiclePastEventSearch)) Then
            isEnableChanges = False
        End If

        Return isEnableChanges
    End Function

    ''' <summary>
    ''' Finds the current user's entry by exact username, then adds each stored preset whose name is
    ''' not already in PresetList. Missing settings or a missing user leave the list unchanged, and
    ''' exceptions are only logged.
    ''' </summary>
    Public Sub LoadPreset()
        Try
            If PluginConfigUtils.EventMonitorUserSettingPreset IsNot Nothing AndAlso
                    PluginConfigUtils.EventMonitorUserSettingPreset.UserList IsNot Nothing Then
                Dim eventAlertUserSettings As PastEventUserPresetSetting =
                        PluginConfigUtils.EventMonitorUserSettingPreset.UserList.FirstOrDefault(
                        Function(a As PastEventUserPresetSetting) a.Username.Equals(CurrentLoginUser))

                If eventAlertUserSettings IsNot Nothing Then
                    For Each presetItem In eventAlertUserSettings.PresetData
                        ' The cap is checked before each add and ignores latest-condition items.
                        ' With 11 named presets in the list, a 12th is added; the next pass sees
                        ' 12, which is over 11, and stops. The first stored preset with an empty
                        ' name also stops the loop, so later presets are never loaded.
                        If PastEventFilterSearchModel.PresetList.Where(
                           Function(a) Not a.IsLatestSearchCondition).Count() > 11 OrElse
                           String.IsNullOrEmpty(presetItem.PresetName) Then
                            Exit For
                        End If

                        ' Duplicates are detected by exact name against the names currently
                        ' displayed in the list.
                        If Not PastEventFilterSearchModel.PresetList.Where(
                            Function(a) a.PresetName.Equals(presetItem.PresetName)).Any() Then
                            ' A latest-condition preset is displayed under the localized label
                            ' instead of its stored name. PresetId comes from the stored data, so
                            ' here it equals PresetData.PresetID.
                            Dim newItemPreset As New PastEventPresetItemViewModel With {
                                .PresetName = CStr(IIf(presetItem.LatestSearchCondition, My.Resources.DisplayTextLatestSearchCondition, presetItem.PresetName)),
                                .PresetId = presetItem.PresetID,
                                .PresetData = presetItem,
                                .IsLatestSearchCondition = presetItem.LatestSearchCondition
                            }

                            PastEventFilterSearchModel.SetTooltipForPresetItem(newItemPreset, Me)
                            newItemPreset.IsEnablePresetSettingItem = IsConfigurationHasChanged(newItemPreset)

                            PastEventFilterSearchModel.PresetList.Add(newItemPreset)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a stored preset to the live filters. Dates are applied only when IncludeDatetime is
    ''' "yes", and cameras only when IncludeCamera is "yes". Each category's visibility flag is set
    ''' from the preset even if its model is Nothing. On/off is set whenever the model exists, and
    ''' detailed settings are restored only for visible categories.
    ''' </summary>
    Private Sub RestorePresetByItem(presetData As PastEventUserPresetData)
        Try
            Dim appVersion As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()

            If presetData IsNot Nothing Then
                'load datetime preset
                If "yes".Equals(presetData.IncludeDatetime) Then
                    SearchTimePastEventModel.DateFrom = presetData.DatetimePreset.DateFrom
                    SearchTimePastEventModel.DateTo = presetData.DatetimePreset.DateTo
                End If

                ' Every camera's check state is overwritten: listed cameras become checked and all
                ' others unchecked. Matching uses CameraID alone; the stored ServerID is not
                ' compared.
                If "yes".Equals(presetData.IncludeCamera) Then
                    For Each camera As CameraViewModel In CameraServerItem.CameraInfoList
                        Dim presetCameraMatching = presetData.CameraSelectPreset.FirstOrDefault(
                            Function(a) a.CameraID.Equals(camera.CameraId))

                        'find the match camera id to set ischeck value
                        If presetCameraMatching IsNot Nothing Then
                            camera.IsChecked = True
                        Else
                            camera.IsChecked = False
                        End If
                    Next
                End If

                'load face preset
                IsShowFacePastEventSearch = presetData.FacePreset.IsFilterControlVisible
                ' The visibility flag above is assigned before the null check, so it changes even
                ' when the face model does not exist.
                If FacePastEventModel IsNot Nothing Then
                    FacePastEventModel.IsOnFilter = presetData.FacePreset.IsFilterControlTurnOn
                    If IsShowFacePastEventSearch Then
                        FacePastEventModel.RestorePresetFaceSearch(presetData)
                    End If
                End If

                'load people preset
                IsShowPeolePastEventSearch = presetData.PeoplePreset.IsFilterControlVisible
                ' People uses the same order: visibility, then on/off, then details only if
                ' visible.
                If PeoplePastEventModel IsNot Nothing Then
                    PeoplePastEventModel.IsOnFilter = presetData.PeoplePreset.IsFilterControlTurnOn

                    If IsShowPeolePastEventSearch Then
                        PeoplePastEventModel.RestorePresetPeopleSearch(presetData)
                    End If
                End If

                'load aivmd preset
                IsShowAIVMDPastEventSearch = presetData.AiVmdPreset.IsFilterControlVisible
                ' AI VMD uses the same order as face and people.
                If AIVMDPastEventModel IsNot Nothing Then
                    AIVMDPastEventModel.IsOnFilter = presetData.AiVmdPreset.IsFilterControlTurnOn
                    If IsShowAIVMDPastEventSearch Then
                        AIVMDPastEventModel.RestorePresetAIVMDSearch(presetData)
                    End If
                End If

                'load sound event
                IsShowSoundPastEventSearch = presetData.SoundPreset.IsFilterControlVisible
                ' Sound uses the same order as face and people.
                If SoundPastEventModel IsNot Nothing Then
                    SoundPastEventModel.IsOnFilter = presetData.SoundPreset.IsFilterControlTurnOn
                    If IsShowSoundPastEventSearch Then
                        SoundPastEventModel.RestorePresetSoundSearch(presetData)
                    End If
                End If

                'load occupancy preset
                IsShowOccupancyPastEventSearch = presetData.OccupancyPreset.IsFilterControlVisible
                ' Occupancy restores only its on/off state, matching what SetPresetByPresetName
                ' stored.
                If OccupancyPastEventModel IsNot Nothing Then
                    OccupancyPastEventModel.IsOnFilter = presetData.OccupancyPreset.IsFilterControlTurnOn
                End If

                'load vehicle preset
                IsShowVehiclePastEventSearch = presetData.VehiclePreset.IsFilterControlVisible
                ' Vehicle uses the same order, with its details restored only if visible.
                If VehiclePastEventModel IsNot Nothing Then
                    VehiclePastEventModel.IsOnFilter = presetData.VehiclePreset.IsFilterControlTurnOn
                    If IsShowVehiclePastEventSearch Then
                        VehiclePastEventModel.RestorePresetVehicleSearch(presetData)
                    End If
                End If

                'anomaly detection
                IsShowAnomalyPastEventSearch = presetData.AnomalyPreset.IsFilterControlVisible
                ' Anomaly restores only its on/off state.
                If AnomalyPastEventModel IsNot Nothing Then
                    AnomalyPastEventModel.IsOnFilter = presetData.AnomalyPreset.IsFilterControlTurnOn
                End If
            End If
            ' The success alert also appears when presetData is Nothing; it is skipped only when
            ' an exception occurs.
            SettingAlertWorkspace(True, True, My.Resources.DisplayTextApplyFilterSuccess, False)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets isEnable True when at least one of the six checked models exists and has its filter on,
    ''' otherwise False. Occupancy is not among them, so an occupancy filter that is on by itself
    ''' leaves isEnable False.
    ''' </summary>
    Private Sub GetStatusFilterControl(ByRef isEnable As Boolean)
        If (PeoplePastEventModel IsNot Nothing AndAlso PeoplePastEventModel.IsOnFilter) OrElse
                (FacePastEventModel IsNot Nothing AndAlso FacePastEventModel.IsOnFilter) OrElse
                (AIVMDPastEventModel IsNot Nothing AndAlso AIVMDPastEventModel.IsOnFilter) OrElse
                (VehiclePastEventModel IsNot Nothing AndAlso VehiclePastEventModel.IsOnFilter) OrElse
                (SoundPastEventModel IsNot Nothing AndAlso SoundPastEventModel.IsOnFilter) OrElse
                (AnomalyPastEventModel IsNot Nothing AndAlso AnomalyPastEventModel.IsOnFilter) Then
            isEnable = True
        Else
            isEnable = False
        End If
    End Sub

#End Region
End Class
