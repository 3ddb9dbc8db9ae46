' Runs past-alarm searches against the server for the past event tab and turns the results into
' alarm item view models. A first search opens a search session, waits, loads the first page and
' fills the list. A scroll search instead fetches the next page in the background through
' GetAlarmFromAnotherThread. That method splits the page, builds each item with its thumbnail on
' the thread pool, and stores the ordered lists in _LocalCachePastAlarmModels. Threads share
' _SearchSessionID, _RetryTime, the _IsPastEventThreadRunning and _IsGettingAlarmPastEvent flags,
' and _LocalAlarmPastEventThread, which is keyed by result index. The timeline methods then turn
' the listed alarms into time headers and a camera list.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Globalization
Imports System.Threading
Imports System.Text
Imports ElviVex.Plugins.Common
Imports System.Collections.Concurrent

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel


#Region "Event and property"
#End Region

#Region "Live Event: Alarm search"

    'cache result

    'Exceed search result

    Public Sub SearchAlarmRequest(token As CancellationToken, scrollFlag As Boolean)
        ' Two paths. With scrollFlag False a new session is opened and its first page loaded; with
        ' True the next page comes from the background cache. Both then refresh the timeline and
        ' load-more button and may start the next background fetch. Exceptions are logged, not
        ' rethrown.
        Try
            'Do nothing when timeline navigator
            If token.IsCancellationRequested Then Return
            If scrollFlag = False Then
                Dim alarmSearchRequest As New AlarmSearchRequest
                CreateAlarmSearchRequest(alarmSearchRequest, False)
                ' Cleared before the request, so a failed session request leaves no stale ID and
                ' the fetch below is skipped.
                _SearchSessionID = String.Empty
                Dim sessionResponse = RequestAPI.GetInstance.GetAlarmSearchSession(alarmSearchRequest)
                If sessionResponse IsNot Nothing AndAlso sessionResponse.StatusBody IsNot Nothing _
                    AndAlso "true".Equals(sessionResponse.StatusBody.Status) _
                    AndAlso sessionResponse.ResultBody IsNot Nothing AndAlso Not String.IsNullOrEmpty(sessionResponse.ResultBody.SessionId) Then
                    _SearchSessionID = sessionResponse.ResultBody.SessionId
                Else
                    If sessionResponse IsNot Nothing AndAlso sessionResponse.StatusBody IsNot Nothing _
                    AndAlso sessionResponse.StatusBody.Details IsNot Nothing Then
                        ' The flag is assigned, not only set, so a failure whose details hold no
                        ' matching code and message resets it to False.
                        _SessionExceedLimit = sessionResponse.StatusBody.Details.Where(Function(a) "S0001".Equals(a.Code) AndAlso "Session upper limit".Equals(a.Message)).Any
                    End If
                End If

                If Not String.IsNullOrEmpty(_SearchSessionID) Then
                    ' Waits 2 s so the server can prepare the results.
                    Thread.Sleep(2000)
                    Dim totalRs As Integer = 0
                    ' The scroll flag is False here, so the request keeps its default paging
                    ' values.
                    Dim alarmResultResponse = SearchResultAlarmRequest(token, New AlarmSearchResultRequest)

                    ' Only registered face detection events are counted.
                    If alarmResultResponse IsNot Nothing AndAlso alarmResultResponse.StatusBody IsNot Nothing _
                        AndAlso "true".Equals(alarmResultResponse.StatusBody.Status) AndAlso alarmResultResponse.ResultBody IsNot Nothing Then
                        ' With only the face filter on, the face option is enabled only when at
                        ' least one result has the "Registered face detection" alarm name.
                        If IsOnlyFaceFiltered() Then
                            totalRs = alarmResultResponse.ResultBody.SearchResult.FindAll(Function(a) a.AlarmName.Equals("Registered face detection")).Count
                            PastEventResultModel.IsShowFaceEnable = totalRs > 0
                        End If
                        ' Integer.Parse throws on a non-numeric count; the outer Catch then logs
                        ' it and the list is not filled.
                        PastEventResultModel.TotalResultCount = Integer.Parse(alarmResultResponse.ResultBody.ResultCount)
                        FillAlarmFromSearchResult(token, alarmResultResponse.ResultBody.SearchResult)
                    End If
                End If
            Else
                ' Reset before the background fetch, which sets it again if the server reports
                ' code C0005.
                _SessionExpiredTime = False
                PastEventResultModel.IsDisplayLoadMoreButton = False
                RaiseEvent OnHandleEventMonitorSizeChanged()
                ' The fetch runs here synchronously only when no other fetch is running and the
                ' cache is empty; otherwise what an earlier fetch cached is used.
                If _IsPastEventThreadRunning = False AndAlso _LocalCachePastAlarmModels.Count = 0 Then
                    GetAlarmFromAnotherThread(token)
                End If
                ' Dispatcher.Invoke blocks this worker until the loading flag is cleared and the
                ' message box call returns on the UI thread.
                If BaseClientApi.HasExceptionErrorRequest Then
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Me.IsLoadingDataPastEventTab = False
                                                              Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                                                          End Sub)
                End If
                FillAlarmFromCache(token)

            End If
            ' In timeline mode the camera-by-time grid is built again from all the results listed.
            If PastEventResultModel.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.TimeLine Then
                Application.Current.Dispatcher.Invoke(Sub() GetPastEventTimelineAlarm())
            End If
            ' The button shows only while fewer results are listed than the server total and the
            ' search was not cancelled. For example, 50 of 120 shows it, and 120 of 120 hides it.
            PastEventResultModel.IsDisplayLoadMoreButton = IIf(PastEventResultModel.ResultCount < PastEventResultModel.TotalResultCount AndAlso IsCancelRequestSearch = False, True, False)
            RaiseEvent OnHandleEventMonitorSizeChanged()
            SearchAlarmCompleted()
            ' The next page is prefetched only when there was no connection error and the
            ' result-limit flag is not set.
            If BaseClientApi.HasExceptionErrorRequest = False AndAlso _ExceedSearchResultConfig = False Then StartNewThreadGetAlarm(token)
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        Finally

        End Try

    End Sub

    ' Runs SearchAlarmRequest off the UI thread; it sleeps and marshals to the dispatcher itself.
    Private Function InitializeSearchAlarmTask(token As CancellationToken, scrollFlag As Boolean) As Task
        Return Task.Run(Sub() SearchAlarmRequest(token, scrollFlag))
    End Function

