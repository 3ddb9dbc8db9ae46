''' <summary>
''' Factory that returns a new VIPlayBackWindow on each call, exposed only through IPlayBackControl.
''' </summary>
Public Class CameraPlayBackWindow

    Public Shared Function CreatePlayBackWindow() As IPlayBackControl
        Dim w As New VIPlayBackWindow()
        Return w
    End Function

End Class
