' Drives the past-event alarm search. The search button handler either cancels a running search or
' validates the conditions, clears old results, checks the AI server connection and starts a new
' search. The scroll and load-more handlers fetch further results. All of them share
' IsLoadingDataPastEventTab as the loading flag and _CancelTokenPastEventTab as the cancellation
' source, so the button handler must create a new source before the paging handlers use its token.
' Because the handlers are Async Sub, each one catches and logs its own exceptions instead of
' passing them to the caller.
#Region "Imports"

Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports ElviVex.IntelliView.Long.SDK
Imports ElviVex.Media.Common.DataModels
Imports ElviVex.Media.ViewModels
Imports ElviVex.Plugins.Common.ViewModels
Imports ElviVex.Plugins.Common.Views
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.MultiAIPlugins.MMS_STD_0001
#End Region

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel

#Region "Command & Event handling"

#Region "EventTimestamp handling"

    Private Async Sub SearchAlarmByScrollChanged()
        Try
            ' Call some thing update UI after select date time.
            If Not ValidSearchAlarmItem() Then Return
            ' The first trigger sets the loading flag, hides the load-more button and waits one
            ' second. A trigger that arrives while loading is already set is ignored.
            If Not IsLoadingDataPastEventTab Then
                IsLoadingDataPastEventTab = True

                If PastEventResultModel IsNot Nothing Then
                    PastEventResultModel.IsDisplayLoadMoreButton = False
                End If

                Await Task.Delay(1000)
            Else
                Return
            End If
            ' Paging calls pass True here, while the initial search passes False.
            Await InitializeSearchAlarmTask(_CancelTokenPastEventTab.Token, True)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the scroll handler, a click while loading is already set is not ignored: it skips the
    ''' delay and calls InitializeSearchAlarmTask again with the current token.
    ''' </summary>
    Private Async Sub SearchAlarmByLoadMoreButton()
        Try
            If Not ValidSearchAlarmItem() Then Return
            If Not IsLoadingDataPastEventTab Then
                IsLoadingDataPastEventTab = True

                If PastEventResultModel IsNot Nothing Then
                    PastEventResultModel.IsDisplayLoadMoreButton = False
                End If

                Await Task.Delay(1000)
            End If
            Await InitializeSearchAlarmTask(_CancelTokenPastEventTab.Token, True)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Async Sub SearchAlarmPastEventTab()
        Try
            'Check token exptire
            If String.IsNullOrEmpty(ASM300Service.CurrentUser()) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ASM300AdministratorChangedError, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1D)
                Return
            End If
            PastEventResultModel.IsResultDataSuccess = False
            PastEventResultModel.ResetFilterByStatus()
            PastEventResultModel.IsShowFaceEnable = False
            ' While a search is loading, the same button acts as a cancel. It restores the search
            ' label and cancels the request instead of starting a new one.
            If IsLoadingDataPastEventTab Then
                SearchButtonName = My.Resources.DisplayTextSearchButton
                CancelSearchAlarmRequest(True)
            Else
                'Check if search condition valid on validate function
                If Not ValidSectionSearchRequest() Then Return
                RaiseEvent OnHandleEventMonitorSizeChanged()

                ' The earlier request is cancelled, and the result list and timeline are cleared,
                ' before a new token source is created, so the new search starts from an empty
                ' state.
                CancelSearchAlarmRequest(False)
                ClearAlarmResultList()
                ClearDataTimeline()

                ' New CancellationTokenSource
                _CancelTokenPastEventTab = New CancellationTokenSource()
                IsCancelRequestSearch = False
                Dim isConnectionSuccess = Await CheckConnectionAsync()
                ' The loading flag is cleared on a failed connection so that later scroll and
                ' load-more triggers are not ignored.
                If Not isConnectionSuccess Then
                    IsLoadingDataPastEventTab = False
                    Return
                End If
                Await InitializeSearchAlarmTask(_CancelTokenPastEventTab.Token, False)

                ' The no-result message appears only when there was no request exception, no
                ' internal server error and no cancellation, the list is null or empty, and
                ' loading has finished.
                If Not BaseClientApi.HasExceptionErrorRequest AndAlso Not Utilities.HasInternalServerError Then
                    If Not IsCancelRequestSearch Then
                        If PastEventResultModel IsNot Nothing Then
                            If PastEventResultModel.ListAlarmItemResult Is Nothing OrElse PastEventResultModel.ListAlarmItemResult.Count = 0 Then
                                If Not IsLoadingDataPastEventTab Then
                                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.NoResultMatchingSearchMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), True, True, 1D)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' This runs for both the cancel path and the search path, so the centred search button
            ' is hidden either way.
            DisplaySearchButtonCenterScreen(False)
            PastEventResultModel.IsLoaded = IsFilterOnlyFace()
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Function check connection api
    ''' </summary>
    ''' <returns>System.Boolean</returns>
    Private Async Function CheckConnectionAsync() As Task(Of Boolean)
        ' Reports failure only when the server check returns a Result equal to the string form of
        ' ConnectFailure's hash code, which for an enum is its numeric value.
        Dim isConnection As Boolean

        Dim testServerResultModel = Await SysnFaceWatchlistViewModel.CheckSeverAIComunicate(PluginConfigUtils.AIConnectionSetting)
        If testServerResultModel IsNot Nothing Then
            If Not String.IsNullOrEmpty(testServerResultModel.Result) Then
                If testServerResultModel.Result.Equals(WebExceptionStatus.ConnectFailure.GetHashCode.ToString) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(PluginConfigUtils.AIConnectionSetting.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.ConnectToServerErrorMessage, True), False, True, 1D)
                    isConnection = False
                    Return isConnection
                End If
            End If
        End If
        ' A null result model, an empty Result or any other status counts as connected.
        isConnection = True
        Return isConnection
    End Function

#End Region

#End Region

End Class
