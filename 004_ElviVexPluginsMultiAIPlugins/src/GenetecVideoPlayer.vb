''' <summary>
''' The Genetec playback control the pages host: the host's media player (ViewWindow), driven by
''' GenetecVideo, above the timeline. It plays the camera's archive from the given time; dragging
''' the timeline cursor seeks the player.
''' </summary>
Public Class GenetecVideoPlayer
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Set by the Genetec recording page before any player or camera search is built.
    ''' </summary>
    Public Shared _Workspace As Genetec.Sdk.Workspace.Workspace

    Private ReadOnly _Video As GenetecVideo
    Private ReadOnly _Timeline As New GenetecVideoTimeline()

    Public ReadOnly Property ViewWindow As New Genetec.Sdk.Media.MediaPlayer()

    ''' <param name="tag">Kept as the control's Tag.</param>
    Public Sub New(ByVal cameraID As Guid, ByVal playTime As DateTime, ByVal tag As Object)
        Me.Tag = tag
        Dim layout As New DockPanel()
        DockPanel.SetDock(_Timeline, Dock.Bottom)
        layout.Children.Add(_Timeline)
        layout.Children.Add(ViewWindow)
        Content = layout

        Dim camera As Genetec.Sdk.Entities.Camera = TryCast(_Workspace.Sdk.GetEntity(cameraID), Genetec.Sdk.Entities.Camera)
        _Timeline.Initalize(New GenetecTimelineDataProvider(cameraID, If(camera Is Nothing, TimeZoneInfo.Local, camera.TimeZone)))
        _Timeline.SetTimelineRange(playTime.ToUniversalTime().AddMinutes(-5), playTime.ToUniversalTime().AddMinutes(5))
        AddHandler _Timeline.CursorDragCompleted, Sub() _Video.Seek(_Timeline.CursorTime)

        _Video = New GenetecVideo(_Workspace.Sdk, ViewWindow, cameraID)
        AddHandler _Video.PlaybackTimeChanged, Sub(sender, time) Dispatcher.BeginInvoke(Sub() _Timeline.CursorTime = time.ToUniversalTime())
        _Video.Play(playTime)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Video.Dispose()
        _Timeline.Dispose()
    End Sub

End Class
