' Wraps a Genetec MediaPlayer bound to one camera, forwarding playback commands and reporting the
' time of each rendered frame. Callers work in local time: Play and Seek convert targets to UTC,
' and frame times are converted back to local before PlaybackTimeChanged is raised.
Imports Genetec.Sdk
Imports Genetec.Sdk.Media
Imports Genetec.Sdk.Entities
Imports System.Windows.Forms.Integration

Public Class GenetecVideo
    Private _Player As MediaPlayer
    Public Event PlaybackTimeChanged As EventHandler(Of DateTime)
    Public Sub New(ByVal sdk As IEngine, ByVal player As MediaPlayer, cameraGuid As Guid)
        _Player = player
        ' PreInitialize must come before Initialize with the camera; from here on this wrapper
        ' owns the player and disposes it.
        _Player.PreInitialize(sdk)
        _Player.Initialize(sdk, cameraGuid)
        AddHandler _Player.FrameRendered, AddressOf Player_FrameRendered
    End Sub

    Public Sub Play(target As DateTime)
        _Player?.PlayArchive(target.ToUniversalTime)
    End Sub
    Public Sub PlayLive()
        _Player?.PlayLive()
    End Sub
    Public Sub PlaySpeed(playSpeed As PlaySpeed)
        _Player.PlaySpeed = playSpeed
    End Sub
    Public Sub GenetecResume()
        _Player?.ResumePlaying()
    End Sub
    Public Sub Pause()
        _Player?.Pause()
    End Sub
    Public Sub GenetecStop()
        _Player?.Stop()
    End Sub
    Public Sub Seek(target As DateTime)
        _Player?.Seek(target.ToUniversalTime)
    End Sub
    Public Sub Rewind()
        _Player?.Rewind()
    End Sub
    Public Sub JumpNextFrame()
        _Player?.PlayNextFrame()
    End Sub
    Public Sub JumpPreviousFrame()
        _Player?.PlayPreviousFrame()
    End Sub
    Protected Sub RaisePlaybackTimeChanged(ByVal time As DateTime)
        RaiseEvent PlaybackTimeChanged(Me, time)
    End Sub
    Private Sub Player_FrameRendered(ByVal sender As Object, ByVal e As FrameRenderedEventArgs)
        ' Fires for every rendered frame, so handlers run at frame rate and should stay short.
        RaisePlaybackTimeChanged(e.FrameTime.ToLocalTime)
    End Sub

#Region " IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    Public Sub Dispose()
        Dispose(True)
    End Sub
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The frame handler is removed before the player is disposed so no frame event
                ' arrives during teardown.
                If _Player IsNot Nothing Then
                    RemoveHandler _Player.FrameRendered, AddressOf Player_FrameRendered
                    _Player.Dispose()
                End If
            End If
            Me.disposedValue = True
        End If
    End Sub

#End Region
End Class
