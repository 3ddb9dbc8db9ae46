' ReportManager wraps a private ReportEngine. The constructor checks directory permission, then
' sets the engine's path, tab mode and optional camera search model. The two setters also write
' into that engine, so all later report calls share this state. Each report method runs engine
' extraction and logs any exception instead of throwing it.
Imports System.Windows.Threading
Imports ElviVex.Components.MediaControl.Utils

Public Class ReportManager
	ReadOnly _reportEngine As ReportEngine = New ReportEngine()

	Public Sub New(filePath As String, Optional cameraSearchModel As CameraSearchViewModel = Nothing, Optional liveTab As Boolean = True)
		Try
            ' On a failed check a message is shown and nothing below runs, so the engine keeps its
            ' default settings.
            If Not Utilities.IsGrantedDirectoryPermission(filePath) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ErrorSavingFile2, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Return
            End If
			_reportEngine.ReportByLiveTab = liveTab
			_reportEngine.ReportPath = filePath
			' A Nothing model leaves the engine's current CameraSearchModel unchanged.
			If cameraSearchModel IsNot Nothing Then
				_reportEngine.CameraSearchModel = cameraSearchModel
			End If
		Catch ex As Exception
            ' The constructor never throws; failures are only logged under this method's name.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
		End Try
	End Sub

    Public Sub SetReportSearchInformation(searchTimePastEventModel As DateTimeViewModel)
		_reportEngine.SearchTimePastEventModel = searchTimePastEventModel
	End Sub

    Public Sub GetAllFaceRegistered(facesRegisted As List(Of SectionFaceGetResponseItem))
		_reportEngine.FaceRegistedItems = facesRegisted
	End Sub

	Public Async Function ReportRecording(SearchResult As PluginResultViewModel, model As RecordingSearchViewModel) As Task
		Try
			' GetRecordingInfo runs before ExtractHtmlData on one background task, keeping the
			' caller's thread free while it is awaited.
			Await Task.Run(Sub()
								 Me._reportEngine.GetRecordingInfo(model)
								 Me._reportEngine.ExtractHtmlData(SearchResult.ListThumbnailResult)
			                 End Sub)
		Catch ex As Exception
			Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
		End Try
	End Function

	Public Async Function ReportEventMonitor(reportType As Constants.ReportType, results As List(Of AlarmItemViewModel), features As String, totalHit As Integer) As Task
		Try
			' Every type other than Html, such as a CSV type, goes to the engine's awaited
			' ExtractCsvData and returns early. Only Html runs info gathering and HTML extraction
			' on a background task.
			If reportType <> Constants.ReportType.Html Then
				Await _reportEngine.ExtractCsvData(reportType, results)
				Return
			End If
			Await Task.Run(Sub()
                                 Me._reportEngine.GetEventMonitorInfo(features, totalHit)
                                 Me._reportEngine.ExtractHtmlData(results)
			                 End Sub)
		Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
		End Try
	End Function
End Class
