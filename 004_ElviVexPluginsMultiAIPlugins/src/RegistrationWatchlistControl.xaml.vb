''' <summary>
''' Adds a detected person or vehicle to a new people or vehicle watchlist: the suggested name,
''' the detected attributes, matching and expiry options, and the cameras the list applies to.
''' </summary>
Partial Public Class RegistrationWatchlistControl
    Implements IDisposable

    Private _ViewModel As RegistrationWatchlistViewModel
    Private _DayNight As String

    Public Sub New(watchlistType As Constants.ControlParmeterType, watchlistName As String, cameras As List(Of CameraViewModel), base64Thumbnail As String, attributes As List(Of HighScoreAttribute), dayNight As String)
        InitializeComponent()
        _DayNight = dayNight
        _ViewModel = New RegistrationWatchlistViewModel(watchlistType, watchlistName, base64Thumbnail, attributes)
        Me.DataContext = _ViewModel
        ThumbnailImage.Source = BaseViewModel.Base64ToImage(base64Thumbnail)

        ' Only the cameras that analyse this kind of object are offered.
        Dim systemType As String = If(watchlistType = Constants.ControlParmeterType.PeopleWatchlist, Constants.SystemType.People, Constants.SystemType.Vehicle).ToString().ToLower()
        If cameras IsNot Nothing Then
            CameraList.ItemsSource = cameras.Where(Function(c) c.Capability IsNot Nothing AndAlso c.Capability.ConvertAll(Function(d) d.ToLower()).Contains(systemType)).ToList()
        End If
        If watchlistType = Constants.ControlParmeterType.PeopleWatchlist Then
            TitleText.Text = My.Resources.DisplayTextPeopleRegistration
        Else
            TitleText.Text = My.Resources.DisplayTextVehicleRegistration
        End If
        Me.Title = TitleText.Text
        AddHandler _ViewModel.OnHandleGetCameraPeopleRegistered, AddressOf GetCamerasSelected
        AddHandler _ViewModel.OnHandleGetCameraVehicleRegistered, AddressOf GetCamerasSelected
    End Sub

    Private Sub GetCamerasSelected(ByRef camerasRegistered As List(Of CameraSectionItem))
        For Each camera As CameraViewModel In CameraList.SelectedItems
            camerasRegistered.Add(New CameraSectionItem With {.CameraID = camera.CameraId, .SrvId = camera.SrvId})
        Next
    End Sub

    Private Sub Register_Click(sender As Object, e As RoutedEventArgs)
        Dim isRegistered As Boolean
        If _ViewModel.WatchlistType = Constants.ControlParmeterType.PeopleWatchlist Then
            isRegistered = _ViewModel.RegisterPeoleWatchlist(_DayNight)
        Else
            isRegistered = _ViewModel.RegisterVehicleWatchlist(_DayNight)
        End If
        If isRegistered Then
            Me.Close()
        End If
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

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _DisposedValue Then
            _DisposedValue = True
            If _ViewModel IsNot Nothing Then
                RemoveHandler _ViewModel.OnHandleGetCameraPeopleRegistered, AddressOf GetCamerasSelected
                RemoveHandler _ViewModel.OnHandleGetCameraVehicleRegistered, AddressOf GetCamerasSelected
                _ViewModel.Dispose()
                _ViewModel = Nothing
            End If
        End If
    End Sub
#End Region
End Class
