''' <summary>
''' Factory that returns a new VICameraLocationWindow on each call, typed as a WPF UserControl.
''' </summary>
Public Class CameraLocationWindow

    Public Shared Function CreateCameraLocation(ByVal m As Object) As System.Windows.Controls.UserControl

        Return New VICameraLocationWindow()

    End Function

End Class
