' Backs the preset panel of the past-event search. It keeps an observable list of saved preset
' items, proposes a numbered name for a new preset, decides whether saving is allowed and builds
' the tooltip text and lists for each preset item. The filters themselves live with a subscriber:
' this class raises events so the subscriber can report whether any filter control is on, fill in
' the user's preset setting, build the camera tooltip and restore a chosen preset. Saving a
' preset, deleting one and storing the latest search condition all go through SaveSettingConfig.
' That method merges the current user's presets into the shared plugin configuration, serializes
' it with Json.NET and writes it asynchronously.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports Newtonsoft.Json

Public Class PastEventFilterSearchViewModel
    Implements IDisposable, INotifyPropertyChanged

#Region "Event"
    ''' <summary>
    ''' Raised by RestorePresetItem with only the stored preset data, so a subscriber can apply it
    ''' to the search filters.
    ''' </summary>
    Public Event OnHandleRestorePresetItem(presetData As PastEventUserPresetData)
    ''' <summary>
    ''' The ByRef flag lets a handler report whether any filter control is enabled; with no handler
    ''' attached it stays False.
    ''' </summary>
    Public Event OnHandleGetStatusFilterControl(ByRef isEnable As Boolean)
    ''' <summary>
    ''' A handler writes the tooltip into strTooltip; if none is attached the caller keeps the empty
    ''' string it passed.
    ''' </summary>
    Public Event OnHandleGetTooltipCameraPresetItem(cameras As List(Of PastEventCameraItemSelectPreset), ByRef strTooltip As String)
    ''' <summary>
    ''' A handler fills or edits userSettingPreset in place and may replace it; the two flags tell
    ''' it whether this save deletes a preset or stores the latest search condition.
    ''' </summary>
    Public Event OnHandleSetPresetItem(ByRef userSettingPreset As PastEventUserPresetSetting, presetName As String, isDeletePreset As Boolean, isLastestConditionSearch As Boolean)
#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every property setter in this class passes its own name here so bindings refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Constructors"
    ''' <summary>
    ''' The field is Nothing when construction starts, so each new instance begins with an empty
    ''' preset list.
    ''' </summary>
    Sub New()
        If _PresetList Is Nothing Then
            _PresetList = New ObservableCollection(Of PastEventPresetItemViewModel)
        End If
    End Sub

    Sub New(bestShotList As List(Of BestShotType))
        If _PresetList Is Nothing Then
            _PresetList = New ObservableCollection(Of PastEventPresetItemViewModel)
        End If
    End Sub
#End Region


