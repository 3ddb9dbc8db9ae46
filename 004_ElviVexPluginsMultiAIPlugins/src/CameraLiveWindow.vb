''' <summary>
''' Factory that returns a new VICameraLiveWindow on each call, exposed only through
''' ICameraLiveControl.
''' </summary>
Public Class CameraLiveWindow

    Public Shared Function CreateCameraLiveWindow() As ICameraLiveControl
        Dim w As New VICameraLiveWindow()

        Return w
    End Function

End Class
