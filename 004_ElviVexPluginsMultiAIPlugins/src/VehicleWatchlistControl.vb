' A WPF user control that edits vehicle watchlist items and embeds a camera search panel. Once
' loaded, it builds a VehiclewatchlistViewModel from the camera search model, binds the panel to
' that model's camera part and subscribes to the panel's events. Those events set scroll-blocking
' flags and border styles on the view model, and the control's wheel handler reads the flags to
' decide which nested list receives the wheel input. Buttons and context menus hand their work to
' the view model. The image upload path opens a modal dialog with its own registration model and
' copies the chosen detection into the selected watchlist item.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class VehicleWatchlistControl
    Implements IDisposable

    ''' <summary>
    ''' Created in InitializeScreen and later bound as DataContext. Most handlers read the view
    ''' model through DataContext rather than this field, so they do nothing until the load
    ''' continuation has set it.
    ''' </summary>
    Private _ViewModel As VehiclewatchlistViewModel
    ''' <summary>
    ''' Camera search model given to the constructor and passed on to the VehiclewatchlistViewModel
    ''' when the screen initializes.
    ''' </summary>
    Private _CameraVehiclewatchlist As CameraSearchViewModel
    ''' <summary>
    ''' Replaced with a new instance each time the upload dialog opens. OnSelectPhoto and
    ''' OnOkButtonClick read it back while that dialog is running.
    ''' </summary>
    Private _UploadImageViewModel As NewRegistrationViewModel
    ''' <summary>
    ''' Found among the application's open windows at construction and used as the Owner of the
    ''' upload dialog. It is Nothing when no WatchlistSetupWindow is open at that moment.
    ''' </summary>
    Private _watchlistSetup As WatchlistSetupWindow
    ''' <summary>
    ''' Queried once in the constructor, only to locate the setup window.
    ''' </summary>
    Private _windows As IEnumerable(Of Window)

    Public Property UploadImageViewModel As NewRegistrationViewModel
        Get
            Return _UploadImageViewModel
        End Get
        Set(value As NewRegistrationViewModel)
            _UploadImageViewModel = value
        End Set
    End Property
    ''' <summary>
    ''' Takes the camera search model that the view model will wrap and looks up the setup window
    ''' that will own the upload dialog. No view model is built here. That waits for the Loaded
    ''' event so that the layout rows have real sizes.
    ''' </summary>
    Public Sub New(ByVal cameraVehicleWatchlist As CameraSearchViewModel)

        ' This call is required by the designer.
        InitializeComponent()
        Me._CameraVehiclewatchlist = cameraVehicleWatchlist
        ' Add any initialization after the InitializeComponent() call.
        _windows = Application.Current.Windows.OfType(Of Window)()
        Me._watchlistSetup = DirectCast(_windows.FirstOrDefault(Function(w) TypeOf w Is WatchlistSetupWindow), WatchlistSetupWindow)

    End Sub
    ''' <summary>
    ''' Caps the feature list's scroll area to the height left between the title row and the bottom
    ''' row, minus a 10-unit margin. For example, with Height 800, a title row of 60 and a bottom
    ''' row of 50, MaxHeight becomes 800 - 60 - 50 - 10 = 680. It relies on ActualHeight values, so
    ''' it only gives useful results after layout.
    ''' </summary>
    Private Sub LayoutSizeChanged()
        Dim heigthGridTitle As Double = GridCommon.RowDefinitions(0).ActualHeight
        Dim heigthGridButtom As Double = GridCommon.RowDefinitions(2).ActualHeight
        Dim gridcenterHeigth As Double = Me.Height - heigthGridTitle - heigthGridButtom
        ScrollFeatureList.MaxHeight = gridcenterHeigth - 10
    End Sub
    ''' <summary>
    ''' Queues InitializeScreen at Loaded dispatcher priority so it runs after the current layout
    ''' pass. The handler then removes itself, so reloading the control, for example after
    ''' re-parenting, does not build a second view model.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded, Sub() InitializeScreen())
        RemoveHandler Loaded, AddressOf Window_Loaded
    End Sub
    ''' <summary>
    ''' Shows a dimmed, disabled body with a wait indicator while it sizes the list, creates the
    ''' view model and hooks the camera panel. The task body hands all of that work to the UI thread
    ''' through Dispatcher.Invoke. The continuation runs whether or not the task faulted: it logs
    ''' any exception, re-enables the body, hides the indicator and binds DataContext only if the
    ''' view model was actually created.
    ''' </summary>
    Private Sub InitializeScreen()
        Using source As CancellationTokenSource = New CancellationTokenSource()
            Dim token As CancellationToken = source.Token
            Dim task1 = Task.Factory.StartNew(Sub()
                                                  Me.Dispatcher.Invoke(New Action(Sub()
                                                                                      gridBody.Opacity = 0.5
                                                                                      gridBody.IsEnabled = False
                                                                                      SpWaitLoadingBody.Visibility = Visibility.Visible
                                                                                      LayoutSizeChanged()
                                                                                      _ViewModel = New VehiclewatchlistViewModel(_CameraVehiclewatchlist)
                                                                                      AddHandlerForCameraLayout()
                                                                                  End Sub))
                                              End Sub,
                                              token,
                                              TaskCreationOptions.None,
                                              TaskScheduler.Current). _
                                              ContinueWith(Sub(t As Task)
                                                               ' A fault here comes from anything thrown inside the
                                                               ' dispatched setup, such as the view model
                                                               ' constructor. It is logged rather than rethrown, so
                                                               ' the screen still becomes usable.
                                                               If t.IsFaulted Then
                                                                   Logger.WriteException(t.Exception, "InitializeScreen")
                                                               End If
                                                               Me.Dispatcher.Invoke(New Action(Sub()
                                                                                                   gridBody.Opacity = 1
                                                                                                   gridBody.IsEnabled = True
                                                                                                   SpWaitLoadingBody.Visibility = Visibility.Hidden
                                                                                                   ' If construction failed, DataContext stays unset,
                                                                                                   ' and every handler guarded by the DataContext type
                                                                                                   ' check does nothing.
                                                                                                   If _ViewModel IsNot Nothing Then
                                                                                                       Me.DataContext = _ViewModel
                                                                                                   End If
                                                                                               End Sub))
                                                           End Sub)
        End Using
    End Sub
    ''' <summary>
    ''' Binds the embedded camera search control to the view model's camera sub-model and switches
    ''' its map to the watchlist-pane item type. It then subscribes to the five panel events that
    ''' Dispose later unsubscribes. It is called from InitializeScreen, which already runs on the UI
    ''' thread, so the nested Invoke runs inline.
    ''' </summary>
    Private Sub AddHandlerForCameraLayout()
        Dispatcher.Invoke(New Action(Sub()
                                         If _ViewModel IsNot Nothing Then
                                             CameraSearchVehicleWatchlist.DataContext = _ViewModel.CameraVehicleWatchlistModel
                                             If CameraSearchVehicleWatchlist._MapContainerControl IsNot Nothing AndAlso TypeOf CameraSearchVehicleWatchlist._MapContainerControl Is MapContainer Then
                                                 CameraSearchVehicleWatchlist._MapContainerControl.ChangeMapItemType(Constants.MapItemTypes.VehicleWatchlistPane)
                                             End If
                                             ' The map container's wheel event feeds
                                             ' StopParentScrollMapContainer. The two panel events
                                             ' that follow feed the camera list and map list flags
                                             ' read by ScrollViewer_PreviewMouseWheel.
                                             AddHandler CameraSearchVehicleWatchlist._MapContainerControl.OnHandlePreviewMouseWheel, AddressOf StopScrollMapContainer
                                             AddHandler CameraSearchVehicleWatchlist.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                                             AddHandler CameraSearchVehicleWatchlist.OnHandleUpdateBorderBrushColor, AddressOf UpdateborderThickness
                                             AddHandler CameraSearchVehicleWatchlist.OnHandleStopParentScrollForCamera, AddressOf StopScrollCameraList
                                             AddHandler CameraSearchVehicleWatchlist.OnHandleStopParentScrollForMapList, AddressOf StopScrollMapLocationList
                                         End If
                                     End Sub))
    End Sub
    ''' <summary>
    ''' Called by the camera panel when its filter popup opens or closes. An open popup keeps only
    ''' the right border on the camera area, and a closed one restores both sides.
    ''' </summary>
    Private Sub UpdateborderThickness(ByVal IsOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
        If _ViewModel IsNot Nothing Then
            If IsOpenPopup Then
                _ViewModel.CameraVehicleWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Right
            Else
                _ViewModel.CameraVehicleWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Both
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns, through the ByRef argument, the screen rectangle to the right of the camera list,
    ''' spanning the body's full top and height. When the body is exactly as wide as the primary
    ''' screen, the width is cut to what remains after the list's right edge. For example, with a
    ''' body width of 1920, list X of 0 and list width of 400, the result is X 400 with width 1520.
    ''' Otherwise the width stays the full body width.
    ''' </summary>
    Private Sub GetRenderPositionScreen(ByRef rect As Rect)
        Dim rectScreen As Rect = Utilities.GetAbsolutePlacement(gridBody, True)
        Dim rectCameraList As Rect = Utilities.GetAbsolutePlacement(CameraSearchVehicleWatchlist, False)
        Dim cameraPointRightScreen As Double = rectCameraList.X + CameraSearchVehicleWatchlist.ActualWidth
        Dim cameraWidth As Double = rectScreen.Width
        If rectScreen.Width = System.Windows.SystemParameters.PrimaryScreenWidth Then
            cameraWidth = rectScreen.Width - cameraPointRightScreen
        End If
        rect = New Rect(cameraPointRightScreen, rectScreen.Y, cameraWidth, rectScreen.Height)
    End Sub
    ''' <summary>
    ''' Stores whether the map container wants the outer scroll viewer to keep the wheel. The value
    ''' is read in ScrollViewer_PreviewMouseWheel. Exceptions are logged so that a faulting event
    ''' source does not break mouse input.
    ''' </summary>
    Private Sub StopScrollMapContainer(ByVal stopParentScroll As Boolean)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
                DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollMapContainer = stopParentScroll
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Same flag pattern as StopScrollMapContainer, applied to the camera side list.
    ''' </summary>
    Private Sub StopScrollCameraList(ByVal stopParentScroll As Boolean)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollCameraList = stopParentScroll
        End If
    End Sub
    ''' <summary>
    ''' Same flag pattern as StopScrollMapContainer, applied to the map location list.
    ''' </summary>
    Private Sub StopScrollMapLocationList(ByVal stopParentScroll As Boolean)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollMapList = stopParentScroll
        End If
    End Sub
    ''' <summary>
    ''' Preview handler for the outer scroll viewer. It runs before the inner lists see the wheel,
    ''' so it can redirect input to the nested lists.
    ''' </summary>
    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
                If DirectCast(sender, ScrollViewer) IsNot Nothing Then
                    ' If any of the three flags is False, the outer viewer does not scroll. A copy
                    ' of the wheel input is raised as the bubbling MouseWheelEvent on each
                    ' embedded list whose flag is False, and each target gets its own args
                    ' instance.
                    If Not DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollMapContainer OrElse Not DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollCameraList OrElse Not DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollMapList Then
                        ' Marking the preview handled stops the outer viewer from scrolling. The
                        ' copies raised below deliver the wheel delta to the inner targets
                        ' directly.
                        e.Handled = True
                        ' This instance is raised only on the map container. The other two targets
                        ' each get a fresh args object built the same way.
                        Dim eventArg As MouseWheelEventArgs = New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
                        eventArg.RoutedEvent = MouseWheelEvent
                        eventArg.Source = sender
                        If Not DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollMapContainer Then
                            'Scroll mapcontainer
                            CameraSearchVehicleWatchlist._MapContainerControl.RaiseEvent(eventArg)
                        End If
                        If Not DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollCameraList Then
                            'Scroll camera list
                            Dim svCameraSideCameraSearchControl = Utilities.FindVisualChild(Of ScrollViewer)(CameraSearchVehicleWatchlist.CameraSideList)
                            If svCameraSideCameraSearchControl IsNot Nothing Then
                                svCameraSideCameraSearchControl.RaiseEvent(New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {.RoutedEvent = MouseWheelEvent, .Source = sender})
                            End If
                        End If
                        If Not DirectCast(Me.DataContext, VehiclewatchlistViewModel).StopParentScrollMapList Then
                            'Scroll map location list
                            Dim svMapLocationListSideCameraSearchControl = Utilities.FindVisualChild(Of ScrollViewer)(CameraSearchVehicleWatchlist.MapContainerList)
                            If svMapLocationListSideCameraSearchControl IsNot Nothing Then
                                svMapLocationListSideCameraSearchControl.RaiseEvent(New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {.RoutedEvent = MouseWheelEvent, .Source = sender})
                            End If
                        End If
                    Else
                        ' All three flags are set, so the outer viewer scrolls normally. The
                        ' camera server popup is closed so that it does not stay floating over
                        ' content that moves away.
                        If CameraSearchVehicleWatchlist.CameraServerPopup.IsOpen Then
                            CameraSearchVehicleWatchlist.CameraServerPopup.IsOpen = False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Hands persistence of the pending edits to the view model. Nothing happens before the view
    ''' model is bound.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            DirectCast(Me.DataContext, VehiclewatchlistViewModel).SaveDataChanged()
        End If
    End Sub
    ''' <summary>
    ''' Passing Nothing asks the view model to add a new item rather than copy an existing one.
    ''' Failures are logged instead of surfacing to the button.
    ''' </summary>
    Private Sub AddNewButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
                DirectCast(Me.DataContext, VehiclewatchlistViewModel).AddOrCopyWatchlistItem(Nothing)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' The menu item's DataContext is the watchlist row it was opened on, so that row is the one
    ''' removed. Handled stops the click from bubbling to outer handlers.
    ''' </summary>
    Private Sub MnuDeleteWatchlistItem_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            Dim mnuDeleteWatchlistItemSelected = DirectCast(e.OriginalSource, MenuItem)
            If mnuDeleteWatchlistItemSelected IsNot Nothing Then
                Dim vehicleItemWatchlist As VehicleWatchlistItem = DirectCast(mnuDeleteWatchlistItemSelected.DataContext, VehicleWatchlistItem)
                If vehicleItemWatchlist IsNot Nothing Then
                    DirectCast(Me.DataContext, VehiclewatchlistViewModel).RemoveVehicleWachlistItem(vehicleItemWatchlist)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same row lookup as the delete menu, but the row is passed to AddOrCopyWatchlistItem, so a
    ''' copy of it is added.
    ''' </summary>
    Private Sub MnuCopyWatchlistItem_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            Dim mnuCopyWatchlistItemSelected = DirectCast(e.OriginalSource, MenuItem)
            If mnuCopyWatchlistItemSelected IsNot Nothing Then
                Dim vehicleItemWatch As VehicleWatchlistItem = DirectCast(mnuCopyWatchlistItemSelected.DataContext, VehicleWatchlistItem)
                If vehicleItemWatch IsNot Nothing Then
                    DirectCast(Me.DataContext, VehiclewatchlistViewModel).AddOrCopyWatchlistItem(vehicleItemWatch)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Acts only when a watchlist item is selected and passes it to DeselectAllFeatureItem with
    ''' False. With no selection, the click does nothing.
    ''' </summary>
    Private Sub DeselectAllButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            Dim vehicleItemWatchlist As VehicleWatchlistItem = DirectCast(Me.DataContext, VehiclewatchlistViewModel).VehicleItemSelected
            If vehicleItemWatchlist IsNot Nothing Then
                DirectCast(Me.DataContext, VehiclewatchlistViewModel).DeselectAllFeatureItem(vehicleItemWatchlist, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the thumbnail image through the view model. The menu item itself is only checked for
    ''' presence, and its DataContext is not used.
    ''' </summary>
    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            Dim mnuClearImage = DirectCast(e.OriginalSource, MenuItem)
            If mnuClearImage IsNot Nothing Then
                DirectCast(Me.DataContext, VehiclewatchlistViewModel).ClearImageVehicleThumbnail()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the image upload dialog for the selected watchlist item. An item with a non-empty
    ''' MatchingListId is left untouched and the dialog never opens. If the item already has a
    ''' non-blank color or type, the user must confirm an overwrite first, and any answer other than
    ''' yes cancels. With no selected item, the dialog opens without a prompt.
    ''' </summary>
    Private Sub Border_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            Dim vehicleWatchlistViewModel As VehiclewatchlistViewModel = DirectCast(Me.DataContext, VehiclewatchlistViewModel)
            Dim showUploadForm As Boolean = True
            If vehicleWatchlistViewModel.VehicleItemSelected IsNot Nothing Then
                With vehicleWatchlistViewModel.VehicleItemSelected
                    If Not String.IsNullOrEmpty(.MatchingListId) Then
                        Return
                    End If
                    If (.VehicleColor IsNot Nothing AndAlso .VehicleColor.Trim <> "") OrElse (.VehicleType IsNot Nothing AndAlso .VehicleType.Trim <> "") Then
                        showUploadForm = Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.OverwriteAttributeConfirmation, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1)
                    End If
                End With
            End If
            If showUploadForm = False Then
                Return
            End If
            ' A fresh registration model for vehicle detection is created for every opening, so
            ' nothing from a previous upload carries over. It starts at slider value 1 with a
            ' placeholder preview.
            UploadImageViewModel = New NewRegistrationViewModel(Constants.SystemTypeDetect.Vehicle)
            UploadImageViewModel.SliderValue = 1
            UploadImageViewModel.IsLoadingDefaultImage = True
            Dim uriDefaultImageSourcePath As String = "pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/outline_image_white_48dp.png"
            Dim uriDefaultImageSource As New Uri(uriDefaultImageSourcePath)
            Dim bitmap = New BitmapImage
            bitmap.BeginInit()
            bitmap.UriSource = uriDefaultImageSource
            bitmap.EndInit()
            ' Freezing makes the bitmap read-only, so it can be shared with the dialog's bindings
            ' without further change notification.
            bitmap.Freeze()
            UploadImageViewModel.PreviewImage = bitmap
            Dim imageUploadWindow As New UploadImageWindow With {
                 .ShowInTaskbar = False,
                 .Topmost = True,
                 .DataContext = UploadImageViewModel
             }
            AddHandler imageUploadWindow.OnSelectPhoto, AddressOf OnSelectPhoto
            AddHandler imageUploadWindow.OnCancelButtonClick, AddressOf OnCancelButtonClick
            AddHandler imageUploadWindow.OnOkButtonClick, AddressOf OnOkButtonClick
            ' Ownership ties the dialog to the setup window, so it stays above that window and is
            ' centered relative to it if the dialog asks for that.
            imageUploadWindow.Owner = _watchlistSetup
            ' The main window ignores mouse input while the modal dialog is up. ShowDialog blocks
            ' until the dialog closes, and only then is hit testing turned back on.
            Application.Current.MainWindow.IsHitTestVisible = False
            imageUploadWindow.Focus()
            imageUploadWindow.Activate()
            imageUploadWindow.ShowDialog()
            Application.Current.MainWindow.IsHitTestVisible = True
        End If
    End Sub
    ''' <summary>
    ''' Reuses the border handler for the button route. Passing Nothing for the args works because
    ''' that handler never reads them.
    ''' </summary>
    Private Sub PhotoPeopleWatchlist_Click(sender As Object, e As RoutedEventArgs)
        Border_PreviewMouseLeftButtonUp(sender, Nothing)
    End Sub
    ''' <summary>
    ''' Raised by the upload dialog when the user picks a file. The registration model tracks
    ''' detections on the given canvas and rectangle, and a similarity-change handler is attached to
    ''' it.
    ''' </summary>
    Private Sub OnSelectPhoto(imageFile As String, imageCanvas As Canvas, imageRectangle As System.Windows.Shapes.Rectangle)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            UploadImageViewModel.TrackingImage(imageFile, imageCanvas, imageRectangle)
            AddHandler UploadImageViewModel.OnPhotoSimilarityValueChanged, AddressOf PhotoSimilarityValueChange
        End If
    End Sub
    Private Sub OnCancelButtonClick()
    End Sub
    ''' <summary>
    ''' Raised when the dialog confirms. It runs only when a detected item was chosen in the
    ''' registration model. The wait indicator is shown while the detection is copied into the
    ''' selected watchlist item on the UI thread. The background task then sleeps for one second so
    ''' that the indicator stays visible for at least that long before the continuation hides it.
    ''' </summary>
    Private Sub OnOkButtonClick()
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) AndAlso UploadImageViewModel IsNot Nothing AndAlso UploadImageViewModel.DetectItemSelected IsNot Nothing Then
            Using source As CancellationTokenSource = New CancellationTokenSource()
                Dim token As CancellationToken = source.Token
                Dim task1 = Task.Factory.StartNew(Sub()
                                                      Me.Dispatcher.Invoke(New Action(Sub()
                                                                                          SpWaitLoadingBody.Visibility = Visibility.Visible
                                                                                          OnSelectImage(UploadImageViewModel.DetectItemSelected)
                                                                                      End Sub))
                                                      Thread.Sleep(1000)
                                                  End Sub,
                                                      token,
                                                      TaskCreationOptions.None,
                                                      TaskScheduler.Current). _
                                                  ContinueWith(Sub(t As Task)
                                                                   Me.Dispatcher.Invoke(New Action(Sub()
                                                                                                       SpWaitLoadingBody.Visibility = Visibility.Hidden
                                                                                                   End Sub))
                                                               End Sub)
            End Using
        End If
    End Sub

    Private Sub PhotoSimilarityValueChange(ByVal value As Integer)

    End Sub

    ''' <summary>
    ''' Applies a chosen detection to the view model and the selected item. First the selection's
    ''' feature items are cleared, and IsEnableMatching is saved before that call and restored after
    ''' it, so clearing does not change the matching setting. The thumbnail parameter object is
    ''' created on first use. The detection's image, Base64 data and box are copied into its second
    ''' thumbnail item, which becomes the displayed thumbnail and the attribute source.
    ''' </summary>
    Private Sub OnSelectImage(detectItem As BaseDetectItem)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
            Dim vehicleWatchlistViewModel As VehiclewatchlistViewModel = DirectCast(Me.DataContext, VehiclewatchlistViewModel)
            If vehicleWatchlistViewModel.VehicleItemSelected IsNot Nothing Then
                Dim isEnableMatchingBackup = vehicleWatchlistViewModel.IsEnableMatching
                vehicleWatchlistViewModel.DeselectAllFeatureItem(vehicleWatchlistViewModel.VehicleItemSelected, False)
                vehicleWatchlistViewModel.IsEnableMatching = isEnableMatchingBackup
            End If

            If vehicleWatchlistViewModel.RelationThumbnailParam Is Nothing Then
                vehicleWatchlistViewModel.RelationThumbnailParam = New RelationThumbnailParam(Constants.SystemTypeDetect.Vehicle)
            End If
            If detectItem IsNot Nothing Then
                vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2.RelationThumbnaiItem = DirectCast(detectItem.ItemImage, BitmapImage)
                vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2.Base64RelationThumbnaiItem = detectItem.Base64DetectItem
                vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1CoordinateX = detectItem.ItemCoordinateX
                vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1CoordinateY = detectItem.ItemCoordinateY
                vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1Height = detectItem.ItemHeight
                vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1Width = detectItem.ItemWidth
                ' The displayed thumbnail takes the image just stored in the thumbnail item, and
                ' SetAttributeThumbnailItem receives that same item.
                vehicleWatchlistViewModel.ImageVehicleThumbnail = vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2.RelationThumbnaiItem
                vehicleWatchlistViewModel.SetAttributeThumbnailItem(vehicleWatchlistViewModel.RelationThumbnailParam.RelationThumbnailItem2)
                If vehicleWatchlistViewModel.VehicleItemSelected IsNot Nothing Then
                    ' The item's image list is replaced rather than appended to, so after an
                    ' upload it holds exactly one image, with a new GUID and the detection's
                    ' Base64 data and box.
                    vehicleWatchlistViewModel.VehicleItemSelected.VehicleImageList = New List(Of VehicleImageItem)
                    Dim vehicleImageItem As New VehicleImageItem With {
                        .ImageId = Guid.NewGuid.ToString(),
                                .Base64ThumbnailResponse = detectItem.Base64DetectItem,
                                .VehicleCoordinateX = detectItem.ItemCoordinateX,
                                .VehicleCoordinateY = detectItem.ItemCoordinateY,
                                .VehicleHeight = detectItem.ItemHeight,
                                .VehicleWidth = detectItem.ItemWidth
                    }
                    vehicleWatchlistViewModel.VehicleItemSelected.VehicleImageList.Add(vehicleImageItem)
                    vehicleWatchlistViewModel.VehicleItemSelected.Base64ItemVehicleWatchlist = detectItem.Base64DetectItem
                End If
            End If
            ' Closes the upload context menu once the image has been applied, whether or not a
            ' detection was given.
            If CtxUploadVehicleImg.IsOpen Then
                CtxUploadVehicleImg.IsOpen = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Any change in list selection closes the upload context menu, so it never stays open for a
    ''' row that is no longer selected.
    ''' </summary>
    Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If CtxUploadVehicleImg.IsOpen Then
            CtxUploadVehicleImg.IsOpen = False
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set at the end of every Dispose call, so later calls skip the cleanup.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' With disposing True, it unsubscribes the same panel and map container handlers that
    ''' AddHandlerForCameraLayout attached, so the child controls stop calling into this instance.
    ''' It then disposes the bound view model and clears DataContext, which turns the
    ''' DataContext-guarded handlers into no-ops. The False path only sets the flag.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                If Me.CameraSearchVehicleWatchlist IsNot Nothing Then
                    RemoveHandler CameraSearchVehicleWatchlist.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                    RemoveHandler CameraSearchVehicleWatchlist.OnHandleUpdateBorderBrushColor, AddressOf UpdateborderThickness
                    RemoveHandler CameraSearchVehicleWatchlist.OnHandleStopParentScrollForCamera, AddressOf StopScrollCameraList
                    RemoveHandler CameraSearchVehicleWatchlist.OnHandleStopParentScrollForMapList, AddressOf StopScrollMapLocationList
                    If CameraSearchVehicleWatchlist._MapContainerControl IsNot Nothing Then
                        RemoveHandler CameraSearchVehicleWatchlist._MapContainerControl.OnHandlePreviewMouseWheel, AddressOf StopScrollMapContainer
                    End If
                End If
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(VehiclewatchlistViewModel) Then
                    DirectCast(Me.DataContext, VehiclewatchlistViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
                Me._ViewModel = Nothing
            End If
        End If
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' There is no finalizer here, but suppressing finalization keeps the standard pattern in
        ' place for derived types that might add one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
