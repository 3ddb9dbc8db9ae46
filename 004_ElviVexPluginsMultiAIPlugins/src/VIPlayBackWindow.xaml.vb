' Provides the playback window that hosts recorded video, and the "view in new window" action that
' opens it as a workspace tab. PlaybackFullScreenAction.Invoke asks the recording-search control,
' or failing that the event-monitor control, to build a player inside a fresh window's dockVideo
' panel. It then wraps that window in a PlaybackWindowExtend and opens it. A VIPlayBackWindow
' disposed while holding a player raises OnHandleReleasePlaybackVideo, which the action routes
' back to the same control for release.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ElviVex.PluginSDK

Partial Public Class VIPlayBackWindow
	Implements System.IDisposable
	Implements IPlayBackControl

	''' <summary>
	''' Raised from Dispose with the video panel while it still holds a player, so the subscriber
	''' can release that player before the panel is cleared.
	''' </summary>
	Public Event OnHandleReleasePlaybackVideo(container As Panel)
	''' <summary>
	''' Constructor.
	''' </summary>
	Public Sub New()
		Me.InitializeComponent()
	End Sub

	Public Function GetElementUserControl() As Windows.Controls.Panel Implements IPlayBackControl.GetElementUserControl
		Return dockVideo
	End Function

	''' <summary>
	''' The plug-in's player for the camera's recorder (as AlarmParam builds it), playing from playDate.
	''' </summary>
	Public Shared Function CreateRecorderPlayer(cameraInfo As AICameraInfo, playDate As DateTime) As ASM300VideoPlayer
		' The recorder credentials are kept encrypted in the camera info and are decrypted here
		' with the shared salt before being handed to the player.
		Return New ASM300VideoPlayer(Nothing, 0, 0, New RecoderInfo With {
			.IPAddress = cameraInfo.NXRIPAddr,
			.Port = cameraInfo.NXRPort,
			.UserName = Utilities.AES256Decrypt(cameraInfo.NXRUsername, RequestAPI.Salt),
			.Password = Utilities.AES256Decrypt(cameraInfo.NXRPassword, RequestAPI.Salt),
			.ChanelID = cameraInfo.NXRChannel,
			.CameraID = cameraInfo.CameraID,
			.Capability = cameraInfo.Capability,
			.PlayDate = playDate,
			.CameraTitle = cameraInfo.CameraName})
	End Function

	Public Shared Sub ReleaseRecorderPlayer(container As Panel)
		' ToList takes a snapshot of the matching children first, so disposing a player does not
		' alter the sequence being walked. Other child types are left alone.
		For Each player In container.Children.OfType(Of ASM300VideoPlayer)().ToList()
			player.Dispose()
		Next
	End Sub
#Region "IDisposable Support"
	' To detect redundant calls
	Private _DisposedValue As Boolean

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me._DisposedValue Then
			If disposing Then
				' A first child that is an Image is treated as having no player to release. In
				' every case the panel is emptied afterwards.
				If dockVideo.Children.Count > 0 Then
					If TypeOf dockVideo.Children(0) IsNot Image Then
						RaiseEvent OnHandleReleasePlaybackVideo(dockVideo)
					End If

					dockVideo.Children.Clear()
				End If
			End If
		End If
		Me._DisposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		System.GC.SuppressFinalize(Me)
	End Sub

#End Region
End Class