#Region "Properties"
    ''' <summary>
    ''' Holds the configuration for all users that was loaded or created during the last save;
    ''' Dispose releases it.
    ''' </summary>
    Private _PresetSetting As EventMonitorUserSettingPreset
    Private _PresetList As ObservableCollection(Of PastEventPresetItemViewModel)
    Public Property PresetList() As ObservableCollection(Of PastEventPresetItemViewModel)
        Get
            Return _PresetList
        End Get
        Set(ByVal value As ObservableCollection(Of PastEventPresetItemViewModel))
            _PresetList = value
            OnPropertyChanged("PresetList")
        End Set
    End Property

    ''' <summary>
    ''' Starts True, the same default that InitCurrentSettingPreset restores.
    ''' </summary>
    Private _IsIncludeDateTime As Boolean = True
    Public Property IsIncludeDateTime() As Boolean
        Get
            Return _IsIncludeDateTime
        End Get
        Set(ByVal value As Boolean)
            _IsIncludeDateTime = value
            OnPropertyChanged("IsIncludeDateTime")
            ' The save button depends on this flag, so its state is recomputed on every change.
            ChangeStatusSaveButton()
        End Set
    End Property

    Private _IsIncludeCameras As Boolean = True
    Public Property IsIncludeCameras() As Boolean
        Get
            Return _IsIncludeCameras
        End Get
        Set(ByVal value As Boolean)
            _IsIncludeCameras = value
            OnPropertyChanged("IsIncludeCameras")
            ChangeStatusSaveButton()
        End Set
    End Property

    ''' <summary>
    ''' Name typed for the preset being saved; it is cleared after a successful non-latest save.
    ''' </summary>
    Private _PresetNameSetting As String
    Public Property PresetNameSetting() As String
        Get
            Return _PresetNameSetting
        End Get
        Set(ByVal value As String)
            _PresetNameSetting = value
            OnPropertyChanged("PresetNameSetting")
            ' A blank name disables saving, so every edit re-evaluates the button.
            ChangeStatusSaveButton()
        End Set
    End Property

    ''' <summary>
    ''' Within this class only ChangeStatusSaveButton sets this value.
    ''' </summary>
    Private _IsEnableSaveButton As Boolean
    Public Property IsEnableSaveButton() As Boolean
        Get
            Return _IsEnableSaveButton
        End Get
        Set(ByVal value As Boolean)
            _IsEnableSaveButton = value
            OnPropertyChanged("IsEnableSaveButton")
        End Set
    End Property

    Private _AlarmTypeList As List(Of AlarmType)

    Public Property AlarmTypeList() As List(Of AlarmType)
        Get
            Return _AlarmTypeList
        End Get
        Set(ByVal value As List(Of AlarmType))
            _AlarmTypeList = value
            OnPropertyChanged("AlarmTypeList")
        End Set
    End Property

    Private _RegisteredPeoplePresetSettingList As List(Of String)
    Public Property RegisteredPeoplePresetSettingList() As List(Of String)
        Get
            Return _RegisteredPeoplePresetSettingList
        End Get
        Set(ByVal value As List(Of String))
            _RegisteredPeoplePresetSettingList = value
            OnPropertyChanged("RegisteredPeoplePresetSettingList")
        End Set
    End Property
#End Region

#Region "Method"
    ''' <summary>
    ''' Resets the editor for a new preset. Each setter already re-evaluates the button while the
    ''' other values are still old, so the final call evaluates it once with all three in place.
    ''' </summary>
    Public Sub InitCurrentSettingPreset()
        PresetNameSetting = GetPresetName()
        IsIncludeDateTime = True
        IsIncludeCameras = True
        ChangeStatusSaveButton()
    End Sub

    ''' <summary>
    ''' Numbers the next preset as one more than the count of user presets, zero-padded to two
    ''' digits. For example, 3 saved presets give index 4 and the suffix "04"; 10 saved presets give
    ''' 11 and the suffix "11".
    ''' </summary>
    Private Function GetPresetName()
        Dim presetName As String = String.Empty
        ' The latest-search-condition entry is excluded, so it never uses up a number.
        Dim lastestIndex As Integer = PresetList.Where(Function(a) a.IsLatestSearchCondition = False).Count + 1
        If lastestIndex > 9 Then
            presetName = String.Format("{0} {1}", My.Resources.Resources.DisplayTextPresetName, lastestIndex.ToString())
        Else
            presetName = String.Format("{0} 0{1}", My.Resources.Resources.DisplayTextPresetName, lastestIndex.ToString())
        End If

        Return presetName
    End Function

    Public Sub ChangeStatusSaveButton()
        Try
            Dim isEnblePresetSetting As Boolean
            ' Asks the subscriber whether any filter control is switched on; with no handler this
            ' stays False.
            RaiseEvent OnHandleGetStatusFilterControl(isEnblePresetSetting)
            ' Saving is disabled when the name is blank or whitespace, or when nothing would be
            ' stored: dates excluded, cameras excluded and no filter on. For example, a name with
            ' both include flags False is still enabled if the subscriber reports a filter on.
            If String.IsNullOrWhiteSpace(PresetNameSetting) OrElse
                (IsIncludeCameras = False AndAlso IsIncludeDateTime = False AndAlso isEnblePresetSetting = False) Then

                IsEnableSaveButton = False
            Else
                IsEnableSaveButton = True
            End If
        Catch ex As Exception
            ' On an exception it is only logged, and the button keeps its previous state.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' A name matching an existing preset after trimming and lower-casing asks for overwrite
    ''' confirmation. Otherwise a new preset is accepted only while at most 11 user presets exist,
    ''' so 11 existing allow a 12th and 12 existing show the limit message.
    ''' </summary>
    Public Sub SavePresetSetting()
        Try
            If PresetNameSetting.Trim.Length > 0 AndAlso PresetList.FirstOrDefault(Function(a) a.PresetName.Trim.ToLower.Equals(PresetNameSetting.Trim.ToLower)) IsNot Nothing Then
                ' Only a Yes answer saves; the subscriber receives the same name and decides how
                ' the matching entry is updated.
                Dim result As Boolean = Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PresetNameExistMessage, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, True), False, True, 1)
                If result = True Then
                    SaveSettingConfig()
                End If
            Else
                ' The latest-search-condition entry is not counted toward the limit.
                If PresetList.Where(Function(a) a.IsLatestSearchCondition = False).Count > 11 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.MaxLengthPresetNameMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                End If

                SaveSettingConfig()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the current search under the localized latest-search-condition name. It skips the
    ''' duplicate and count checks, and after saving it leaves PresetNameSetting as it was.
    ''' </summary>
    Public Sub SaveLastesConditionSearch()
        SaveSettingConfig(isLastestConditionSearch:=True)
    End Sub

    ''' <summary>
    ''' Fills the display strings and lists of presetItem. Each section runs only when its part of
    ''' PresetData exists, so a missing part leaves whatever values the item already had.
    ''' </summary>
    Public Sub SetTooltipForPresetItem(presetItem As PastEventPresetItemViewModel, eventMonitorViewModel As EventMonitorViewModel)
        If presetItem Is Nothing Then
            Return
        End If


        ' isPresetControlVisible is True only when no filter section is turned on, with missing
        ' sections counted as off. In that case every present section is shown; otherwise only the
        ' sections that are on are shown. For example, with only Face on, just the face section is
        ' shown.
        Dim isPresetControlVisible = False
        If If(presetItem.PresetData.FacePreset?.IsFilterControlTurnOn, False) = False AndAlso
            If(presetItem.PresetData.PeoplePreset?.IsFilterControlTurnOn, False) = False AndAlso
            If(presetItem.PresetData.AiVmdPreset?.IsFilterControlTurnOn, False) = False AndAlso
            If(presetItem.PresetData.SoundPreset?.IsFilterControlTurnOn, False) = False AndAlso
            If(presetItem.PresetData.VehiclePreset?.IsFilterControlTurnOn, False) = False AndAlso
            If(presetItem.PresetData.AnomalyPreset?.IsFilterControlTurnOn, False) = False AndAlso
            If(presetItem.PresetData.OccupancyPreset?.IsFilterControlTurnOn, False) = False AndAlso
            If(presetItem.PresetData.AnomalyPreset?.IsFilterControlTurnOn, False) = False Then
            isPresetControlVisible = True
        Else
            isPresetControlVisible = False
        End If


        'Set Tooltip for Datetime Setting
        If "yes".Equals(presetItem.PresetData.IncludeDatetime) Then
            ' Applies only when IncludeDatetime is exactly "yes", compared case-sensitively. It
            ' joins the current culture's short date and long time patterns, so the text reads ":
            ' <from> ~ <to>" in local format.
            Dim shortDateFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
            Dim longTimeFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern
            Dim customDateFormat As String = $"{shortDateFormat} {longTimeFormat}"
            Dim myIntern As String = String.Intern(customDateFormat)
            presetItem.DateTimeSettingPresetItem = String.Format(": {0} ~ {1}", presetItem.PresetData.DatetimePreset.DateFrom.ToString(myIntern), presetItem.PresetData.DatetimePreset.DateTo.ToString(myIntern))
        Else
            ' Clearing the text hides stale date text from an earlier call.
            presetItem.DateTimeSettingPresetItem = String.Empty
        End If

        'Set Tooltip for Camera Setting
        If "yes".Equals(presetItem.PresetData.IncludeCamera) Then
            ' The subscriber builds the tooltip for the selected cameras. The count shown comes
            ' from the stored selection, which must not be Nothing when IncludeCamera is "yes".
            Dim strToolTip As String = String.Empty
            RaiseEvent OnHandleGetTooltipCameraPresetItem(presetItem.PresetData.CameraSelectPreset, strToolTip)
            presetItem.CameraNotFoundTooltip = strToolTip
            presetItem.CameraSettingPresetItem = String.Format(" {0} {1}", presetItem.PresetData.CameraSelectPreset.Count, My.Resources.Resources.Cameras)
        Else
            presetItem.CameraSettingPresetItem = String.Empty
        End If

        'Set Tooltip for Face Setting
        If presetItem.PresetData.FacePreset IsNot Nothing Then
            ' The face section needs FacePreset; its rows come from SetFacePresetSetting only when
            ' the face filter is on.
            presetItem.IsShowFacePresetSetting = isPresetControlVisible OrElse presetItem.PresetData.FacePreset.IsFilterControlTurnOn
            If presetItem.PresetData.FacePreset.IsFilterControlTurnOn Then
                If presetItem.FacePresetSettingList Is Nothing Then
                    presetItem.FacePresetSettingList = New ObservableCollection(Of PastSettingPresetItem)
                Else
                    presetItem.FacePresetSettingList.Clear()
                End If

                Dim result As List(Of PastSettingPresetItem) = SetFacePresetSetting(presetItem.PresetData)
                If result IsNot Nothing Then
                    presetItem.FacePresetSettingList = New ObservableCollection(Of PastSettingPresetItem)(result)
                End If
            Else
                ' With the face filter off, the list is emptied so rows from an earlier call do
                ' not remain.
                presetItem.FacePresetSettingList = New ObservableCollection(Of PastSettingPresetItem)
            End If
        End If

        'Set Tooltip for Registered People Setting
        If presetItem.PresetData.PeoplePreset IsNot Nothing Then
            ' Each MatchingListId becomes one row showing the name of the first people alarm event
            ' with that id. When no event matches, the row text is empty because String.Join
            ' treats a Nothing element as empty.
            presetItem.IsShowRegisteredPeoplePresetSetting = isPresetControlVisible OrElse presetItem.PresetData.PeoplePreset.IsFilterControlTurnOn
            If presetItem.RegisteredPeoplePresetSettingList Is Nothing Then
                presetItem.RegisteredPeoplePresetSettingList = New ObservableCollection(Of PastSettingPresetItem)
            Else
                presetItem.RegisteredPeoplePresetSettingList.Clear()
            End If

            ' This line needs eventMonitorViewModel and its people model to be set.
            Dim alarmEventItem As List(Of AlarmEventItem) = eventMonitorViewModel.PeoplePastEventModel.AlarmEventList.ToList()
            Dim item As PastSettingPresetItem
            Dim tmpList As New List(Of PastSettingPresetItem)
            If presetItem.PresetData.PeoplePreset IsNot Nothing Then
                ' One row is added per id even without a matching event, so the row count always
                ' equals the id count.
                For Each ids In presetItem.PresetData.PeoplePreset.MatchingListId
                    item = New PastSettingPresetItem With {
                                .HasContent = True,
                                .ContentText = String.Join(",", If(alarmEventItem IsNot Nothing AndAlso alarmEventItem.Count > 0, alarmEventItem.FirstOrDefault(Function(x) x.MatchingListId = ids)?.EventItemName, String.Empty))
                                                  }
                    presetItem.RegisteredPeoplePresetSettingList.Add(item)
                Next
            End If
        End If

        'Set Tooltip for Vehicle Setting
        If presetItem.PresetData.VehiclePreset IsNot Nothing Then
            presetItem.IsShowVehiclePresetSettingList = isPresetControlVisible OrElse presetItem.PresetData.VehiclePreset.IsFilterControlTurnOn
            If presetItem.VehiclePresetSettingList Is Nothing Then
                presetItem.VehiclePresetSettingList = New ObservableCollection(Of PastSettingPresetItem)
            Else
                presetItem.VehiclePresetSettingList.Clear()
            End If

            ' Vehicle rows follow the same lookup as people, against the vehicle past-event
            ' model's alarm events.
            Dim alarmEventItem As List(Of AlarmEventItem) = eventMonitorViewModel.VehiclePastEventModel.AlarmEventList.ToList()
            Dim item As PastSettingPresetItem
            Dim tmpList As New List(Of PastSettingPresetItem)
            If presetItem.PresetData.VehiclePreset IsNot Nothing Then
                For Each ids In presetItem.PresetData.VehiclePreset.MatchingListId
                    item = New PastSettingPresetItem With {
                                .HasContent = True,
                                .ContentText = String.Join(",", If(alarmEventItem IsNot Nothing AndAlso alarmEventItem.Count > 0, alarmEventItem.FirstOrDefault(Function(x) x.MatchingListId = ids)?.EventItemName, String.Empty))
                                                  }
                    presetItem.VehiclePresetSettingList.Add(item)
                Next
            End If
        End If

        'Set Tooltip for AI VMD Setting
        If presetItem.PresetData.AiVmdPreset IsNot Nothing Then
            ' Each stored AI VMD alarm type becomes one row with its localized title; an unknown
            ' type gives an empty row.
            presetItem.IsShowAIVMDPresetSetting = isPresetControlVisible OrElse presetItem.PresetData.AiVmdPreset.IsFilterControlTurnOn
            If presetItem.AIVMDPresetSettingList Is Nothing Then
                presetItem.AIVMDPresetSettingList = New ObservableCollection(Of PastSettingPresetItem)
            Else
                presetItem.AIVMDPresetSettingList.Clear()
            End If

            Dim item As PastSettingPresetItem
            Dim tmpList As New List(Of PastSettingPresetItem)
            For Each ids In presetItem.PresetData.AiVmdPreset.AlarmType
                item = New PastSettingPresetItem With {
                        .ContentText = String.Join(",", ConvertLanguage(ids)),
                        .HasContent = True}
                presetItem.AIVMDPresetSettingList.Add(item)
            Next
        End If

        'Set Tooltip for Sound Detection Setting
        If presetItem.PresetData.SoundPreset IsNot Nothing Then
            ' Sound rows are built the same way as AI VMD rows, through the same ConvertLanguage
            ' table.
            presetItem.IsShowSoundPresetSetting = isPresetControlVisible OrElse presetItem.PresetData.SoundPreset.IsFilterControlTurnOn
            If presetItem.SoundPresetSettingList Is Nothing Then
                presetItem.SoundPresetSettingList = New ObservableCollection(Of PastSettingPresetItem)
            Else
                presetItem.SoundPresetSettingList.Clear()
            End If

            Dim item As PastSettingPresetItem
            Dim tmpList As New List(Of PastSettingPresetItem)
            For Each ids In presetItem.PresetData.SoundPreset.AlarmType
                item = New PastSettingPresetItem With {
                        .ContentText = String.Join(",", ConvertLanguage(ids)),
                        .HasContent = True}
                presetItem.SoundPresetSettingList.Add(item)
            Next
        End If

        'Set Tooltip for Occupancy Detection
        If presetItem.PresetData.OccupancyPreset IsNot Nothing Then
            ' Occupancy adds only a label, no list; the label is set only while the section is
            ' shown.
            presetItem.IsShowOccupancyPresetSetting = isPresetControlVisible OrElse presetItem.PresetData.OccupancyPreset.IsFilterControlTurnOn
            If presetItem.IsShowOccupancyPresetSetting Then
                presetItem.OccupancyDetection = $"{My.Resources.Resources.DisplayTextOccupancyDetection + ": "}"
            Else
                presetItem.OccupancyDetection = String.Empty
            End If
        End If

        'Set Tooltip for Anomaly Detection
        If presetItem.PresetData.AnomalyPreset IsNot Nothing AndAlso presetItem.PresetData.AnomalyPreset.IsFilterControlVisible = True Then
            ' Anomaly also requires IsFilterControlVisible; when that is False,
            ' IsShowAnomalyPresetSetting and AnomalyDetection keep their earlier values.
            presetItem.IsShowAnomalyPresetSetting = isPresetControlVisible OrElse presetItem.PresetData.AnomalyPreset.IsFilterControlTurnOn
            If presetItem.IsShowAnomalyPresetSetting Then
                presetItem.AnomalyDetection = $"{My.Resources.Resources.AnomalyEventControlTitle + ":"}"
            Else
                presetItem.AnomalyDetection = String.Empty
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the lower-case type keys stored in presets, both AI VMD and sound, to localized titles.
    ''' The match is exact and case-sensitive, and any other key returns an empty string.
    ''' </summary>
    Private Function ConvertLanguage(type As String) As String
        Select Case type
            Case "intruder detection"
                Return My.Resources.Resources.AIVMDIntruderDetectionTitle
            Case "loitering detection"
                Return My.Resources.Resources.AIVMDLoiteringDetectionTitle
            Case "cross line detection"
                Return My.Resources.Resources.AIVMDCrossLineDetecitonTitle
            Case "direction detection"
                Return My.Resources.Resources.AIVMDDirectionDectectionTitle
            Case "gunshot"
                Return My.Resources.Resources.SoundGunShotTitle
            Case "glass break"
                Return My.Resources.Resources.SoundGlassBreakTitle
            Case "vehicle horn"
                Return My.Resources.Resources.SoundVehicleHornTitle
            Case "yell"
                Return My.Resources.Resources.SoundYellTitle
            Case "audio detection"
                Return My.Resources.Resources.SoundAudioDetectionTitle
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Builds the face rows. An image-only row decoded from Base64Watchlist comes first when
    ''' present, then one text row per selected item, each with a trailing space. For example, a
    ''' watchlist image plus 2 items gives 3 rows; FacePreset must not be Nothing.
    ''' </summary>
    Public Function SetFacePresetSetting(presetData As PastEventUserPresetData) As List(Of PastSettingPresetItem)
        Dim tmpList As List(Of PastSettingPresetItem) = New List(Of PastSettingPresetItem)
        Dim header As PastSettingPresetItem = Nothing
        If presetData.FacePreset.Base64Watchlist IsNot Nothing Then
            header = New PastSettingPresetItem With {
                .Title = String.Empty,
                .ImageThumbnail = BaseViewModel.Base64ToImage(presetData.FacePreset.Base64Watchlist),
                .HasContent = True,
                .ContentText = String.Empty
            }

            tmpList.Add(header)
        End If

        If presetData.FacePreset.ItemSelectList IsNot Nothing AndAlso presetData.FacePreset.ItemSelectList.Count > 0 Then
            For Each item In presetData.FacePreset.ItemSelectList
                header = New PastSettingPresetItem With {
                                    .ContentText = $"{item} ",
                                    .HasContent = True}
                tmpList.Add(header)
            Next
        End If

        Return tmpList
    End Function

    ''' <summary>
    ''' Forwards only the stored data; presetItem must not be Nothing.
    ''' </summary>
    Public Sub RestorePresetItem(presetItem As PastEventPresetItemViewModel)
        RaiseEvent OnHandleRestorePresetItem(presetItem.PresetData)
    End Sub

    ''' <summary>
    ''' Removes the item from the visible list first, then saves with isDeletePreset True so the
    ''' subscriber can update the stored list; the name passed along is the current
    ''' PresetNameSetting.
    ''' </summary>
    Public Sub DeletePresetItem(presetItem As PastEventPresetItemViewModel)
        Try
            PresetList.Remove(presetItem)
            ' SaveSettingConfig is an Async Sub, so this returns before the write finishes, and
            ' errors from the write are logged inside it rather than caught here.
            SaveSettingConfig(True)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets IsDisplayTooltip on every item whose trimmed name equals the trimmed presetName
    ''' (case-sensitive) and clears it on all others. Items with a Nothing name are always cleared.
    ''' </summary>
    Public Sub DisplayTooltipPresetName(presetName As String)
        Try
            If PresetList IsNot Nothing Then
                For Each item As PastEventPresetItemViewModel In PresetList
                    If item.PresetName IsNot Nothing AndAlso item.PresetName.Trim.Equals(presetName.Trim) Then
                        item.IsDisplayTooltip = True
                    Else
                        item.IsDisplayTooltip = False
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub


