''' <summary>
''' Registers a face seen in an alarm or a recorded frame: the faces detected in the thumbnail
''' (and, with a video player, tracked in the next seconds of video) are listed beside the
''' registered persons; a new person or an added image opens the registration dialog.
''' </summary>
Partial Public Class OSDFaceRegistrationWindow
    Implements IDisposable

    Private _ViewModel As FaceRegistrationViewModel

    ''' <summary>
    ''' A still thumbnail only: its face is listed at once, nothing is tracked.
    ''' </summary>
    Public Sub New(channel As Integer, base64Thumbnail As String)
        InitializeComponent()
        SetViewModel(New FaceRegistrationViewModel(channel.ToString(), base64Thumbnail))
    End Sub

    ''' <summary>
    ''' The thumbnail's face, then the faces tracked in the player's video.
    ''' </summary>
    Public Sub New(videoPlayer As ASM300VideoPlayer, channel As Integer, thumbnail As BaseThumbnail)
        InitializeComponent()
        Dim detectItem As New DetectFaceThumbnailItem With {
            .Base64Thumbnail = thumbnail.ThumbnailBase64,
            .FaceCoordinateXStr = thumbnail.FaceCoordinateXStr,
            .FaceCoordinateYStr = thumbnail.FaceCoordinateYStr
        }
        SetViewModel(New FaceRegistrationViewModel(videoPlayer, channel.ToString(), detectItem))
    End Sub

    Private Sub SetViewModel(viewModel As FaceRegistrationViewModel)
        _ViewModel = viewModel
        Me.DataContext = _ViewModel
        FaceRegisteredControl.SetWidthFaceRegisteredList(Constants.PluginWorkspaceType.EventMonitor)
        FaceRegisteredControl.DataContext = _ViewModel.ConditionSearchModel
        FaceRegisteredControl.SearchFaceRegistered(True)
    End Sub

    Private Sub NewRegistration_Click(sender As Object, e As RoutedEventArgs)
        _ViewModel.OpenInformationRegistrationWindow(True)
    End Sub

    Private Sub AddRegistration_Click(sender As Object, e As RoutedEventArgs)
        _ViewModel.OpenInformationRegistrationWindow(False)
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me.DragMove()
    End Sub

    Private Sub Restore_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Normal
        _ViewModel.IsVisbleRestore = False
        _ViewModel.IsVisbleMaximize = True
    End Sub

    Private Sub Maximize_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Maximized
        _ViewModel.IsVisbleRestore = True
        _ViewModel.IsVisbleMaximize = False
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _DisposedValue Then
            _DisposedValue = True
            FaceRegisteredControl.Dispose()
            If _ViewModel IsNot Nothing Then
                _ViewModel.Dispose()
                _ViewModel = Nothing
            End If
        End If
    End Sub
#End Region
End Class
