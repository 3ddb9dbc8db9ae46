''' <summary>
''' Event data carrying a camera's Guid and a checked flag; the builder keeps lists of these to
''' restore each camera view's checked state and passes them on when a view reports a check.
''' </summary>
Public NotInheritable Class MapCameraEventArgs
    Inherits EventArgs
    Private _IsChecked As Boolean
        Private _CameraGuid As System.Guid

        Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(ByVal value As Boolean)
            _IsChecked = value
        End Set
        End Property

        Public Property CameraGuid As Guid
        Get
            Return _CameraGuid
        End Get
        Set(ByVal value As Guid)
            _CameraGuid = value
        End Set
        End Property
    End Class
