' Tracks clip downloads for the export popup in an observable list that the UI binds to. For each
' clip ID a download processor calls the handlers in turn: started adds an entry, progress and
' finished update it, and cancelled removes it. Every change to the list or its entries is posted
' to the WPF dispatcher, so the handlers may be called from any thread, and their work runs in the
' order it was queued.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows

Public Class ExportClipPopupViewModel
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Private _Downloads As ObservableCollection(Of IBaseDownloadViewModel) = New ObservableCollection(Of IBaseDownloadViewModel)
	Public ReadOnly Property Downloads As ObservableCollection(Of IBaseDownloadViewModel)
		Get
			Return _Downloads
		End Get
	End Property

	Public Sub DownloadProcessor_ClipStarted(clipID As Integer, fileName As String)
		' FileSize is set to 100, the same scale as the percentComplete values later written to
		' ProgressValue.
		Dim cDownvm As VideoDownloadViewModel = New VideoDownloadViewModel With {
			.ID = clipID,
			.FileName = fileName,
			.FileSize = 100,
			.ProgressValue = 0,
			.IsComplete = False
			}
		Application.Current.Dispatcher.BeginInvoke(Sub() _Downloads.Add(cDownvm))
	End Sub

	Public Sub DownloadProcessor_ClipProgress(clipID As Integer, percentComplete As Integer)
		' Zero-percent reports are dropped, since the entry already starts at 0.
		If percentComplete.Equals(0) = False Then
			' The lookup is queued on the UI thread after the clip's add, so it finds the entry.
			Application.Current.Dispatcher.BeginInvoke(Sub()
				Dim cDownvm As VideoDownloadViewModel = CType(_Downloads.FirstOrDefault(Function(clip) clip.ID = clipID), VideoDownloadViewModel)
				If cDownvm IsNot Nothing Then
					Application.Current.Dispatcher.BeginInvoke(Sub()
																	 If cDownvm IsNot Nothing Then cDownvm.ProgressValue = percentComplete
																 End Sub)
				End If
			End Sub)
		End If
	End Sub

	Public Sub DownloadProcessor_ClipFinished(clipID As Integer, fileName As String)
		Application.Current.Dispatcher.BeginInvoke(Sub()
			' Count converts to Boolean, so the lookup runs only when the list is non-empty. An
			' unknown clip ID leaves every entry unchanged.
			If _Downloads.Count Then
				Dim cVideoDownload As VideoDownloadViewModel = CType(_Downloads.FirstOrDefault(Function(clip) clip.ID = clipID), VideoDownloadViewModel)
				If cVideoDownload IsNot Nothing Then
					Application.Current.Dispatcher.BeginInvoke(Sub()

																	 cVideoDownload.IsComplete = True
																	 cVideoDownload.ProgressValue = 100
																	 cVideoDownload.FileName = fileName
																 End Sub)
				End If
			End If
		End Sub)
	End Sub

	Public Sub DownloadProcessor_ClipCancelled(clipID As Integer, fileName As String)
		Application.Current.Dispatcher.BeginInvoke(Sub()
			If _Downloads.Count Then
				Dim cVideoDownload As VideoDownloadViewModel = CType(_Downloads.FirstOrDefault(Function(clip) clip.ID = clipID), VideoDownloadViewModel)
				If cVideoDownload IsNot Nothing Then
					' Cancelled clips are removed outright rather than marked, so a later progress
					' or finished call for the same ID finds nothing and does nothing.
					_Downloads.Remove(cVideoDownload)
				End If
			End If
		End Sub)
	End Sub
End Class
