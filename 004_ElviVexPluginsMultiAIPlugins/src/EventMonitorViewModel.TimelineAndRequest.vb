' Builds the past-event timeline grid and the alarm search request for the event monitor view
' model. GetPastEventTimelineAlarm calls GetPastEventTimelineInfor and then
' GetPastEventAlarmByTimeline, which turns the flat ListAlarmItemResult into one row per camera
' with one cell per time header. ClearDataTimeline resets the shared PastEventResultModel
' collections and counters when there is nothing to show. ActivePastEventTimelineDisplayMode uses
' IsFilterOnlyFace to decide whether the timeline mode is offered at all. ValidSearchAlarmItem
' gates a further search, CreateAlarmSearchRequest fills a request's sort, date range and
' per-system sections, and SeparateAlarmList splits results into batches sized by the parallelism
' setting.
Imports MediaControl
Imports Newtonsoft.Json
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.Runtime.Caching
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.FaceMatching.Common.ObjectModel
Imports ElviVex.Plugins.MultiAIPlugins.Helper
Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel


#Region "Private fields"

#End Region

#Region "Get past event time line alarm"

    ''' <summary>
    ''' Builds one AlarmlModel per camera, each holding exactly ListTimeHeader.Count cells, so every
    ''' row lines up column for column with the header. A time slot with no alarm gets a fresh empty
    ''' AlarmItemViewModel as a placeholder. When a result matches, the cell is the same object held
    ''' in ListAlarmItemResult, so its IndexDisplay is changed there too. If no results are loaded,
    ''' the timeline is cleared instead.
    ''' </summary>
    Private Sub GetPastEventAlarmByTimeline()
        _AlarmModel = New AlarmlModel
        _AlarmItemViewModel = New AlarmItemViewModel
        Try
            If PastEventResultModel.ListAlarmItemResult IsNot Nothing AndAlso PastEventResultModel.ListAlarmItemResult.Count > 0 Then
                PastEventResultModel.ListAlarmModelResult = New ObservableCollection(Of AlarmlModel)()
                For cameraindex As Integer = 0 To PastEventResultModel.ListCamera.Count - 1
                    _AlarmModel = New AlarmlModel With {
                    .Camera = PastEventResultModel.ListCamera(cameraindex),
                    .ListAlarm = New ObservableCollection(Of AlarmItemViewModel)()
                    }
                    For Each time In PastEventResultModel.ListTimeHeader
                        _AlarmItemViewModel = New AlarmItemViewModel
                        ' A slot takes only the first alarm in list order for that camera whose
                        ' time is after DateTimeMin and at or before DateTimeMax. For a slot from
                        ' 10:00 to 10:15, an alarm at 10:15 belongs here, but one at 10:00 falls
                        ' into the slot that ends at 10:00. A second alarm in the same slot is not
                        ' shown.
                        Dim _selectAlarmItem = PastEventResultModel.ListAlarmItemResult.FirstOrDefault(Function(obj) obj.CameraInfo IsNot Nothing AndAlso obj.CameraInfo.CameraID = _AlarmModel.Camera.CameraID AndAlso obj.DateItem > time.DateTimeMin AndAlso obj.DateItem <= time.DateTimeMax)
                        If _selectAlarmItem IsNot Nothing Then
                            _AlarmItemViewModel = _selectAlarmItem
                        End If
                        ' The header Id tells the view which column this cell belongs to.
                        ' Placeholders get it too.
                        _AlarmItemViewModel.IndexDisplay = time.Id
                        _AlarmModel.ListAlarm.Add(_AlarmItemViewModel)
                    Next

                    PastEventResultModel.ListAlarmModelResult.Add(_AlarmModel)
                Next

            Else
                ' No results means the camera rows, headers and counters are all reset, so no
                ' stale grid from an earlier search stays visible.
                ClearDataTimeline()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when both values fall on the same calendar day, whatever their time of day. For
    ''' example, 23:59 on one day and 00:00 on the next give False. DateTime.Kind is not considered.
    ''' </summary>
    Private Function CompareDate(date1 As Date, date2 As Date) As Boolean
        Dim ret As Boolean = False
        If date1.Year = date2.Year AndAlso date1.Month = date2.Month AndAlso date1.Day = date2.Day Then
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' check control when run
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetPastEventTimelineAlarm()
        ' The grid step reads ListCamera and ListTimeHeader as they stand when it runs, so it
        ' comes after the information step. An exception in either step is logged and leaves the
        ' model as it was at that point.
        Try
            'check date control
            GetPastEventTimelineInfor()
            'get past event search result
            GetPastEventAlarmByTimeline()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing happens if PastEventResultModel is Nothing. Each collection is replaced by a new
    ''' empty instance rather than cleared in place, so any code still holding an old collection
    ''' keeps its items. The two alarm item lists are replaced only when they already exist, so a
    ''' list that is Nothing stays Nothing.
    ''' </summary>
    Private Sub ClearDataTimeline()
        Try
            If PastEventResultModel IsNot Nothing Then
                PastEventResultModel.ListCamera = New ObservableCollection(Of AICameraInfo)()
                PastEventResultModel.ListTimeHeader = New ObservableCollection(Of TimeHeader)()
                PastEventResultModel.ListAlarmModelResult = New ObservableCollection(Of AlarmlModel)()
                If PastEventResultModel.ListAlarmItemResult IsNot Nothing Then
                    PastEventResultModel.ListAlarmItemResult = New ObservableCollection(Of AlarmItemViewModel)()
                End If
                If PastEventResultModel.ListAlarmItemResultToFilter IsNot Nothing Then
                    PastEventResultModel.ListAlarmItemResultToFilter = New ObservableCollection(Of AlarmItemViewModel)()
                End If
                If PastEventResultModel.ListAlarmModelResult IsNot Nothing Then
                    PastEventResultModel.ListAlarmModelResult = New ObservableCollection(Of AlarmlModel)()
                End If
                ' Setting TotalResultCount to 0 also makes ValidSearchAlarmItem refuse further
                ' paging, because a count of 0 loaded items is already greater than or equal to 0.
                PastEventResultModel.ResultCount = 0
                PastEventResultModel.TotalResultCount = 0
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the face model exists and has its filter on, and each of the other
    ''' six models is either Nothing or has its filter off. A missing face model, or any other
    ''' active filter, gives False. So does an exception.
    ''' </summary>
    Private Function IsFilterOnlyFace() As Boolean
        Dim ret As Boolean
        Try
            If FacePastEventModel IsNot Nothing AndAlso FacePastEventModel.IsOnFilter AndAlso
                ((PeoplePastEventModel IsNot Nothing AndAlso Not PeoplePastEventModel.IsOnFilter) OrElse PeoplePastEventModel Is Nothing) AndAlso
                ((AIVMDPastEventModel IsNot Nothing AndAlso Not AIVMDPastEventModel.IsOnFilter) OrElse AIVMDPastEventModel Is Nothing) AndAlso
                ((OccupancyPastEventModel IsNot Nothing AndAlso Not OccupancyPastEventModel.IsOnFilter) OrElse OccupancyPastEventModel Is Nothing) AndAlso
                ((VehiclePastEventModel IsNot Nothing AndAlso Not VehiclePastEventModel.IsOnFilter) OrElse VehiclePastEventModel Is Nothing) AndAlso
                ((AnomalyPastEventModel IsNot Nothing AndAlso Not AnomalyPastEventModel.IsOnFilter) OrElse AnomalyPastEventModel Is Nothing) AndAlso
                ((SoundPastEventModel IsNot Nothing AndAlso Not SoundPastEventModel.IsOnFilter) OrElse SoundPastEventModel Is Nothing) Then
                ret = True
            Else
                ret = False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ret = False
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' With only the face filter on, the timeline is made visible. It is left untouched if the
    ''' timeline mode is already both selected and visible. Otherwise the index goes back to 0, and
    ''' the selected type is reset to List if the timeline was already visible. With any other
    ''' filter combination, the list mode is forced and the timeline is collapsed.
    ''' </summary>
    Public Sub ActivePastEventTimelineDisplayMode()
        Try
            If IsFilterOnlyFace() Then
                ' ModeDisplayIndex 1 is also the value for which CreateAlarmSearchRequest asks the
                ' server for an ascending shot-date-time sort.
                If PastEventResultModel.IsActiveTimeline = Visibility.Visible AndAlso PastEventResultModel.ModeDisplayIndex = 1 AndAlso
                    PastEventResultModel.ModeDisplayItemSelected.ModeDisplayType = ModeDisplayType.TimeLine Then
                    Return
                End If
                If PastEventResultModel.IsActiveTimeline <> Visibility.Visible Then
                    PastEventResultModel.ModeDisplayIndex = 0
                Else
                    PastEventResultModel.ModeDisplayIndex = 0
                    PastEventResultModel.ModeDisplayItemSelected.ModeDisplayType = ModeDisplayType.List
                End If
                PastEventResultModel.IsActiveTimeline = Visibility.Visible
            Else
                PastEventResultModel.ModeDisplayItemSelected.ModeDisplayType = ModeDisplayType.List
                PastEventResultModel.IsActiveTimeline = Visibility.Collapsed
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

