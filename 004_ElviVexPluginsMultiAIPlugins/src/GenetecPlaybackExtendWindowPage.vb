' A workspace page whose view is a playback window for the camera and time held in shared fields.
' Callers must set CameraID and DateTime before the page initializes. Because those fields are
' shared, the last values set apply to every page instance that initializes afterward. Dispose
' tears down the view and the window once.
Imports Genetec.Sdk.Workspace.Pages

<Page(GetType(GenetecPlaybackExtendWindowPageDescriptor))>
Public Class GenetecPlaybackExtendWindowPage
    Inherits Genetec.Sdk.Workspace.Pages.Page
    Implements IDisposable

    ''' <summary>
    ''' The window is created together with the page, so it exists and gets disposed even if
    ''' Initialize never runs.
    ''' </summary>
    Private _PlaybackExtendWindow As New GenetecPlaybackExtendWindow

    Public Shared CameraID As Guid
    Public Shared DateTime As DateTime
    Private _Disposed As Boolean = False
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me._PlaybackExtendWindow.Initialize(CameraID, DateTime)
        Me.View = Me._PlaybackExtendWindow
    End Sub
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If (Not _Disposed) Then
            If disposing Then
                ' View normally refers to the same object as _PlaybackExtendWindow, so the call
                ' below is the second Dispose on it, which that window's own guard ignores.
                If (Me.View IsNot Nothing) AndAlso (Me.View.GetType() Is GetType(GenetecPlaybackExtendWindow)) Then
                    CType(Me.View, GenetecPlaybackExtendWindow).Dispose()
                    Me.View = Nothing
                End If

                Me._PlaybackExtendWindow.Dispose()
                Me._PlaybackExtendWindow = Nothing
            End If
        End If

        ' Set even when disposing is False, so any later call skips all teardown.
        _Disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
