' Loads past-event alarm results into the past-event tab, either from a fresh search result or
' from batches already cached as view models. Both fill paths work through their input batch by
' batch. Before each batch they check for cancellation and for the result limit, and they advance
' ResultCount as they go. They then sort _TempResult by the active column arrow and append it to
' both display lists on the UI thread. _IsPastEventThreadRunning is shared between them: the
' search fill sets it while running, and the cache fill waits until it clears.
Imports ElviVex.Media.Library
Imports ElviVex.Plugins.EventMonitor
Imports System.Collections.Concurrent
Imports System.Threading
Imports ElviVex.Plugins.Common
Imports ElviVex.Media.MADTPServer
Imports System.Reflection
Imports Newtonsoft.Json
Imports ElviVex.Media.MADTPClient
Imports System.Windows.Interop
Imports Newtonsoft.Json.Linq
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.Data.OleDb

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

    ''' <summary>
    ''' Splits the result into batches with SeparateAlarmList and converts each batch to view models
    ''' with GetAlarmMultiThread, so the tab and the progress count update after every batch rather
    ''' than once at the end.
    ''' </summary>
    Private Sub FillAlarmFromSearchResult(ByVal token As CancellationToken, ByVal resultList As List(Of AlarmItemResult))
        Dim separateResultList As List(Of List(Of AlarmItemResult))
        Dim alarmItems As List(Of AlarmItemViewModel)

        Try
            ' While this flag is set, FillAlarmFromCache polls and waits, so the two fills never
            ' sort or flush _TempResult at the same time.
            _IsPastEventThreadRunning = True
            separateResultList = SeparateAlarmList(resultList)
            For Each itemResult As List(Of AlarmItemResult) In separateResultList
                ' Checked before each batch, so a cancel or the limit stops the loop between
                ' batches but never part-way through one.
                If token.IsCancellationRequested OrElse
                        SearchAlarmExceedMaxConfig() Then
                    Exit For
                End If

                alarmItems = GetAlarmMultiThread(itemResult)
                UpdateListAlarmPastEventTab(alarmItems)

                ' With batches of 50, 50 and 20, the count passed to UpdateResultSearchContent
                ' goes 50, 100, 120, each time against the same TotalResultCount.
                PastEventResultModel.ResultCount += alarmItems.Count
                UpdateResultSearchContent(PastEventResultModel.ResultCount, PastEventResultModel.TotalResultCount)
            Next

            ' Only the first arrow flag that is set decides the order. Every branch except the
            ' date one breaks ties by newest TimeTick first.
            If PastEventResultModel.IsOpenIconArrowUpCamera Then
                _TempResult = _TempResult.OrderBy(Function(x) x.CameraInfo.CameraName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownCamera Then
                _TempResult = _TempResult.OrderByDescending(Function(x) x.CameraInfo.CameraName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownEvent Then
                _TempResult = _TempResult.OrderByDescending(Function(x) x.EventName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowUpEvent Then
                _TempResult = _TempResult.OrderBy(Function(x) x.EventName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownDate Then
                ' This date arrow sorts ascending, oldest first, with no tie-breaker.
                _TempResult = _TempResult.OrderBy(Function(x) x.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowUpSimilarity Then
                _TempResult = _TempResult.OrderBy(Function(x) x.Similarity).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownSimilarity Then
                _TempResult = _TempResult.OrderByDescending(Function(x) x.Similarity).ThenByDescending(Function(a) a.TimeTick).ToList()
            Else
                ' With no arrow set, the order is newest first. Ticks of 300, 100 and 300 give
                ' both 300 items first, the one with the lower DoubleSimilarity ahead, then the
                ' 100 item.
                _TempResult = _TempResult.OrderByDescending(Function(x) x.TimeTick).ThenBy(Function(x) x.DoubleSimilarity).ToList()
            End If

            ' Dispatcher.Invoke blocks until the UI thread has added the items, so resetting
            ' _TempResult afterwards cannot drop items still being added.
            Application.Current.Dispatcher.Invoke(
                New Action(Sub()
                               For Each alarm As AlarmItemViewModel In _TempResult
                                   PastEventResultModel.ListAlarmItemResult.Add(alarm)
                                   PastEventResultModel.ListAlarmItemResultToFilter.Add(alarm)
                               Next
                               ' New items would bypass an active status filter, so the filter is
                               ' applied again over the enlarged lists.
                               If PastEventResultModel.IsFilterByStatus() Then PastEventResultModel.FilterAlarmByStatus()
                           End Sub))
            _TempResult = New List(Of AlarmItemViewModel)()
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        Finally
            ' Cleared even after an exception; otherwise FillAlarmFromCache would loop forever in
            ' its wait.
            _IsPastEventThreadRunning = False
        End Try
    End Sub

    Private Sub FillAlarmFromCache(ByVal token As CancellationToken)
        Try
            ' Polls every 500 ms until a running search fill finishes, blocking the calling thread
            ' meanwhile.
            While _IsPastEventThreadRunning
                Thread.Sleep(500)
            End While
            ' Cached batches are already view models, so no conversion step is needed here. The
            ' same cancel and limit check runs before each one.
            For Each listAlarmItem As List(Of AlarmItemViewModel) In _LocalCachePastAlarmModels
                If token.IsCancellationRequested OrElse
                        SearchAlarmExceedMaxConfig() Then
                    Exit For
                End If

                UpdateListAlarmPastEventTab(listAlarmItem)
                PastEventResultModel.ResultCount += listAlarmItem.Count
                UpdateResultSearchContent(PastEventResultModel.ResultCount, PastEventResultModel.TotalResultCount)
            Next

            ' Uses the same arrow precedence and orderings as FillAlarmFromSearchResult, so both
            ' paths present results identically.
            If PastEventResultModel.IsOpenIconArrowUpCamera Then
                _TempResult = _TempResult.OrderBy(Function(x) x.CameraInfo.CameraName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownCamera Then
                _TempResult = _TempResult.OrderByDescending(Function(x) x.CameraInfo.CameraName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownEvent Then
                _TempResult = _TempResult.OrderByDescending(Function(x) x.EventName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowUpEvent Then
                _TempResult = _TempResult.OrderBy(Function(x) x.EventName).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownDate Then
                _TempResult = _TempResult.OrderBy(Function(x) x.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowUpSimilarity Then
                _TempResult = _TempResult.OrderBy(Function(x) x.Similarity).ThenByDescending(Function(a) a.TimeTick).ToList()
            ElseIf PastEventResultModel.IsOpenIconArrowDownSimilarity Then
                _TempResult = _TempResult.OrderByDescending(Function(x) x.Similarity).ThenByDescending(Function(a) a.TimeTick).ToList()
            Else
                _TempResult = _TempResult.OrderByDescending(Function(x) x.TimeTick).ThenBy(Function(x) x.DoubleSimilarity).ToList()
            End If

            Application.Current.Dispatcher.Invoke(
               New Action(Sub()
                              For Each alarm As AlarmItemViewModel In _TempResult
                                  PastEventResultModel.ListAlarmItemResult.Add(alarm)
                                  PastEventResultModel.ListAlarmItemResultToFilter.Add(alarm)
                              Next
                              If PastEventResultModel.IsFilterByStatus() Then PastEventResultModel.FilterAlarmByStatus()
                          End Sub))
            _TempResult = New List(Of AlarmItemViewModel)()
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when _ExceedSearchResultConfig is set. Callers exit their loop on the
    ''' first True, so the message appears once per fill.
    ''' </summary>
    Private Function SearchAlarmExceedMaxConfig() As Boolean
        Try
            If _ExceedSearchResultConfig Then
                ' Runs on the UI thread because it changes the loading indicator and opens a
                ' dialog.
                Application.Current.Dispatcher.Invoke(
                    Sub()
                        IsLoadingDataPastEventTab = False
                        ' The message is formatted with _NumberMaxResultConfig and shown with an
                        ' OK-only layout.
                        Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.Resources.MaximumSearchResult, _NumberMaxResultConfig),
                                 String.Empty,
                                 Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1.0)
                    End Sub)
                Return True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        ' Also reached after a logged exception, so a failure here lets the fill continue.
        Return False
    End Function

    Private Sub StartNewThreadGetAlarm(ByVal token As CancellationToken)
        Try
            ' Starts another background fetch only when the model and its filter list exist, fewer
            ' items have been loaded than TotalResultCount, and the search was not cancelled.
            If Not Me.PastEventResultModel Is Nothing AndAlso
                    Not Me.PastEventResultModel.ListAlarmItemResultToFilter Is Nothing AndAlso
                    Me.PastEventResultModel.ListAlarmItemResultToFilter.Count < Me.PastEventResultModel.TotalResultCount AndAlso
                    Not IsCancelRequestSearch Then
                StartThreadGetAlarmBackground(token)
            Else
                ' When no more fetching is due, the pending thread list and the batch cache are
                ' both emptied, so a later cache fill finds nothing left to replay.
                _LocalAlarmPastEventThread.Clear()
                _LocalCachePastAlarmModels.Clear()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

End Class