#Region "IDisposable Support"
    ''' <summary>
    ''' Once set, later Dispose calls do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                ' _PresetSetting is released only inside this branch, that is, only when
                ' PresetList was still set.
                If PresetList IsNot Nothing Then
                    For Each item In PresetList
                        item.Dispose()
                    Next
                    PresetList.Clear()
                    ' Assigning through the property raises PropertyChanged, so bindings see the
                    ' list go away.
                    PresetList = Nothing

                    If _PresetSetting IsNot Nothing Then
                        _PresetSetting.Dispose()
                        _PresetSetting = Nothing
                    End If
                End If
            End If

            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' No finalizer work is needed after an explicit dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Steps in order: take the shared configuration or create one, find the current user's entry
    ''' by exact name or create a new one, and let the subscriber fill it through
    ''' OnHandleSetPresetItem. Then add the entry to the user list if no trimmed name matches,
    ''' serialize the whole configuration into one SettingInfo and save it. As an Async Sub, callers
    ''' cannot await it.
    ''' </summary>
    Private Async Sub SaveSettingConfig(Optional isDeletePreset As Boolean = False, Optional isLastestConditionSearch As Boolean = False)
        Try
            Dim settingInfoList As New List(Of SettingInfo)
            ' Dropped first so that on every save it is taken again from the current plugin
            ' configuration or created new.
            Me._PresetSetting = Nothing
            Dim userSettingPreset As PastEventUserPresetSetting = Nothing
            Dim userName = ASM300Service.CurrentUser()

            If PluginConfigUtils.EventMonitorUserSettingPreset IsNot Nothing Then
                _PresetSetting = PluginConfigUtils.EventMonitorUserSettingPreset
                ' This lookup compares names exactly, while the later add check trims them.
                userSettingPreset = _PresetSetting.UserList.FirstOrDefault(Function(x) x.Username.Equals(userName))
            Else
                _PresetSetting = New EventMonitorUserSettingPreset
            End If

            If userSettingPreset Is Nothing Then
                userSettingPreset = New PastEventUserPresetSetting
            End If

            ' IIf evaluates both branches and returns Object, which is converted to String here.
            Dim presetName As String = IIf(isLastestConditionSearch, My.Resources.Resources.DisplayTextLatestSearchCondition, Me.PresetNameSetting)
            RaiseEvent OnHandleSetPresetItem(userSettingPreset, presetName, isDeletePreset, isLastestConditionSearch)
            If userSettingPreset IsNot Nothing Then
                ' The entry is appended only when no user name matches after trimming, which keeps
                ' one entry per trimmed user name.
                If _PresetSetting.UserList.Where(Function(a) a.Username.Trim.Equals(userName.Trim)).Any() = False Then
                    userSettingPreset.Username = userName
                    _PresetSetting.UserList.Add(userSettingPreset)
                End If

                ' All users' presets are written as one JSON value under a fixed setting id and
                ' the plugin id.
                settingInfoList.Add(New SettingInfo With {
                    .SettingID = New Guid("b7d27780-6e25-4048-ab7a-61bdd1da0500"),
                    .PluginID = PluginDefinitions.PluginID,
                    .CharData = JsonConvert.SerializeObject(_PresetSetting)
                                    })
            End If

            ' On success a normal save clears the name, whose setter then disables the save
            ' button; a latest-condition save keeps the name.
            If Await ASMPluginSetting.SaveSettingsAsync(settingInfoList, True) = True Then
                If isLastestConditionSearch = False Then
                    Me.PresetNameSetting = String.Empty
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
#End Region

End Class