#Region "Search alarm request"
    Private Function SearchResultAlarmRequest(token As CancellationToken, request As AlarmSearchResultRequest, Optional scrollFlag As Boolean = False, Optional searchLatestSessionID As String = Nothing) As AlarmsResultResponse
        ' Fetches one page for the session and returns the response, or Nothing on cancellation or
        ' exception. Parameter errors are retried after a 2 s pause by calling itself, up to
        ' AppConstant.SearchRetryTime attempts.
        Try
            If token.IsCancellationRequested Then Return Nothing
            If scrollFlag = True Then
                ' Paging is 1-based and starts after the items already listed; with 50 listed,
                ' ResultFrom is 51. The count is clipped to what remains: total 120 with 100
                ' listed asks for at most 20.
                request.ResultFrom = PastEventResultModel.ListAlarmItemResultToFilter.Count + 1
                If PastEventResultModel.TotalResultCount - PastEventResultModel.ResultCount < request.ResultCount Then
                    request.ResultCount = PastEventResultModel.TotalResultCount - PastEventResultModel.ResultCount
                End If
            End If

            ' A given searchLatestSessionID overrides the stored session.
            Dim sessionID As String = IIf(String.IsNullOrEmpty(searchLatestSessionID) = False, searchLatestSessionID, _SearchSessionID)

            Dim alarmResultResponse = RequestAPI.GetInstance.GetAlarmSearchResult(request, sessionID)
            Dim hasError = False
            ' Exit For inside the Select leaves the loop, so the first detail with a listed code
            ' decides. An S0001 detail ends the scan without marking an error.
            If alarmResultResponse IsNot Nothing AndAlso alarmResultResponse.StatusBody IsNot Nothing AndAlso alarmResultResponse.StatusBody.Details IsNot Nothing Then
                For Each item In alarmResultResponse.StatusBody.Details
                    Select Case item.Code
                        Case AppConstant.ResponseCode00002 'Parameter is missing
                            hasError = True
                            Exit For
                        Case AppConstant.ResponseCode00003 'Wrong format date parameter
                            hasError = True
                            Exit For
                        Case "S0001"
                            If "Session upper limit".Equals(item.Message) Then
                                _SessionExceedLimit = True
                            End If
                            Exit For
                    End Select
                Next
            End If
            If Not hasError Then
                ' A success resets the retry counter shared by all calls.
                _RetryTime = 0
                If alarmResultResponse IsNot Nothing AndAlso alarmResultResponse.StatusBody IsNot Nothing _
                    AndAlso "true".Equals(alarmResultResponse.StatusBody.Status) _
                    AndAlso alarmResultResponse.ResultBody IsNot Nothing _
                    AndAlso Not String.IsNullOrWhiteSpace(alarmResultResponse.ResultBody.ResultCount) _
                    AndAlso PastEventResultModel IsNot Nothing AndAlso String.IsNullOrEmpty(searchLatestSessionID) Then
                    ' Updated only for the stored session, not when searchLatestSessionID is
                    ' given; the string count is converted implicitly to Integer.
                    PastEventResultModel.TotalResultCount = alarmResultResponse.ResultBody.ResultCount
                End If
                Return alarmResultResponse
            Else
                ' Counts consecutive failures. With SearchRetryTime 3, two failures each wait 2 s
                ' and retry; the third shows the timeout message, resets the counter and returns
                ' the failed response.
                _RetryTime = _RetryTime + 1
                If _RetryTime = AppConstant.SearchRetryTime Then
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.SearchCommandTimeoutMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                                                          End Sub)
                    _RetryTime = 0
                    Return alarmResultResponse
                Else
                    Thread.Sleep(2000)
                    ' Retries the same request object; with scrollFlag its paging is recomputed
                    ' from the current counts.
                    Return SearchResultAlarmRequest(token, request, scrollFlag, searchLatestSessionID)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Get Alarm from another thread"

    'Send request in separated thread without response/callback
    'Then after finish these threads it will start call the request normally
    Private Sub GetAlarmFromAnotherThread(token As CancellationToken)
        ' Set first so SearchAlarmRequest won't start a second fetch and the queued workers
        ' proceed. Clearing it stops queueing in OpenThreadGetAlarmPastEventTab.
        _IsPastEventThreadRunning = True
        Try
            _LocalCachePastAlarmModels.Clear()
            ' With scrollFlag True, the request asks for the page after the items already listed.
            Dim alarmResultResponse = SearchResultAlarmRequest(token, New AlarmSearchResultRequest, True)
            If alarmResultResponse IsNot Nothing AndAlso alarmResultResponse.StatusBody IsNot Nothing Then
                Select Case alarmResultResponse.StatusBody.Status
                    Case "false"
                        If alarmResultResponse.StatusBody.Details IsNot Nothing Then
                            ' A C0005 detail marks the session as expired.
                            If alarmResultResponse.StatusBody.Details.Where(Function(a) "C0005".Equals(a.Code)).Any Then
                                _SessionExpiredTime = True
                            End If
                        End If
                        _IsPastEventThreadRunning = False
                        _IsGettingAlarmPastEvent = False
                    Case "true"
                        If alarmResultResponse.ResultBody IsNot Nothing Then
                            ' Each part returned by SeparateAlarmList is built in turn and cached
                            ' as one list, so the cache keeps the order of the parts.
                            Dim cacheList = SeparateAlarmList(alarmResultResponse.ResultBody.SearchResult)
                            For Each lstRes In cacheList
                                ' Cancellation is checked between parts; parts already cached stay
                                ' in the cache.
                                If token.IsCancellationRequested Then
                                    _IsPastEventThreadRunning = False
                                    _IsGettingAlarmPastEvent = False
                                    Return
                                End If
                                Dim lstAlarmVM = GetAlarmMultiThread(lstRes)
                                _LocalCachePastAlarmModels.Add(lstAlarmVM)
                            Next
                        End If
                End Select
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        ' Cleared on normal exit and after exceptions; the cancel return clears it itself.
        _IsPastEventThreadRunning = False
    End Sub

    Private Function GetAlarmMultiThread(resutlAlarmList As List(Of AlarmItemResult)) As List(Of AlarmItemViewModel)
        ' Cleared per part so items of an earlier part don't mix into this one.
        _LocalAlarmPastEventThread.Clear()
        Dim localAlarmPastEventViewModels As New List(Of AlarmItemViewModel)
        'open thread to get Alarm detail
        OpenThreadGetAlarmPastEventTab(resutlAlarmList)
        ' Polls every 500 ms until the last worker or an early exit clears the flag.
        While _IsGettingAlarmPastEvent
            Thread.Sleep(500)
        End While
        ' ConcurrentDictionary.Values does not follow key order, so the items are sorted by their
        ' index key to keep search result order.
        localAlarmPastEventViewModels.AddRange(_LocalAlarmPastEventThread.OrderBy(Function(kv) CInt(kv.Key)).Select(Function(kv) kv.Value))
        ' The thumbnail logs gathered by the workers are written once per part, then cleared for
        ' the next part.
        If _LogMultiThreadGetThumbnailPastEvent IsNot Nothing Then
            For Each logs In _LogMultiThreadGetThumbnailPastEvent.Values
                WriteLogFile.LogInfo(logs.ToString())
            Next
            _LogMultiThreadGetThumbnailPastEvent.Clear()
        End If
        Return localAlarmPastEventViewModels
    End Function

    Private Sub OpenThreadGetAlarmPastEventTab(searchResult As List(Of AlarmItemResult))
        ' Also serves as the countdown that each work item decrements.
        Dim totalThread As Integer = searchResult.Count
        If totalThread <= 0 Then
            _IsGettingAlarmPastEvent = False
            Return
        End If

        _IsGettingAlarmPastEvent = True
        Using allDoneEvent As New System.Threading.ManualResetEvent(False)
            For i As Integer = 0 To totalThread - 1
                ' A cancel or a cleared running flag stops queueing and returns without waiting
                ' for items already queued.
                If _CancelTokenPastEventTab.IsCancellationRequested OrElse _IsPastEventThreadRunning = False Then
                    _IsGettingAlarmPastEvent = False
                    Return
                End If
                Dim alarmResult As AlarmItemResult = searchResult(i)

                ' Each iteration builds its own entry with the index and the result, so each work
                ' item gets its own data rather than a shared loop variable.
                Dim dictionaryEntry As DictionaryEntry = New DictionaryEntry()
                dictionaryEntry.Key = i
                dictionaryEntry.Value = alarmResult
                ThreadPool.QueueUserWorkItem(Sub(state)
                                                 GetAlarmPastEventMultiThread(dictionaryEntry)
                                                 ' Interlocked.Decrement lets only the work item that
                                                 ' brings the count to 0 signal. With 3 results the
                                                 ' counts go 2, 1, 0.
                                                 If Interlocked.Decrement(totalThread) = 0 Then
                                                     _IsGettingAlarmPastEvent = False
                                                     allDoneEvent.Set()
                                                 End If
                                             End Sub, _CancelTokenPastEventTab.Token)
            Next i
            ' Blocks the caller until the last work item signals.
            allDoneEvent.WaitOne()
        End Using
    End Sub


    'Open thread to get more information alarm and thumbnail of cropped image
    Private Sub GetAlarmPastEventMultiThread(dictionaryEntry As DictionaryEntry)
        Try
            ' Returns early once the fetch is stopped; the queuing lambda still counts the item
            ' down.
            If _IsPastEventThreadRunning = False Then Return
            Dim alarmResponse As AlarmItemResult = CType(dictionaryEntry.Value, AlarmItemResult)
            Dim thumbnailResponse As ThumbnailResponse = Nothing
            ' A thumbnail is requested only when the result has a key; otherwise CreateAlarmItem
            ' uses the placeholder image.
            If alarmResponse.DetectedThumbnail IsNot Nothing Then thumbnailResponse = GetThumbailResponse(alarmResponse.DetectedThumbnail, _LogMultiThreadGetThumbnailPastEvent)

            Dim _alarmItemVM = CreateAlarmItem(alarmResponse, thumbnailResponse)
            ' The index key is stored as a string; TryAdd ignores a key that is already present.
            If _alarmItemVM IsNot Nothing Then _LocalAlarmPastEventThread.TryAdd(CType(dictionaryEntry.Key, String), _alarmItemVM)
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Function GetThumbailResponse(detectedThumbnailKey As String, ByRef logMultiThreadGetThumbnail As ConcurrentDictionary(Of String, StringBuilder)) As ThumbnailResponse
        Try
            Dim detectedKey As String = String.Empty
            ' Single backslashes are doubled unless the key already holds a doubled pair. For
            ' example, a\b becomes a\\b, while a\\b is left as it is.
            If detectedThumbnailKey.Contains("\\") = False Then
                detectedKey = detectedThumbnailKey.Replace("\", "\\")
            Else
                detectedKey = detectedThumbnailKey
            End If
            Dim getThumbailCmd = RequestAPI.GetInstance.GetThumbnailMultiThread(New GetThumbnailRequest With {.ThumbnailKey = detectedKey, .ThumbnailInfo = "on"}, logMultiThreadGetThumbnail)
            ' Only a successful response with a body is returned; anything else gives Nothing, so
            ' the item gets the placeholder.
            If getThumbailCmd IsNot Nothing _
                AndAlso getThumbailCmd.StatusBody IsNot Nothing _
                AndAlso "true".Equals(getThumbailCmd.StatusBody.Status) _
                AndAlso getThumbailCmd.ResultBody IsNot Nothing Then
                Return getThumbailCmd
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

    Private Function CreateAlarmItem(alarmResponse As AlarmItemResult, thumbnailResponse As ThumbnailResponse) As AlarmItemViewModel
        Dim alarmVM As AlarmItemViewModel = Nothing
        Try
            If alarmResponse Is Nothing Then Return alarmVM
            Dim alarmDateTime As DateTime
            Dim alarmDateTimeUtc As DateTime
            ' The server time is parsed with a fixed format and en-US culture, then converted to
            ' local time; if parsing fails, the current local time is used.
            Dim isParse As Boolean = DateTime.TryParseExact(alarmResponse.AlarmDatetime, "yyyy-MM-dd HH:mm:ss.fff", New CultureInfo("en-US"), DateTimeStyles.None, alarmDateTimeUtc)
            If isParse = True Then
                alarmDateTime = Utilities.ConvertServerTimeToLocalTime(alarmDateTimeUtc)
            Else
                alarmDateTime = DateTime.Now
            End If

            alarmVM = EventSearchConvertor.CreateAlarmItem(alarmResponse, alarmDateTime)
            If alarmVM IsNot Nothing Then
                alarmVM.CameraInfo = ConvertToCameraInfo(alarmResponse.CameraID)
                ' Starts False and becomes True only when the Base64 thumbnail decodes to a
                ' bitmap; otherwise the placeholder image and an empty Base64 string are set.
                alarmVM.HasDetectionImage = False
                If thumbnailResponse IsNot Nothing AndAlso thumbnailResponse.ResultBody IsNot Nothing AndAlso Not String.IsNullOrEmpty(thumbnailResponse.ResultBody.ThumbnailImage) Then
                    alarmVM.BitmapDetection = BaseViewModel.Base64ToImage(thumbnailResponse.ResultBody.ThumbnailImage)
                    alarmVM.Base64Detection = thumbnailResponse.ResultBody.ThumbnailImage
                    If Not alarmVM.BitmapDetection Is Nothing Then
                        alarmVM.HasDetectionImage = True
                    End If
                    ' Kept even when the image failed to decode.
                    alarmVM.ThumbnailResponseData = thumbnailResponse
                End If
                If alarmVM.HasDetectionImage = False Then
                    alarmVM.BitmapDetection =
                        BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
                    alarmVM.Base64Detection = String.Empty
                End If
            End If
            Return alarmVM
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
            alarmVM = Nothing
        End Try
        ' Reached only after an exception, so a failure yields Nothing and the worker adds no
        ' item.
        Return Nothing
    End Function


    Private Function GetDetailPeopleAlarmByMatchingListID(matchingListId As String) As AlarmEventItem
        Try
            ' Looks up the first alarm with this matching list ID in the people list of the
            ' selected tab. Any other tab, or a missing model or list, gives Nothing.
            Dim foundEventItem As AlarmEventItem = Nothing
            Select Case SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab
                    If PeopleLiveEventModel IsNot Nothing AndAlso PeopleLiveEventModel.AlarmEventList IsNot Nothing Then
                        foundEventItem = PeopleLiveEventModel.AlarmEventList.FirstOrDefault(Function(a) a.MatchingListID = matchingListId)
                    End If
                Case Constants.EventMonitorTabSelected.PastEventTab
                    If PeoplePastEventModel IsNot Nothing AndAlso PeoplePastEventModel.AlarmEventList IsNot Nothing Then
                        foundEventItem = PeoplePastEventModel.AlarmEventList.FirstOrDefault(Function(a) a.MatchingListID = matchingListId)
                    End If
            End Select
            Return foundEventItem
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

    Private Function GetDetailVehicleAlarmByMatchingListID(matchingListId As String) As AlarmEventItem
        Try
            ' Same lookup as the people variant, over the vehicle list of the selected tab.
            Dim foundEventItem As AlarmEventItem = Nothing
            Select Case SelectedTab
                Case Constants.EventMonitorTabSelected.LiveEventTab
                    If VehicleLiveEventModel IsNot Nothing AndAlso VehicleLiveEventModel.AlarmEventList IsNot Nothing Then
                        foundEventItem = VehicleLiveEventModel.AlarmEventList.FirstOrDefault(Function(a) a.MatchingListID = matchingListId)
                    End If
                Case Constants.EventMonitorTabSelected.PastEventTab
                    If VehiclePastEventModel IsNot Nothing AndAlso VehiclePastEventModel.AlarmEventList IsNot Nothing Then
                        foundEventItem = VehiclePastEventModel.AlarmEventList.FirstOrDefault(Function(a) a.MatchingListID = matchingListId)
                    End If
            End Select
            Return foundEventItem
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function


#End Region
#End Region

#Region "Past Event Timeline"

    Private Sub GetPastEventTimelineInfor()
        Dim TimelineItemVM As TimeHeader = New TimeHeader
        Dim id As Integer = 1
        Dim lastDate = New DateTime(2999, 12, 31)
        ' A deferred query sorted by DateItem, evaluated when the loop below runs.
        Dim alarmSorted = From x In PastEventResultModel.ListAlarmItemResult Order By x.DateItem
        Try
            If (PastEventResultModel.ListAlarmItemResult.Count > 0) Then
                PastEventResultModel.ListCamera = New ObservableCollection(Of AICameraInfo)
                PastEventResultModel.ListTimeHeader = New ObservableCollection(Of TimeHeader)
                ' The camera list is replaced by the cameras that support face detection.
                PastEventResultModel.ListCamera = GetFaceSupportedCamera()
                For Each item In alarmSorted
                    ' Only alarms with a detection bitmap get a header; Id advances only when a
                    ' header is added.
                    If item.BitmapDetection IsNot Nothing Then
                        TimelineItemVM = New TimeHeader() With {.Id = id, .DateItem = item.DateItem}
                        ' The slot of a header runs from the previous header's time to its own.
                        TimelineItemVM.DateTimeMin = If(PastEventResultModel.ListTimeHeader.Count > 0, PastEventResultModel.ListTimeHeader.Last().DateItem, Date.MinValue)
                        TimelineItemVM.DateTimeMax = item.DateItem
                        ' The header carries the date and the time when CompareDate returns False
                        ' for lastDate, which then moves to this item; otherwise it carries the
                        ' time only.
                        If CompareDate(lastDate, item.DateItem) = False Then
                            TimelineItemVM.Header = item.DateItem.ToString("yyyy/MM/dd") & vbLf & item.DateItem.ToLongTimeString()
                            lastDate = item.DateItem
                        Else
                            TimelineItemVM.Header = item.DateItem.ToLongTimeString()
                        End If
                        If PastEventResultModel.ListTimeHeader.Contains(TimelineItemVM) = False Then
                            PastEventResultModel.ListTimeHeader.Add(TimelineItemVM)
                            id += 1
                        End If
                    End If
                Next
                ' Headers whose StringDate repeats the previous one are then folded by
                ' GroupTimeBySameTime.
                PastEventResultModel.ListTimeHeader = GroupTimeBySameTime(PastEventResultModel.ListTimeHeader)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        Finally
            TimelineItemVM = Nothing
            id = 0
            lastDate = Nothing
            alarmSorted = Nothing
        End Try

    End Sub

    Public Function GroupTimeBySameTime(listTime As ObservableCollection(Of TimeHeader)) As ObservableCollection(Of TimeHeader)
        ' Reads listTime(0), so the list must hold at least one header. Headers are changed in
        ' place and returned in a new collection in the same order.
        Dim newListTime As New ObservableCollection(Of TimeHeader)
        Dim lastTime As TimeHeader = listTime(0)
        newListTime.Add(lastTime)
        For i As Integer = 1 To listTime.Count - 1
            ' A header whose StringDate equals the previous one loses its text, gets a -12 margin,
            ' width 170 and an Id 2 above the previous. Others get Id +1, margin -2 and width 160.
            ' For example, Ids come out 1, then 3 for a repeat, then 4.
            If listTime(i).StringDate.Equals(lastTime.StringDate) Then
                listTime(i).Header = String.Empty
                listTime(i).ItemMargin = New Thickness(-12, 0, 0, 0)
                listTime(i).ItemWidth = 170
                listTime(i).Id = lastTime.Id + 2
            Else
                listTime(i).Id = lastTime.Id + 1
                listTime(i).ItemMargin = New Thickness(-2, 0, 0, 0)
                listTime(i).ItemWidth = 160
            End If
            newListTime.Add(listTime(i))
            lastTime = listTime(i)
        Next

        Return newListTime
    End Function

    Public Function GetFaceSupportedCamera() As ObservableCollection(Of AICameraInfo)
        Dim listCameraModel As New ObservableCollection(Of AICameraInfo)
        Try

            ' With no camera server, an empty list is returned.
            If CameraServerItem Is Nothing Then
                Return listCameraModel
            End If
            For Each cam In CameraServerItem.CameraInfoList
                ' A camera is added when it is checked, its capability holds "face", a face entry
                ' exists in the supported list, and that entry's IsCheckedSupported is not False.
                Dim item = CameraServerItem.SupportedCameraList.FirstOrDefault(Function(a) a.SupportedValue.Equals(Constants.SystemType.Face.ToString.ToLower()))
                Dim isChecked = cam.IsChecked AndAlso cam.Capability IsNot Nothing AndAlso cam.Capability.Contains(Constants.SystemType.Face.ToString.ToLower())
                Dim isEnable = If(isChecked = False, False, If(item Is Nothing, False, isChecked))

                If (isEnable Is Nothing OrElse isEnable) AndAlso Not item.IsCheckedSupported.Equals(False) AndAlso (isEnable IsNot Nothing) Then
                    listCameraModel.Add(New AICameraInfo With {.CameraID = cam.CameraId, .CameraIP = cam.CameraIP, .CameraName = cam.CameraName, .ChannelID = cam.NXRChannel, .EquipmentIP = cam.NXRIpAddr})
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return listCameraModel
    End Function

    Private Function IsExistCamare(cam As AICameraInfo)
        ' True when ListCamera holds a camera with both the same CameraID and the same CameraIP.
        Dim isExist As Boolean = False
        For Each item In PastEventResultModel.ListCamera
            If cam.CameraID = item.CameraID AndAlso cam.CameraIP = item.CameraIP Then
                isExist = True
                Exit For
            End If
        Next
        Return isExist
    End Function
#End Region


End Class