Public Class PlaybackFullScreenAction
	Implements IVideoAction

	Private _PluginRecordingWorkspace As PluginRecordingWorkspace
	Private _PluginEventMonitorWorkspace As PluginEventMonitorWorkspace
	Private _VideoController As IRecordedVideoController
	Private _VideoStatus As IRecordedVideoStatus
	Private _StartDateTime As DateTime

	''' <summary>
	''' Holds the tab opened by the latest Invoke. An earlier tab's release handler compares against
	''' it to decide whether to clear it.
	''' </summary>
	Private _MultiPlayviewControl As PlaybackWindowExtend = Nothing
	Public ReadOnly Property Image As ImageSource Implements IVideoAction.Image
		Get
			Return BaseViewModel.BitmapToImageSource(My.Resources.NewTab)
		End Get
	End Property

	Public ReadOnly Property Name As String Implements IVideoAction.Name
		Get
			Return My.Resources.ViewInNewWindow
		End Get
	End Property

	Public Sub New(pluginRecordingWorkspace As PluginRecordingWorkspace, pluginEventMonitorWorkspace As PluginEventMonitorWorkspace)
		_PluginRecordingWorkspace = pluginRecordingWorkspace
		_PluginEventMonitorWorkspace = pluginEventMonitorWorkspace
	End Sub

	Public Event RequestPlaybackControllerEvent(cameras As List(Of Integer), dockVideo As Panel, targetDatetime As DateTime)

	Sub Invoke(cameras As List(Of Integer), Optional targetDateTime As DateTime = Nothing) Implements IVideoAction.Invoke
		' The target time is kept in a field because GetPlaybackVideoPlayer also runs later as the
		' tab's request handler and reads it from there.
		_StartDateTime = targetDateTime

		Dim aiCameraInfo As AICameraInfo = Nothing
		Dim playbackPannel As IPlayBackControl = Nothing
		Dim graphObjectId As Integer = 0
		GetPlaybackVideoPlayer(cameras, playbackPannel, aiCameraInfo, graphObjectId)
		If playbackPannel IsNot Nothing Then
			Dim multiPlayviewControl As New PlaybackWindowExtend(playbackPannel, aiCameraInfo)
			_MultiPlayviewControl = multiPlayviewControl
			' GetPlaybackVideoPlayer matches this event's signature, so the tab can request
			' further players built from the stored start time.
			AddHandler _MultiPlayviewControl.OnHandleRequestGetPlaybackVideo, AddressOf GetPlaybackVideoPlayer
			' The local flag lets the release work run only once, even if the event is raised
			' again. If a later Invoke has replaced the field, only this tab is disposed, and the
			' newer tab stays untouched.
			Dim released As Boolean = False
			AddHandler multiPlayviewControl.OnHandleReleaseMultiPlaybackView,
				Sub()
					If released Then Return
					released = True
					If _MultiPlayviewControl Is multiPlayviewControl Then
						ReleaseMemoryMultiPlaybackView()
					Else
						multiPlayviewControl.Dispose()
					End If
				End Sub

			' Without a window controller the tab is built but never shown.
			Dim appWindowController = ClientPlugin.GetWindowController()
			If appWindowController IsNot Nothing Then
				appWindowController.OpenWorkspace(My.Resources.MultiAIPlaybackViewTitle, String.Empty, _MultiPlayviewControl, WorkspaceOptions.WorkspaceOption.Tab)
			End If
		End If
	End Sub

	Private Sub ReleaseMemoryMultiPlaybackView()
		If _MultiPlayviewControl IsNot Nothing Then
			RemoveHandler _MultiPlayviewControl.OnHandleReleaseMultiPlaybackView, AddressOf ReleaseMemoryMultiPlaybackView
			_MultiPlayviewControl.Dispose()
			_MultiPlayviewControl = Nothing
		End If
	End Sub

	''' <summary>
	''' Fills playbackPannel and aiCameraInfo through ByRef. If neither workspace control exists,
	''' the new window comes back with no player built. Any exception, including an empty cameras
	''' list at cameras(0), sets playbackPannel to Nothing, so Invoke opens nothing.
	''' </summary>
	Private Sub GetPlaybackVideoPlayer(cameras As List(Of Integer), ByRef playbackPannel As IPlayBackControl, ByRef aiCameraInfo As AICameraInfo, graphicsObjectID As Integer)
		Try
			Dim fromDateTime As DateTime = _StartDateTime.AddSeconds(Utilities.GetPrePlaybackTime)
			' toDateTime is offset from fromDateTime, so it includes the pre-playback shift. For
			' example, with start T, pre-playback 5 and repeat-end 30, it is T plus 35 seconds,
			' while the player is given _StartDateTime as its start.
			Dim toDateTime As DateTime = fromDateTime.AddSeconds(Utilities.GetRepeatEndTime)

			playbackPannel = CameraPlayBackWindow.CreatePlayBackWindow
			' Only a VIPlayBackWindow gets the release hook; other panel types from the factory
			' are not hooked here.
			If TypeOf playbackPannel Is VIPlayBackWindow Then
				AddHandler (CType(playbackPannel, VIPlayBackWindow)).OnHandleReleasePlaybackVideo, AddressOf ReleaseMemoryPlaybackVideoController
			End If

			If _PluginRecordingWorkspace IsNot Nothing AndAlso _PluginRecordingWorkspace.GetRecordingSearchControl() IsNot Nothing Then
				Dim recordingSearchControl As RecordingSearchControl = _PluginRecordingWorkspace.GetRecordingSearchControl()

				' Only the first camera ID is converted into camera info, and it is passed as a
				' string.
				aiCameraInfo = CType(recordingSearchControl.DataContext, RecordingSearchViewModel).ConvertToCameraInfo(CStr(cameras(0)), False)
				graphicsObjectID = CType(recordingSearchControl.DataContext, RecordingSearchViewModel).ResultSearch.DetailThumbnailSelectedItem.GraphicsObjectID
				recordingSearchControl.GetVIPlaybackVideoPlayer(cameras, playbackPannel.GetElementUserControl(), _StartDateTime, toDateTime, _VideoController, _VideoStatus, graphicsObjectID, True)
			ElseIf _PluginEventMonitorWorkspace IsNot Nothing AndAlso _PluginEventMonitorWorkspace.GetEventMonitorControl() IsNot Nothing Then
				Dim eventMonitorControl As EventMonitorControl = _PluginEventMonitorWorkspace.GetEventMonitorControl()

				aiCameraInfo = CType(eventMonitorControl.DataContext, EventMonitorViewModel).ConvertToCameraInfo(CStr(cameras(0)), False)
				graphicsObjectID = 0
				eventMonitorControl.EventMonitor_GetVIPlaybackVideoPlayer(cameras, playbackPannel.GetElementUserControl(), _StartDateTime, toDateTime, _VideoController, _VideoStatus, graphicsObjectID, True)
			End If
		Catch ex As Exception
			playbackPannel = Nothing
			Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name)
		End Try
	End Sub

	Private Sub ReleaseMemoryPlaybackVideoController(container As Panel)
		' Releases through whichever control GetPlaybackVideoPlayer would have used, checking in
		' the same order, then drops the stored controller and status.
		If _PluginRecordingWorkspace IsNot Nothing AndAlso _PluginRecordingWorkspace.GetRecordingSearchControl() IsNot Nothing Then
			_PluginRecordingWorkspace.GetRecordingSearchControl().ReleaseVIPlaybackVideoPlayer(container, Nothing, Nothing)
		ElseIf _PluginEventMonitorWorkspace IsNot Nothing AndAlso _PluginEventMonitorWorkspace.GetEventMonitorControl() IsNot Nothing Then
			_PluginEventMonitorWorkspace.GetEventMonitorControl().EventMonitor_ReleaseVIPlaybackVideoPlayer(container, Nothing, Nothing)
		End If

		_VideoController = Nothing
		_VideoStatus = Nothing
	End Sub

#Region "IDisposable Support"
	' To detect redundant calls
	Private _DisposedValue As Boolean

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Disposal only marks the action as disposed. Open tabs and their players are released
		' through their own events.
		If Not Me._DisposedValue Then
			Me._DisposedValue = True
		End If
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		System.GC.SuppressFinalize(Me)
	End Sub
#End Region
End Class
