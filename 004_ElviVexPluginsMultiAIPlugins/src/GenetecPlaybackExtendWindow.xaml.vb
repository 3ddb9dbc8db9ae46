''' <summary>
''' Holds one playback player for a camera at a given time inside a content control. Initialize
''' creates the player lazily, and Dispose or closing the window releases it. Once a player exists,
''' Initialize does nothing, so the player must be disposed before another camera can be shown.
''' </summary>
Public Class GenetecPlaybackExtendWindow
    Implements IDisposable
    Private _GenetecPlayer As GenetecVideoPlayer = Nothing
    Private Sub MetroWindow_Closed(sender As Object, e As EventArgs)
        Dim content = Me.PlaybackControl.Content
        If content IsNot Nothing Then
            ' The match is on the exact runtime type, so subclasses of these types fall through
            ' and are not disposed.
            Select Case content.GetType
                Case GetType(VIPlayBackWindow)
                    CType(content, VIPlayBackWindow).Dispose()
                Case GetType(GenetecVideoPlayer)
                    CType(content, GenetecVideoPlayer).Dispose()
                    Me._GenetecPlayer = Nothing
            End Select
        End If
    End Sub
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    Public Sub Initialize(ByVal camID As Guid, ByVal dateTime As DateTime)
        If (Me._GenetecPlayer Is Nothing) Then

            Me._GenetecPlayer = New GenetecVideoPlayer(camID, dateTime, Nothing)
            ' Disabling the embedded view window stops it from taking input.
            Me._GenetecPlayer.ViewWindow.IsEnabled = False
            Me.PlaybackControl.Content = Me._GenetecPlayer
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The guard makes a second Dispose, or a Dispose after Closed has cleared the player, do
        ' nothing.
        If (Me._GenetecPlayer IsNot Nothing) Then
            Me._GenetecPlayer.Dispose()
            Me._GenetecPlayer = Nothing
            Me.DataContext = Nothing
            Me.PlaybackControl.Content = Nothing
        End If
    End Sub
End Class
