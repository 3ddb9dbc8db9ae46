' Builds the per-section past-event search requests from the filter models, checks them before a
' search runs, and post-processes the alarms a search returns. Before a search,
' ValidSectionSearchRequest checks the date range, builds a throwaway AlarmSearchRequest through
' CreateAlarmSearchRequest, and passes it to ValidCameraSearchRequest. The Create*SearchRequest
' methods fill each section's request object from the checked items of the matching filter model.
' After a search, UpdateListAlarmPastEventTab enriches each returned alarm through
' UpdateDetailAlarmItem and appends it to the shared _TempResult until the user cancels or the
' configured cap is reached. That cap path sets _ExceedSearchResultConfig, which
' UpdateResultSearchContent later reads to choose the result-count text. Every method wraps its
' body in a Try that logs the exception and carries on.
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports ElviVex.Libs.Utls


Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

#Region "Fields"

#End Region

#Region "General Function"
    ''' <summary>
    ''' Results are not returned: they go into the shared _TempResult field. A Nothing list or a
    ''' missing PastEventResultModel returns at once, without touching _TempResult or the running
    ''' flags.
    ''' </summary>
    Private Sub UpdateListAlarmPastEventTab(ByVal alarmItemResults As List(Of AlarmItemViewModel))
        Try
            If alarmItemResults Is Nothing Then Return

            If PastEventResultModel Is Nothing Then
                Return
            End If

            ' The maximum is read again on every call and kept in the field, so a changed setting
            ' applies from the next batch.
            _NumberMaxResultConfig = Utilities.GetMaxResultSearchConfig()
            For Each alarmItem As AlarmItemViewModel In alarmItemResults
                ' Cancellation is checked before each item, so items added before the cancel stay
                ' in _TempResult. Only the cancel and cap exits clear _IsPastEventThreadRunning
                ' and _IsGettingAlarmPastEvent; a loop that runs to the end leaves both flags as
                ' they were.
                If IsCancelRequestSearch Then
                    ' Break while thread is stop by user.
                    _IsPastEventThreadRunning = False
                    _IsGettingAlarmPastEvent = False
                    Exit For
                End If

                ' The cap is checked against PastEventResultModel.ListAlarmItemResultToFilter, while
                ' this loop adds to _TempResult. With a configured maximum of 0 or less the
                ' test is true at once, so no item is added and _ExceedSearchResultConfig is
                ' set.
                If PastEventResultModel.ListAlarmItemResultToFilter.Count >= _NumberMaxResultConfig Then
                    ' Stop loading when reach NumberMaxResultConfig
                    _ExceedSearchResultConfig = True
                    _IsPastEventThreadRunning = False
                    _IsGettingAlarmPastEvent = False
                    Exit For
                End If

                ' Update alarm item detail. (EX: Select watchlist image, current ID information)
                UpdateDetailAlarmItem(alarmItem)

                ' Add to temp list.
                _TempResult.Add(alarmItem)

            Next
        Catch ex As Exception
            ' An exception part-way through the loop keeps whatever was already added and leaves
            ' both running flags unchanged.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The Select Case compares the exact runtime type, so a subclass of these view models matches
    ''' no case and gets no detail. Any other alarm type passes through unchanged.
    ''' </summary>
    Private Sub UpdateDetailAlarmItem(ByVal alarmItem As AlarmItemViewModel)
        Try
            Dim faceGetResponseItem As SectionFaceGetResponseItem = Nothing
            Dim alarmEventItem As AlarmEventItem
            Select Case alarmItem.[GetType]()
                Case GetType(FaceAlarmViewModel)
                    If DetailFaceAlamList IsNot Nothing Then
                        ' This takes the first detail entry whose matching_list_id is contained
                        ' in the alarm's MatchingListId. If none matches, Nothing is passed
                        ' on. If DetailFaceAlamList is Nothing, no detail is set at all.
                        faceGetResponseItem = DetailFaceAlamList.FirstOrDefault(Function(item) CType(alarmItem, FaceAlarmViewModel).MatchingListId IsNot Nothing AndAlso item.matching_list_id IsNot Nothing AndAlso CType(alarmItem, FaceAlarmViewModel).MatchingListId.Contains(item.matching_list_id))
                        ' The alarm is passed both as the target and as the first argument,
                        ' together with the looked-up detail, which may be Nothing.
                        CType(alarmItem, FaceAlarmViewModel).SetDetailFaceAlarmItem(alarmItem, faceGetResponseItem, True)
                    End If
                Case GetType(PeopleAlarmViewModel)
                    ' People and vehicle alarms have no guard like the face branch. Their detail
                    ' is looked up by the alarm's MatchingListId and handed on even when the
                    ' lookup finds nothing.
                    alarmEventItem = GetDetailPeopleAlarmByMatchingListID(alarmItem.MatchingListId)
                    CType(alarmItem, PeopleAlarmViewModel).SetDetailPeopleAlarmItem(alarmItem, alarmEventItem)
                Case GetType(VehicleAlarmViewModel)
                    alarmEventItem = GetDetailVehicleAlarmByMatchingListID(alarmItem.MatchingListId)
                    CType(alarmItem, VehicleAlarmViewModel).SetDetailVehicleAlarmItem(alarmItem, alarmEventItem)

            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The text is set inside a task started with Task.Factory.StartNew, so this method returns
    ''' before ResultCount changes. The surrounding Try covers only starting the task.
    ''' InstalledUICulture is the UI culture installed with the operating system, not the current
    ''' thread's culture.
    ''' </summary>
    Public Sub UpdateResultSearchContent(ByVal resultCount As Integer, ByVal totalResultCount As Integer)
        Try
            Threading.Tasks.Task.Factory.StartNew(Sub()
                                                      ' Format number due to current language.
                                                      Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InstalledUICulture
                                                      ' Check result count is limited.
                                                      If _ExceedSearchResultConfig = True Then
                                                          ' _ExceedSearchResultConfig is read when the task
                                                          ' runs, not when the method is called. With the flag
                                                          ' True, resultCount 1000 and totalResultCount 25000
                                                          ' give the formatted 1000, AlarmResultText, and then
                                                          ' the formatted 25000 with InTotal in parentheses.
                                                          ' With the flag False, the total is left out.
                                                          PastEventResultModel.ResultCount = Utilities.FormatNumber(resultCount, Constants.AlarmTypeConst.ThreeDecimal, culture) + " " + My.Resources.Resources.AlarmResultText + " (" + Utilities.FormatNumber(totalResultCount, Constants.AlarmTypeConst.ThreeDecimal, culture) + " " + My.Resources.Resources.InTotal + ")"
                                                      Else
                                                          PastEventResultModel.ResultCount = Utilities.FormatNumber(resultCount, Constants.AlarmTypeConst.ThreeDecimal, culture) + " " + My.Resources.Resources.AlarmResultText
                                                      End If
                                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#Region "Search request functions"
    ''' <summary>
    ''' Create camera search request.
    ''' </summary>
    ''' <param name="systemType">systemType</param>
    ''' <returns>List (CameraID, SrvID)</returns>
    Private Function CreateCameraSearchRequest(ByVal systemType As Constants.SystemType) As List(Of CameraSectionItem)
        ' Builds the list of cameras for one system type from the camera model of the selected
        ' tab: CameraServerItemLiveModel for the live tab and CameraServerItem for the past tab.
        ' Any other tab gives an empty list.
        Try
            Dim cameraSectionItemList As New List(Of CameraSectionItem)
            Select Case SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab
                    For Each cameraItem As CameraViewModel In CameraServerItemLiveModel.CameraInfoList
                        ' A camera counts only if SupportedCameraList has this system type
                        ' and that entry's IsCheckedSupported is not False. Duplicates are not
                        ' removed.
                        Dim supportedCameraItem As SupportedCameraItem = CameraServerItemLiveModel.SupportedCameraList.FirstOrDefault(Function(itemSupported) itemSupported.SupportedValue.Equals(systemType.ToString.ToLower()))
                        ' Trace of the filter below. If the supported entry is missing or its
                        ' IsCheckedSupported is False, the value becomes False and the camera is
                        ' skipped. Otherwise the camera's IsChecked is copied. A Nothing IsChecked
                        ' passes the first test but fails HasValue, so in the end only cameras
                        ' with IsChecked True are added.
                        Dim isCheckedSupported As Boolean?
                        If supportedCameraItem Is Nothing OrElse supportedCameraItem.IsCheckedSupported.Equals(False) Then
                            isCheckedSupported = False
                        Else
                            isCheckedSupported = cameraItem.IsChecked
                        End If

                        ' The capability names are lowercased before matching, but SupportedValue
                        ' is compared with Equals against the lowercased system type name. A
                        ' SupportedValue is therefore found only if it is stored in lowercase.
                        If isCheckedSupported Is Nothing OrElse isCheckedSupported = True Then
                            ' Select all supported-camera
                            If (cameraItem.Capability IsNot Nothing AndAlso cameraItem.Capability.ConvertAll(Function(d) d.ToLower).Contains(systemType.ToString.ToLower)) AndAlso (isCheckedSupported.HasValue) Then
                                cameraSectionItemList.Add(New CameraSectionItem With {
                                                          .CameraID = cameraItem.CameraId,
                                                          .SrvId = cameraItem.SrvId
                                                          })
                            End If
                        End If
                    Next
                ' The same rule as on the live tab. Here a null CameraServerItem or camera list
                ' gives an empty result instead of going to the Catch, but SupportedCameraList
                ' itself is not checked.
                Case Constants.EventMonitorTabSelected.PastEventTab
                    If CameraServerItem IsNot Nothing AndAlso CameraServerItem.CameraInfoList IsNot Nothing Then
                        For Each cameraItem As CameraViewModel In CameraServerItem.CameraInfoList
                            Dim supportedCameraItem As SupportedCameraItem = CameraServerItem.SupportedCameraList.FirstOrDefault(Function(itemSupported) itemSupported.SupportedValue.Equals(systemType.ToString.ToLower()))
                            Dim isCheckedSupported As Boolean?
                            If supportedCameraItem Is Nothing OrElse supportedCameraItem.IsCheckedSupported.Equals(False) Then
                                isCheckedSupported = False
                            Else
                                isCheckedSupported = cameraItem.IsChecked
                            End If

                            If isCheckedSupported Is Nothing OrElse isCheckedSupported = True Then
                                ' Select all supported-camera
                                If (cameraItem.Capability IsNot Nothing AndAlso cameraItem.Capability.ConvertAll(Function(d) d.ToLower).Contains(systemType.ToString.ToLower)) AndAlso (isCheckedSupported.HasValue) Then
                                    cameraSectionItemList.Add(New CameraSectionItem With {
                                                              .CameraID = cameraItem.CameraId,
                                                              .SrvId = cameraItem.SrvId
                                                              })
                                End If
                            End If
                        Next
                    End If
            End Select

            Return cameraSectionItemList
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Any failure, such as a null live model, gives an empty list, which the camera
            ' validation then reports as no camera selected.
            Return New List(Of CameraSectionItem)
        End Try
    End Function

    ''' <summary>
    ''' Sections are checked in a fixed order: Face, People, AIVMD, Sound, Occupancy, Vehicle,
    ''' Anomaly. The first section whose filter is on but which has no cameras clears
    ''' IsLoadingDataPastEventTab, shows that section's message and returns False, so at most one
    ''' message appears. Dispatcher.Invoke runs the message box on the UI thread and waits for it,
    ''' so this can be called from a worker thread.
    ''' </summary>
    Private Function ValidCameraSearchRequest(ByVal request As AlarmSearchRequest) As Boolean
        Try
            If FacePastEventModel IsNot Nothing AndAlso FacePastEventModel.IsOnFilter Then
                ' Face model is on filter.
                If request.SectionFace Is Nothing OrElse request.SectionFace.Cameras.Count = 0 Then
                    ' Warning: No camera is selected for face section filter
                    IsLoadingDataPastEventTab = False
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoFaceCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect, True), False, True, 1.0)
                                                                         End Sub)
                    Return False
                End If
            End If

            If PeoplePastEventModel IsNot Nothing AndAlso PeoplePastEventModel.IsOnFilter Then
                ' people model is on filter.
                If request.SectionPeople Is Nothing OrElse request.SectionPeople.Cameras.Count = 0 Then
                    ' Warning: No camera is selected for people section filter
                    IsLoadingDataPastEventTab = False
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoPeopleCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect, True), False, True, 1.0)
                                                                         End Sub)
                    Return False
                End If
            End If


            If AIVMDPastEventModel IsNot Nothing AndAlso AIVMDPastEventModel.IsOnFilter Then
                ' AIVMD model is on filter.
                If request.SectionAIVMD Is Nothing OrElse request.SectionAIVMD.Cameras.Count = 0 Then
                    ' Warning: No camera is selected for AIVMD section filter
                    IsLoadingDataPastEventTab = False
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoAIVMDCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect, True), False, True, 1.0)
                                                                         End Sub)
                    Return False
                End If
            End If

            If SoundPastEventModel IsNot Nothing AndAlso SoundPastEventModel.IsOnFilter Then
                ' Sound model is on filter.
                If request.SectionSound Is Nothing OrElse request.SectionSound.Cameras.Count = 0 Then
                    ' Warning: No camera is selected for Sound section filter
                    IsLoadingDataPastEventTab = False
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoSoundCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect, True), False, True, 1.0)
                                                                         End Sub)
                    Return False
                End If
            End If

            If OccupancyPastEventModel IsNot Nothing AndAlso OccupancyPastEventModel.IsOnFilter Then
                ' Occupancy model is on filter.
                If request.SectionOccupancy Is Nothing OrElse request.SectionOccupancy.Cameras.Count = 0 Then
                    ' Warning: No camera is selected for Occupancy section filter
                    IsLoadingDataPastEventTab = False
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoOccupancyCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect, True), False, True, 1.0)
                                                                         End Sub)
                    Return False
                End If
            End If

            If VehiclePastEventModel IsNot Nothing AndAlso VehiclePastEventModel.IsOnFilter Then
                ' Vehicle model is on filter.
                If request.SectionVehicle Is Nothing OrElse request.SectionVehicle.Cameras.Count = 0 Then
                    ' Warning: No camera is selected for Vehicle section filter
                    IsLoadingDataPastEventTab = False
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoVehicleCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect, True), False, True, 1.0)
                                                                         End Sub)
                    Return False
                End If
            End If

            If AnomalyPastEventModel IsNot Nothing AndAlso AnomalyPastEventModel.IsOnFilter Then
                ' Anomaly model is on filter.
                If request.SectionAnomaly Is Nothing OrElse request.SectionAnomaly.Cameras.Count = 0 Then
                    ' Warning: No camera is selected for Anomaly section filter
                    IsLoadingDataPastEventTab = False
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                             Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoAnomalyCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.NoCameraFilterSelect, True), False, True, 1.0)
                                                                         End Sub)
                    Return False
                End If
            End If


            ' This catches the case where no section filter is on, or every filtered section
            ' passed but all of them are still empty. For example, with only Face on and two face
            ' cameras, the first block passes, this test is False, and the method returns True.
            If (request.SectionFace Is Nothing OrElse request.SectionFace.Cameras.Count = 0) AndAlso
                (request.SectionPeople Is Nothing OrElse request.SectionPeople.Cameras.Count = 0) AndAlso
                (request.SectionAIVMD Is Nothing OrElse request.SectionAIVMD.Cameras.Count = 0) AndAlso
                (request.SectionSound Is Nothing OrElse request.SectionSound.Cameras.Count = 0) AndAlso
                (request.SectionOccupancy Is Nothing OrElse request.SectionOccupancy.Cameras.Count = 0) AndAlso
                (request.SectionAnomaly Is Nothing OrElse request.SectionAnomaly.Cameras.Count = 0) AndAlso
                (request.SectionVehicle Is Nothing OrElse request.SectionVehicle.Cameras.Count = 0) Then
                ' Warning: No camera is selected for any section filter.
                IsLoadingDataPastEventTab = False
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoCameraSelectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                                                                     End Sub)
                Return False
            End If
        Catch ex As Exception
            ' An exception falls through to Return True, so the caller goes on as if the cameras
            ' were valid.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Return True
    End Function
    ''' <summary>
    ''' The order of the checks decides the result. Any of People, AIVMD, Sound or Occupancy being
    ''' on gives False first. Otherwise Face, Vehicle or Anomaly being on gives True. For example,
    ''' Face and Vehicle on with the rest off gives True, and no filter on gives False.
    ''' </summary>
    Private Function IsOnlyFaceFiltered() As Boolean
        Try
            If PeoplePastEventModel IsNot Nothing AndAlso PeoplePastEventModel.IsOnFilter Then
                Return False
            End If
            If AIVMDPastEventModel IsNot Nothing AndAlso AIVMDPastEventModel.IsOnFilter Then
                Return False
            End If
            If SoundPastEventModel IsNot Nothing AndAlso SoundPastEventModel.IsOnFilter Then
                Return False
            End If
            If OccupancyPastEventModel IsNot Nothing AndAlso OccupancyPastEventModel.IsOnFilter Then
                Return False
            End If
            If FacePastEventModel IsNot Nothing AndAlso FacePastEventModel.IsOnFilter Then
                Return True
            End If
            If VehiclePastEventModel IsNot Nothing AndAlso VehiclePastEventModel.IsOnFilter Then
                Return True
            End If
            If AnomalyPastEventModel IsNot Nothing AndAlso AnomalyPastEventModel.IsOnFilter Then
                Return True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Validate before exec search slot.
    ''' </summary>

    Private Function ValidSectionSearchRequest() As Boolean
        ' The range is checked only for a custom date search; quick-search dates skip it. A span
        ' of exactly 30.0 days passes, while 30 days and one hour (30.04 TotalDays) fails, as does
        ' a From later than To. Unlike the camera checks, this message box is shown directly,
        ' without the dispatcher.
        Try
            If SearchTimePastEventModel.IsQuickSearchDate = False Then
                If SearchTimePastEventModel.DateFrom > SearchTimePastEventModel.DateTo OrElse (SearchTimePastEventModel.DateTo - SearchTimePastEventModel.DateFrom).TotalDays > 30 Then ' Max search range is 30 day.
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.InvalidTimeRange, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                    Return False
                End If
            End If


            ' Check camera selected.
            Dim searchRequest As New AlarmSearchRequest()
            ' The request is built only so its camera lists can be checked and is then discarded.
            ' The search itself has to build its own.
            CreateAlarmSearchRequest(searchRequest, True)
            ' A False result here means ValidCameraSearchRequest has already shown its message and
            ' cleared the loading flag.
            If ValidCameraSearchRequest(searchRequest) = False Then
                Return False
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Nothing is set unless the face filter is on. Once it is on, AlarmType is always
    ''' "listed-alarm", and the rest depends on the face sub-tab. If GetFaceControlTabSelected
    ''' leaves the index at -1 or returns any other tab, no case matches and only AlarmType is set.
    ''' </summary>
    Private Sub CreateFaceSearchRequest(ByRef request As SectionFaceAlarmRequest)
        Try
            If FacePastEventModel IsNot Nothing AndAlso FacePastEventModel.IsOnFilter Then
                request.AlarmType = "listed-alarm"
                Dim AlarmControlSelectedIndex As Integer = -1
                GetFaceControlTabSelected(AlarmControlSelectedIndex)
                Select Case AlarmControlSelectedIndex
                    Case SectionFaceAlarmTab.WatchlistAlarmTab
                        ' An empty or missing watchlist leaves MatchingListID as it was instead of
                        ' sending an empty ID.
                        If FacePastEventModel.WatchlistItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(FacePastEventModel.WatchlistItem.MatchingListId) Then
                            request.MatchingListID = FacePastEventModel.WatchlistItem.MatchingListId
                        End If
                    Case SectionFaceAlarmTab.GeneralAlarmTab
                        Dim listEvent As List(Of String) = New List(Of String)
                        ' FacePastEventModel.AlarmEventList is not null-checked here, unlike in
                        ' the other sections. An exception would be logged and would leave only
                        ' AlarmType set.
                        For Each item As AlarmEventItem In FacePastEventModel.AlarmEventList
                            If item.IsCheckedEvent Then
                                listEvent.Add(item.EventItemValue)
                            End If
                        Next

                        ' The list is never Nothing at this point. When no event is checked,
                        ' Category is left untouched rather than given an empty list.
                        If listEvent IsNot Nothing AndAlso listEvent.Count > 0 Then
                            request.Category = listEvent
                        End If

                End Select
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Each checked item's MatchingListId is added as it is, with no removal of duplicates or empty
    ''' values. MatchingListID is assigned only when at least one item is checked.
    ''' </summary>
    Private Sub CreatePeopleSearchRequest(ByRef request As SectionPeopleAlarmRequest)
        Try
            If PeoplePastEventModel IsNot Nothing AndAlso PeoplePastEventModel.IsOnFilter AndAlso PeoplePastEventModel.AlarmEventList IsNot Nothing Then
                request.AlarmType = "listed-alarm"
                Dim listMatchingListId As List(Of String) = New List(Of String)
                For Each item As AlarmEventItem In PeoplePastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        listMatchingListId.Add(item.MatchingListId)
                    End If
                Next

                If listMatchingListId IsNot Nothing AndAlso listMatchingListId.Count > 0 Then
                    request.MatchingListID = listMatchingListId
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the people section: checked items' MatchingListId values become
    ''' MatchingListID, and AlarmType is "listed-alarm" whenever the filter is on with a list
    ''' present.
    ''' </summary>
    Private Sub CreateVehicleSearchRequest(ByRef request As SectionVehicleAlarmRequest)
        Try
            If VehiclePastEventModel IsNot Nothing AndAlso VehiclePastEventModel.IsOnFilter AndAlso VehiclePastEventModel.AlarmEventList IsNot Nothing Then
                request.AlarmType = "listed-alarm"
                Dim listMatchingListId As List(Of String) = New List(Of String)
                For Each item As AlarmEventItem In VehiclePastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        listMatchingListId.Add(item.MatchingListId)
                    End If
                Next

                If listMatchingListId IsNot Nothing AndAlso listMatchingListId.Count > 0 Then
                    request.MatchingListID = listMatchingListId
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Unlike face and people, AIVMD sends its checked event types in AlarmType itself. Matching on
    ''' EventItemValue is exact and case-sensitive, and unknown values are dropped. For example,
    ''' "loitering detection" and "cross line detection" give ["loitering", "cross-line"]. If
    ''' nothing maps, AlarmType is left unset.
    ''' </summary>
    Private Sub CreateAIVMDSearchRequest(ByRef request As SectionAIVmdAlarmRequest)
        Try
            If AIVMDPastEventModel IsNot Nothing AndAlso AIVMDPastEventModel.IsOnFilter AndAlso AIVMDPastEventModel.AlarmEventList IsNot Nothing Then
                Dim listAIVMD As New List(Of String)
                For Each item As AlarmEventItem In AIVMDPastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        ' Map event item value to the standard event type.
                        Select Case item.EventItemValue
                            Case "intruder detection"
                                listAIVMD.Add("Intruder") ' when add to list, the first charactor is capitalized.
                            Case "loitering detection"
                                listAIVMD.Add("loitering")
                            Case "cross line detection"
                                listAIVMD.Add("cross-line")
                            Case "direction detection"
                                listAIVMD.Add("direction")
                        End Select
                    End If
                Next
                ' Since listAIVMD is never Nothing, the test really checks Count. An empty
                ' selection leaves the request's AlarmType as it was.
                If listAIVMD IsNot Nothing AndAlso listAIVMD.Count > 0 Then
                    request.AlarmType = listAIVMD
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the checked sound events to request strings with exact, case-sensitive matching, and
    ''' drops unknown values. For example, "glass break" and "audio detection" give ["glass-break",
    ''' "audio-alarm"]. AlarmType is assigned only when at least one value maps.
    ''' </summary>
    Private Sub CreateSoundSearchRequest(ByRef request As SectionSoundAlarmRequest)
        Try
            If SoundPastEventModel IsNot Nothing AndAlso SoundPastEventModel.IsOnFilter AndAlso SoundPastEventModel.AlarmEventList IsNot Nothing Then
                Dim listSound As New List(Of String)
                For Each item As AlarmEventItem In SoundPastEventModel.AlarmEventList
                    If item.IsCheckedEvent Then
                        ' Map event item value to the standard event type.
                        Select Case item.EventItemValue
                            Case "gunshot"
                                listSound.Add("gunshot")
                            Case "glass break"
                                listSound.Add("glass-break")
                            Case "vehicle horn"
                                listSound.Add("vehicle-horn")
                            Case "yell"
                                listSound.Add("yell")
                            Case "audio detection"
                                listSound.Add("audio-alarm")
                        End Select
                    End If
                Next
                If listSound IsNot Nothing AndAlso listSound.Count > 0 Then
                    request.AlarmType = listSound
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Occupancy has no event list: when its filter is on, only the fixed AlarmType "occupancy" is
    ''' set. Otherwise the request is left unchanged.
    ''' </summary>
    Private Sub CreateOccupancySearchRequest(ByRef request As SectionOccupancyAlarmRequest)
        Try
            If OccupancyPastEventModel IsNot Nothing AndAlso OccupancyPastEventModel.IsOnFilter Then
                request.AlarmType = "occupancy"
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

#End Region
End Class