#Region "past event alarm search command"

    ''' <summary>
    ''' Returns False when a load is running, the search was cancelled, every reported result is
    ''' already loaded, the start date is after the end date, or the range is longer than 30 days.
    ''' Exactly 30 days passes, but 30 days and one second fails. These refusals are silent. Only
    ''' the configured result cap shows a message box.
    ''' </summary>
    Private Function ValidSearchAlarmItem() As Boolean
        Try
            If IsLoadingDataPastEventTab OrElse IsCancelRequestSearch OrElse
                PastEventResultModel.ListAlarmItemResultToFilter.Count >= PastEventResultModel.TotalResultCount OrElse SearchTimePastEventModel.DateFrom > SearchTimePastEventModel.DateTo OrElse (SearchTimePastEventModel.DateTo - SearchTimePastEventModel.DateFrom).TotalDays > 30 Then Return False
            Dim maxResultSearch As Integer = Utilities.GetMaxResultSearchConfig()
            ' If the cap is 500 and 500 items are already loaded, the user is told the maximum and
            ' no further request is made.
            If PastEventResultModel.ListAlarmItemResultToFilter.Count >= maxResultSearch Then
                Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.Resources.MaximumSearchResult, maxResultSearch), String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Return False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' An exception, for example when ListAlarmItemResultToFilter is Nothing, is treated as
            ' an invalid search.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fills the caller's request in place. If an exception occurs, the request keeps whatever
    ''' fields were set before it, and the exception is only logged.
    ''' </summary>
    Private Sub CreateAlarmSearchRequest(ByRef request As AlarmSearchRequest, isValidate As Boolean)
        Try
            ' Mode index 1 needs results in time order. Other modes send an empty SortData.
            If PastEventResultModel.ModeDisplayIndex = 1 Then
                request.Sort = New SortData() With {
                    .SortItem = "shot-date-time",
                    .SortType = "asc"
                }
            Else
                request.Sort = New SortData()
            End If

            If _IsSearchButtonClicked Then
                ' Manual dates are converted from local to server time. Quick search instead ends
                ' at the current server time and starts at the offset given by the selected range.
                ' All dates use a fixed en-US "yyyy-MM-dd HH:mm:ss" format, so the text does not
                ' vary with the user's culture.
                If Not SearchTimePastEventModel.IsQuickSearchDate Then
                    request.DateFrom = Utilities.ConvertLocalToServerTime(SearchTimePastEventModel.DateFrom).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                    request.DateTo = Utilities.ConvertLocalToServerTime(SearchTimePastEventModel.DateTo).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                Else
                    Dim curTime As Date = Utilities.ConvertLocalToServerTime(Date.Now)
                    request.DateFrom = Utilities.GetStartDateByTimeRange(SearchTimePastEventModel.SelectedTimeRange, curTime).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                    request.DateTo = curTime.ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                End If
            Else
                ' Without a search-button click, the range is the last 30 days in UTC. This uses
                ' ToUniversalTime rather than the server-time conversion used above.
                Dim curTime As Date = Date.Now.ToUniversalTime()
                request.DateFrom = curTime.AddDays(-30).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                request.DateTo = curTime.ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
            End If

            ' True when no analytics model has its filter on, that is, each model is Nothing or
            ' not filtering.
            Dim isNotFilter As Boolean = (FacePastEventModel Is Nothing OrElse Not FacePastEventModel.isOnFilter) AndAlso (PeoplePastEventModel Is Nothing OrElse Not PeoplePastEventModel.isOnFilter) AndAlso (AIVMDPastEventModel Is Nothing OrElse Not AIVMDPastEventModel.isOnFilter) AndAlso (SoundPastEventModel Is Nothing OrElse Not SoundPastEventModel.isOnFilter) AndAlso
                                            (OccupancyPastEventModel Is Nothing OrElse Not OccupancyPastEventModel.isOnFilter) AndAlso (AnomalyPastEventModel Is Nothing OrElse Not AnomalyPastEventModel.isOnFilter) AndAlso (VehiclePastEventModel Is Nothing OrElse Not VehiclePastEventModel.isOnFilter)

            ' A section is added only if the system has cameras and its model exists, and one of
            ' three things holds: its own filter is on, isValidate is set, or no filter is on at
            ' all. With only the face and vehicle filters on and isValidate False, a people
            ' section with cameras stays Nothing.
            Dim listCameraFace As List(Of CameraSectionItem) = CreateCameraSearchRequest(SystemType.Face)
            If listCameraFace.Any() AndAlso FacePastEventModel IsNot Nothing Then
                If FacePastEventModel.isOnFilter OrElse isValidate OrElse isNotFilter Then
                    request.SectionFace = New SectionFaceAlarmRequest()
                    request.SectionFace.Cameras = listCameraFace
                End If
            End If

            Dim listCameraPeople As List(Of CameraSectionItem) = CreateCameraSearchRequest(SystemType.People)
            If listCameraPeople.Any() AndAlso PeoplePastEventModel IsNot Nothing Then
                If PeoplePastEventModel.isOnFilter OrElse isValidate OrElse isNotFilter Then
                    request.SectionPeople = New SectionPeopleAlarmRequest()
                    request.SectionPeople.Cameras = listCameraPeople
                End If
            End If

            Dim listCameraAivmd As List(Of CameraSectionItem) = CreateCameraSearchRequest(SystemType.Aivmd)
            If listCameraAivmd.Any() AndAlso AIVMDPastEventModel IsNot Nothing Then
                If AIVMDPastEventModel.isOnFilter OrElse isValidate OrElse isNotFilter Then
                    request.SectionAIVMD = New SectionAIVmdAlarmRequest()
                    request.SectionAIVMD.Cameras = listCameraAivmd
                End If
            End If

            Dim listCameraSound As List(Of CameraSectionItem) = CreateCameraSearchRequest(SystemType.Sound)
            If listCameraSound.Any() AndAlso SoundPastEventModel IsNot Nothing Then
                If SoundPastEventModel.isOnFilter OrElse isValidate OrElse isNotFilter Then
                    request.SectionSound = New SectionSoundAlarmRequest()
                    request.SectionSound.Cameras = listCameraSound
                End If
            End If

            Dim listCameraOccupancy As List(Of CameraSectionItem) = CreateCameraSearchRequest(SystemType.PeopleCount)
            If listCameraOccupancy.Any() AndAlso OccupancyPastEventModel IsNot Nothing Then
                If OccupancyPastEventModel.isOnFilter OrElse isValidate OrElse isNotFilter Then
                    request.SectionOccupancy = New SectionOccupancyAlarmRequest()
                    request.SectionOccupancy.Cameras = listCameraOccupancy
                End If
            End If

            Dim listCameraVehicle As List(Of CameraSectionItem) = CreateCameraSearchRequest(SystemType.Vehicle)
            If listCameraVehicle.Any() AndAlso VehiclePastEventModel IsNot Nothing Then
                If VehiclePastEventModel.isOnFilter OrElse isValidate OrElse isNotFilter Then
                    request.SectionVehicle = New SectionVehicleAlarmRequest()
                    request.SectionVehicle.Cameras = listCameraVehicle
                End If
            End If

            Dim listCameraAnomaly As List(Of CameraSectionItem) = CreateCameraSearchRequest(SystemType.Anomaly)
            If listCameraAnomaly.Any() AndAlso AnomalyPastEventModel IsNot Nothing Then
                If AnomalyPastEventModel.isOnFilter OrElse isValidate OrElse isNotFilter Then
                    request.SectionAnomaly = New SectionAnomalyAlarmRequest()
                    request.SectionAnomaly.Cameras = listCameraAnomaly
                End If
            End If

            ' System-specific criteria are added only on the past event tab, and only for sections
            ' created above. The occupancy section never gets a detail call here, so it carries
            ' only its cameras.
            Select Case SelectedTab
                Case Constants.EventMonitorTabSelected.PastEventTab
                    If request.SectionFace IsNot Nothing Then
                        CreateFaceSearchRequest(request.SectionFace)
                    End If
                    If request.SectionPeople IsNot Nothing Then
                        CreatePeopleSearchRequest(request.SectionPeople)
                    End If
                    If request.SectionAIVMD IsNot Nothing Then
                        CreateAIVMDSearchRequest(request.SectionAIVMD)
                    End If
                    If request.SectionSound IsNot Nothing Then
                        CreateSoundSearchRequest(request.SectionSound)
                    End If
                    If request.SectionVehicle IsNot Nothing Then
                        CreateVehicleSearchRequest(request.SectionVehicle)
                    End If
                    If request.SectionAnomaly IsNot Nothing Then
                        CreateAnomalySearchRequest(request.SectionAnomaly)
                    End If
            End Select

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try
    End Sub

    ''' <summary>
    ''' Sets the alarm type to the single value "anomaly" only when the anomaly filter is on. A
    ''' section included only through isValidate or "no filter" keeps whatever AlarmType it already
    ''' had.
    ''' </summary>
    Private Sub CreateAnomalySearchRequest(ByRef request As SectionAnomalyAlarmRequest)
        Try
            If AnomalyPastEventModel Is Nothing OrElse Not AnomalyPastEventModel.isOnFilter Then Return
            Dim alarmType As New List(Of String) From {"anomaly"}
            request.AlarmType = alarmType
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the list into consecutive batches of at most the configured parallel thread count,
    ''' keeping the original order. Nothing gives an empty outer list, and so does an exception.
    ''' When the list already fits, the input list itself is returned as the only batch.
    ''' </summary>
    Private Function SeparateAlarmList(inputList As List(Of AlarmItemResult)) As List(Of List(Of AlarmItemResult))
        Try
            Dim outputList As New List(Of List(Of AlarmItemResult)), tmpList As New List(Of AlarmItemResult)
            If inputList Is Nothing Then
                Return outputList
            End If
            Dim maxThread = Utilities.GetMaxDegreeOfParallelThread()
            If inputList.Count <= maxThread Then
                outputList.Add(inputList)
                Return outputList
            End If

            Dim index = 0
            ' index counts the items in the current batch. When it reaches the maximum, the batch
            ' is stored and the next item starts a new batch with index set to 1. With 10 items
            ' and a maximum of 4, the batches are 4, 4 and 2.
            For Each item In inputList
                If index < maxThread Then
                    tmpList.Add(item)
                    index += 1
                Else
                    outputList.Add(tmpList)
                    tmpList = New List(Of AlarmItemResult)
                    tmpList.Add(item)
                    index = 1
                End If
            Next
            ' The last batch is added only if it holds items, so no empty batch is returned.
            If tmpList.Count > 0 Then
                outputList.Add(tmpList)
            End If
            Return outputList
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return New List(Of List(Of AlarmItemResult))
    End Function

#End Region

End Class
