' Stand-in for the Genetec host SDK (Genetec.Sdk.Media): the video player. It renders no picture; it
' keeps the playback position and speed and reports each frame time it moves to.

Namespace Genetec.Sdk.Media

    Public Enum PlaySpeed
        Half
        Normal
        DoubleFast
        QuadFast
        Speed6
        Speed8
        Speed10
        Speed20
        Speed40
        Speed100
    End Enum

    Public Enum PlaybackMode
        Push
    End Enum

    Public Class DateTimeRange
        Public Sub New(startTime As DateTime, endTime As DateTime)
            Me.StartTime = startTime
            Me.EndTime = endTime
        End Sub
        Public ReadOnly Property StartTime As DateTime
        Public ReadOnly Property EndTime As DateTime
    End Class

    Public Class FrameRenderedEventArgs
        Inherits EventArgs
        Public Sub New(frameTime As DateTime)
            Me.FrameTime = frameTime
        End Sub
        Public ReadOnly Property FrameTime As DateTime
    End Class

    Public Class MediaPlayer
        Inherits System.Windows.FrameworkElement
        Implements IDisposable

        Private Shared ReadOnly FrameInterval As TimeSpan = TimeSpan.FromMilliseconds(40)
        Private _Engine As IEngine
        Private _FrameTime As DateTime

        Private _CameraGuid As Guid
        Private _IsPlaying As Boolean
        Private _IsLive As Boolean
        Public Property PlaySpeed As PlaySpeed = PlaySpeed.Normal
        Public Event FrameRendered(sender As Object, e As FrameRenderedEventArgs)

        Public Sub PreInitialize(engine As IEngine)
            _Engine = engine
        End Sub
        Public Sub Initialize(engine As IEngine, cameraGuid As Guid)
            _Engine = engine
            _CameraGuid = cameraGuid
        End Sub
        Public Sub PlayArchive(time As DateTime)
            _IsLive = False
            _IsPlaying = True
            Render(time)
        End Sub
        Public Sub PlayLive()
            _IsLive = True
            _IsPlaying = True
            Render(DateTime.UtcNow)
        End Sub
        Public Sub ResumePlaying()
            _IsPlaying = True
        End Sub
        Public Sub Pause()
            _IsPlaying = False
        End Sub
        Public Sub [Stop]()
            _IsPlaying = False
            _IsLive = False
        End Sub
        Public Sub Seek(time As DateTime)
            Render(time)
        End Sub
        Public Sub Rewind()
            _IsPlaying = True
            Render(_FrameTime - FrameInterval)
        End Sub
        Public Sub PlayNextFrame()
            _IsPlaying = False
            Render(_FrameTime + FrameInterval)
        End Sub
        Public Sub PlayPreviousFrame()
            _IsPlaying = False
            Render(_FrameTime - FrameInterval)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            _IsPlaying = False
            _Engine = Nothing
        End Sub
        Private Sub Render(time As DateTime)
            _FrameTime = time
            RaiseEvent FrameRendered(Me, New FrameRenderedEventArgs(time))
        End Sub
    End Class

End Namespace
