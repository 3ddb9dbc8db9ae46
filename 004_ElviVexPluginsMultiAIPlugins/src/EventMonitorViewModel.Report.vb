' Exports past-event search results to an HTML or CSV file that the user chooses. The single async
' method builds a default file name from the report type and the search window, then asks for a
' path through a Windows Forms save dialog. It then collects the registered faces and the past-tab
' rows now on screen and passes them to ReportManager.
Imports Newtonsoft.Json
Imports System.Runtime.Caching
Imports System.Windows.Threading
Imports MediaControl
Imports System.Windows


Imports System.Reflection
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.Threading.Tasks

Partial Public Class EventMonitorViewModel
    Inherits AIPluginViewModel
#Region "Events"
    Public Delegate Sub OnHandleScrollToTopEventHandler()
    Public Delegate Sub OnHandleFilterItemSizeChangedEventHandler()
    Public Delegate Sub OnHandleEventMonitorSizeChangedEventHandler()
    Public Delegate Sub OnHandleRefreshBorderBrushColorEventHandler(systemType As SystemType)
    Public Delegate Sub OnHandleExportVideoClipEventHandler(cameras As List(Of Integer), startTime As Date, endTime As Date)
    ''' <summary>
    ''' The list is passed ByRef so a handler can assign the rows it holds, and the Boolean tells it
    ''' whether the live tab is wanted.
    ''' </summary>
    Public Delegate Sub OnHandleGetCurrentViewDataEventHandler(liveTab As Boolean, ByRef data As List(Of AlarmItemViewModel))

    Public Async Function HandlePastEventMonitorReport(reportType As ReportType) As Task
        Try
            Dim fileName As String = String.Empty
            Dim filter As String = String.Empty
            ' Both timestamps use yyyyMMddHHmmss, which gives names such as Event_<14 digits>_<14
            ' digits>.html. A report type not listed here leaves the filter and the name empty,
            ' but the dialog still opens.
            Select Case reportType
                Case ReportType.Html
                    filter = "HTML Files|*.html"
                    fileName = String.Format("Event_{0}_{1}.html", _SearchTimePastEventModel.DateFrom.ToString("yyyyMMddHHmmss"), _SearchTimePastEventModel.DateTo.ToString("yyyyMMddHHmmss"))
                Case ReportType.Common
                    filter = "CSV|*.csv"
                    fileName = String.Format("Event_{0}_{1}.csv", _SearchTimePastEventModel.DateFrom.ToString("yyyyMMddHHmmss"), _SearchTimePastEventModel.DateTo.ToString("yyyyMMddHHmmss"))
                Case ReportType.PersonDate
                    filter = "CSV|*.csv"
                    fileName = String.Format("CountbyPersonDate_{0}_{1}.csv", _SearchTimePastEventModel.DateFrom.ToString("yyyyMMddHHmmss"), _SearchTimePastEventModel.DateTo.ToString("yyyyMMddHHmmss"))
                Case ReportType.PersonTime
                    filter = "CSV|*.csv"
                    fileName = String.Format("CountbyPersonTime_{0}_{1}.csv", _SearchTimePastEventModel.DateFrom.ToString("yyyyMMddHHmmss"), _SearchTimePastEventModel.DateTo.ToString("yyyyMMddHHmmss"))
                Case ReportType.CameraTime
                    filter = "CSV|*.csv"
                    fileName = String.Format("CountbyCamera_{0}_{1}.csv", _SearchTimePastEventModel.DateFrom.ToString("yyyyMMddHHmmss"), _SearchTimePastEventModel.DateTo.ToString("yyyyMMddHHmmss"))
            End Select

            Using save As New System.Windows.Forms.SaveFileDialog()
                save.InitialDirectory = "C:\"
                save.Filter = filter
                save.FileName = fileName
                ' If the dialog is cancelled, the method ends with no report and no error.
                If save.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    Dim rm As New ReportManager(save.FileName, CameraServerItem, False)
                    rm.SetReportSearchInformation(SearchTimePastEventModel)
                    rm.GetAllFaceRegistered(DetailFaceAlamList)
                    Dim data As List(Of AlarmItemViewModel) = Nothing
                    ' If no handler is attached, data stays Nothing and is passed on unchanged.
                    RaiseEvent OnHandleGetCurrentViewData(False, data)
                    ' The total result count comes from the search result model, not from the size
                    ' of data.
                    Await rm.ReportEventMonitor(reportType, data, GetEventMonitorInfo(save.FileName), PastEventResultModel.TotalResultCount)
                End If
            End Using
        Catch ex As Exception
            ' Failures are logged under this method's name and swallowed, so the returned task
            ' completes normally.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Function

#End Region

End Class
