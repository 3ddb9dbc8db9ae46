''' <summary>
''' The Watchlist Setup dialog: one tab for each watchlist kind the user may set up (face, people,
''' vehicle), opened from the event monitor and the recording search at the given screen place.
''' </summary>
Partial Public Class WatchlistSetupWindow
    Implements IDisposable

    Private _ViewModel As WatchlistSetupViewModel
    Private _WorkspaceType As Constants.PluginWorkspaceType
    Private _FaceWatchlistViewModel As FaceWatchlistViewModel

    Public Sub New(faceWatchlistPermission As Boolean, peopleWatchlistPermission As Boolean, vehicleWatchlistPermission As Boolean, position As Rect, workspaceType As Constants.PluginWorkspaceType)
        InitializeComponent()
        _ViewModel = New WatchlistSetupViewModel(faceWatchlistPermission, peopleWatchlistPermission, vehicleWatchlistPermission)
        _WorkspaceType = workspaceType
        Me.DataContext = _ViewModel
        Me.Left = position.X
        Me.Top = position.Y
        Me.Width = position.Width
        Me.Height = position.Height
    End Sub

    ''' <summary>
    ''' Builds the tabs the permissions allow; the people and vehicle tabs take the cameras of the
    ''' screen that opens the window.
    ''' </summary>
    Public Sub CreateTabItemControl(cameraServerItem As CameraSearchViewModel)
        WatchlistTabControl.Items.Clear()
        If _ViewModel.HasFaceWatchlistPermission Then
            WatchlistTabControl.Items.Add(New TabItem With {.Header = My.Resources.FaceWatchlistsTabTitle, .Content = CreateFaceWatchlistContent()})
        End If
        If _ViewModel.HasPeoplewatchlistPermission Then
            WatchlistTabControl.Items.Add(New TabItem With {.Header = My.Resources.PeopleWatchlistsTabTitle, .Content = New PeopleWatchlistControl(cameraServerItem)})
        End If
        If _ViewModel.HasVehicleWatchlistPermission Then
            WatchlistTabControl.Items.Add(New TabItem With {.Header = My.Resources.VehicleWatchlistsTabTitle, .Content = New VehicleWatchlistControl(cameraServerItem)})
        End If
        If WatchlistTabControl.Items.Count > 0 Then
            WatchlistTabControl.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The face tab: the registered-person search with its list, and the buttons that open the
    ''' registration dialog for a new person or for the one selected.
    ''' </summary>
    Private Function CreateFaceWatchlistContent() As UIElement
        _FaceWatchlistViewModel = New FaceWatchlistViewModel()
        Dim searchControl As New ConditionSearchControl With {.DataContext = _FaceWatchlistViewModel.ConditionSearchModel}
        searchControl.SetWidthFaceRegisteredList(_WorkspaceType)

        Dim newButton As New Button With {.Content = My.Resources.DisplayTextNewRegistration, .Margin = New Thickness(5), .MinWidth = 120}
        newButton.SetBinding(Button.IsEnabledProperty, New Binding("IsEnableNewRegistrationButton") With {.Source = _FaceWatchlistViewModel})
        AddHandler newButton.Click, Sub() _FaceWatchlistViewModel.OpenInformationFaceWatchlist(True)
        Dim changeButton As New Button With {.Content = My.Resources.EditToolTip, .Margin = New Thickness(5), .MinWidth = 120}
        changeButton.SetBinding(Button.IsEnabledProperty, New Binding("IsEnableChangeButton") With {.Source = _FaceWatchlistViewModel})
        AddHandler changeButton.Click, Sub() _FaceWatchlistViewModel.OpenInformationFaceWatchlist(False)

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(newButton)
        buttons.Children.Add(changeButton)
        Dim panel As New DockPanel
        DockPanel.SetDock(buttons, Dock.Bottom)
        panel.Children.Add(buttons)
        panel.Children.Add(searchControl)
        AddHandler searchControl.Loaded, Sub() searchControl.SearchFaceRegistered(True)
        Return panel
    End Function

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me.DragMove()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub WatchlistSetupWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dispose()
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _DisposedValue Then
            _DisposedValue = True
            For Each tab As TabItem In WatchlistTabControl.Items
                Dim disposable = TryCast(tab.Content, IDisposable)
                If disposable IsNot Nothing Then
                    disposable.Dispose()
                End If
            Next
            If _FaceWatchlistViewModel IsNot Nothing Then
                _FaceWatchlistViewModel.Dispose()
                _FaceWatchlistViewModel = Nothing
            End If
            _ViewModel.Dispose()
        End If
    End Sub
#End Region
End Class
