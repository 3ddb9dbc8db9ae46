' Hosts a people-watchlist editing pane. On first load it builds its view model on a worker thread
' behind a wait overlay, then binds both itself and an embedded camera search control to that view
' model. Events from the embedded control set three scroll flags on the view model, and the outer
' scroll viewer's wheel handler reads them to decide whether to swallow the wheel and forward it
' to the map container, the camera list or the map list. Clicking the photo border opens a modal
' upload dialog, and its OK path copies the chosen detection's image and body boxes into the
' selected watchlist item. Dispose unhooks the embedded control's events and disposes the view
' model.
Imports System.ComponentModel
Imports System.Windows.Media.Imaging
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Implements IDisposable so that the owner can detach the handlers this control attaches to its
''' embedded camera search control and release the view model.
''' </summary>
Public Class PeopleWatchlistControl
    Implements IDisposable
    ''' <summary>
    ''' Created in InitializeScreen on a worker thread. It stays Nothing until that task finishes,
    ''' and Dispose clears it again.
    ''' </summary>
    Dim _ViewModel As PeoplewatchlistViewModel
    ''' <summary>
    ''' Supplied by the constructor and handed to the PeoplewatchlistViewModel constructor when the
    ''' screen initializes.
    ''' </summary>
    Dim _CameraPeoplewatchlist As CameraSearchViewModel
    ''' <summary>
    ''' Field initializers run during construction, so this is a snapshot of the application's
    ''' windows that are open at that moment.
    ''' </summary>
    Private _windows As IEnumerable(Of Window) = Application.Current.Windows.OfType(Of Window)()
    ''' <summary>
    ''' The first open WatchlistSetupWindow, or Nothing if none is open when this control is
    ''' created. It becomes the Owner of the upload dialog.
    ''' </summary>
    Private _watchlistSetup As WatchlistSetupWindow = DirectCast(_windows.Where(Function(w) TypeOf w Is WatchlistSetupWindow).FirstOrDefault(), WatchlistSetupWindow)
    ''' <summary>
    ''' Replaced with a new instance each time the upload dialog opens. OnSelectPhoto and
    ''' OnOkButtonClick read it while that dialog is showing.
    ''' </summary>
    Public Property UploadImageViewModel As NewRegistrationViewModel
    Public Sub New(cameraPeopleWatchlist As CameraSearchViewModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _CameraPeoplewatchlist = cameraPeopleWatchlist
    End Sub
    ''' <summary>
    ''' Caps the feature list so it fills the space between the first and third grid rows, minus a
    ''' 10-pixel margin. For example, an ActualHeight of 800 with row heights of 60 and 50 gives
    ''' 690, so MaxHeight becomes 680. It depends on ActualHeight values, so it is only meaningful
    ''' after layout has run.
    ''' </summary>
    Private Sub LayoutSizeChanged()
        Dim topRowHeight = GridCommon.RowDefinitions(0).ActualHeight
        Dim bottomRowHeight = GridCommon.RowDefinitions(2).ActualHeight
        Dim ScrollFeatureListHeight = Me.ActualHeight - topRowHeight - bottomRowHeight
        ScrollFeatureList.MaxHeight = ScrollFeatureListHeight - 10
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Initialization is queued at Loaded priority so that it runs after the current layout
        ' pass, when the row ActualHeight values read by LayoutSizeChanged are available.
        Me.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Loaded, New Action(Sub()
                                                                                              InitializeScreen()
                                                                                          End Sub))
        ' The handler detaches itself, so a later Loaded event (for example after the control is
        ' re-parented) does not build a second view model.
        RemoveHandler Loaded, AddressOf Window_Loaded
    End Sub
    ''' <summary>
    ''' Called from a dispatcher callback rather than from inside a task, so TaskScheduler.Current
    ''' resolves to the default thread-pool scheduler. The body therefore runs off the UI thread and
    ''' reaches UI elements only through Dispatcher.Invoke.
    ''' </summary>
    Private Sub InitializeScreen()

        Using source As CancellationTokenSource = New CancellationTokenSource
            Task _
                .Factory _
                .StartNew(Sub()
                              ' Dims and disables the body and shows the wait panel before the
                              ' view model is built, so the user cannot interact with a
                              ' half-initialized pane.
                              Dispatcher.Invoke(Sub()
                                                    gridBody.Opacity = 0.5
                                                    gridBody.IsEnabled = False
                                                    SpWaitLoadingBody.Visibility = Visibility.Visible
                                                    LayoutSizeChanged()
                                                End Sub)
                              ' The view model is constructed on the worker thread, which keeps
                              ' the UI responsive while it loads.
                              _ViewModel = New PeoplewatchlistViewModel(_CameraPeoplewatchlist)
                              ' Marshals back to the UI thread internally to bind the embedded
                              ' control and attach its events.
                              AddHandlerForCameraLayout()
                          End Sub, source.Token, TaskCreationOptions.None, TaskScheduler.Current) _
                .ContinueWith(Sub(t)
                                  ' The continuation runs whether or not the task faulted, so the
                                  ' overlay is always removed. A fault is only logged.
                                  If t.IsFaulted Then
                                      Logger.WriteException(t.Exception, "InitializeScreen")
                                  End If
                                  Dispatcher.Invoke(Sub()
                                                        gridBody.Opacity = 1
                                                        gridBody.IsEnabled = True
                                                        SpWaitLoadingBody.Visibility = Visibility.Collapsed
                                                        ' If construction threw, _ViewModel is still Nothing
                                                        ' and the DataContext is left unset. Every handler
                                                        ' that checks the DataContext then does nothing.
                                                        If _ViewModel IsNot Nothing Then
                                                            Me.DataContext = _ViewModel
                                                        End If
                                                    End Sub)
                              End Sub)
        End Using
    End Sub
    ''' <summary>
    ''' Runs on the UI thread through Dispatcher.Invoke because it is called from the worker task.
    ''' It binds the embedded control to the view model's camera sub-model and subscribes to the
    ''' events that feed the handlers below.
    ''' </summary>
    Private Sub AddHandlerForCameraLayout()
        Me.Dispatcher.Invoke(Sub()
                                 If _ViewModel IsNot Nothing Then
                                     CameraSearchPeopleWatchlist.DataContext = _ViewModel.CameraPeopleWatchlistModel
                                     ' The map item type is switched only when the map container
                                     ' is actually a MapContainer instance.
                                     If CameraSearchPeopleWatchlist._MapContainerControl IsNot Nothing AndAlso TypeOf CameraSearchPeopleWatchlist._MapContainerControl Is MapContainer Then
                                         CameraSearchPeopleWatchlist._MapContainerControl.ChangeMapItemType(Constants.MapItemTypes.PeopleWatchlistPane)
                                     End If
                                     AddHandler CameraSearchPeopleWatchlist._MapContainerControl.OnHandlePreviewMouseWheel, AddressOf StopScrollMapContainer
                                     ' Dispose detaches these handlers again, and it must be
                                     ' updated if any subscription is added or renamed here.
                                     AddHandler CameraSearchPeopleWatchlist.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                                     AddHandler CameraSearchPeopleWatchlist.OnHandleUpdateBorderBrushColor, AddressOf UpdateborderThickness
                                     AddHandler CameraSearchPeopleWatchlist.OnHandleStopParentScrollForCamera, AddressOf StopScrollCameraList
                                     AddHandler CameraSearchPeopleWatchlist.OnHandleStopParentScrollForMapList, AddressOf StopScrollMapLocationList
                                 End If
                             End Sub)
    End Sub
    ''' <summary>
    ''' Only the popup state matters: an open popup sets the camera border to Right, and a closed
    ''' one sets it to Both.
    ''' </summary>
    Private Sub UpdateborderThickness(IsOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
        If _ViewModel IsNot Nothing Then
            If IsOpenPopup Then
                _ViewModel.CameraPeopleWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Right
            Else
                _ViewModel.CameraPeopleWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Both
            End If
        End If
    End Sub

    ''' <summary>
    ''' The embedded control passes rect ByRef and reads back the area where it should place its
    ''' content. That area starts at the right edge of the camera control and spans the height of
    ''' gridBody.
    ''' </summary>
    Private Sub GetRenderPositionScreen(ByRef rect As Rect)
        Dim thisRect = Utilities.GetAbsolutePlacement(gridBody, True)
        Dim cameraRect = Utilities.GetAbsolutePlacement(CameraSearchPeopleWatchlist, False)
        Dim left = cameraRect.X + CameraSearchPeopleWatchlist.ActualWidth
        Dim width = thisRect.Width
        ' When gridBody spans the full primary-screen width, the width is shortened by the left
        ' offset so the rectangle does not run past the screen. For example, with a screen 1920
        ' wide and a camera control that is 300 wide at X 0, left is 300 and the width is 1620.
        ' Otherwise gridBody's full width is kept.
        If thisRect.Width = SystemParameters.PrimaryScreenWidth Then
            width = thisRect.Width - left
        End If
        rect = New Rect(left, thisRect.Y, width, thisRect.Height)
    End Sub
    ''' <summary>
    ''' This and the next two handlers record flags raised by the embedded control.
    ''' ScrollViewer_PreviewMouseWheel reads those flags to choose which inner area receives the
    ''' wheel.
    ''' </summary>
    Private Sub StopScrollMapContainer(stopParentScroll As Boolean)
        Try
            If Me.DataContext IsNot Nothing Then
                ' The type check is exact (Is GetType), so a subclass of PeoplewatchlistViewModel
                ' as the DataContext would not match. The other handlers in this class check the
                ' type the same way.
                If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                    DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollMapContainer = stopParentScroll
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub StopScrollCameraList(stopParentScroll As Boolean)
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollCameraList = stopParentScroll
            End If
        End If
    End Sub

    Private Sub StopScrollMapLocationList(stopParentScroll As Boolean)
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollMapList = stopParentScroll
            End If
        End If
    End Sub

    ''' <summary>
    ''' If any of the three flags is False, the outer scroll viewer is stopped and the wheel is
    ''' re-raised on each area whose flag is False. For example, with the map container flag True,
    ''' the camera list flag False and the map list flag True, only the camera list scrolls. If all
    ''' three flags are True, the outer viewer scrolls normally and an open camera server popup is
    ''' closed.
    ''' </summary>
    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(PeoplewatchlistViewModel) AndAlso CType(sender, ScrollViewer) IsNot Nothing Then
                If Not DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollMapContainer OrElse Not DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollCameraList OrElse Not DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollMapList Then
                    ' Marking the preview handled stops the outer ScrollViewer from scrolling as
                    ' well.
                    e.Handled = True
                    ' A fresh MouseWheelEventArgs is built because the original is already handled
                    ' and is a preview event. The copy carries the bubbling MouseWheelEvent, the
                    ' same delta, and this ScrollViewer as its source. Each target gets its own
                    ' copy, as the first one to scroll marks its args handled.
                    Dim eventArgCustom As Input.MouseWheelEventArgs = New Input.MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
                    eventArgCustom.RoutedEvent = UIElement.MouseWheelEvent
                    eventArgCustom.Source = sender
                    If Not DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollMapContainer Then
                        CameraSearchPeopleWatchlist._MapContainerControl.RaiseEvent(eventArgCustom)
                    End If
                    If Not DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollCameraList Then
                        ' The camera list's ScrollViewer sits inside its template, so it is found
                        ' by walking the visual tree. If none is found, nothing is raised.
                        Dim scrollviewerCamera As System.Windows.Controls.ScrollViewer = Utilities.FindVisualChild(Of System.Windows.Controls.ScrollViewer)(CameraSearchPeopleWatchlist.CameraSideList)
                        If scrollviewerCamera IsNot Nothing Then
                            scrollviewerCamera.RaiseEvent(New Input.MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {.RoutedEvent = UIElement.MouseWheelEvent, .Source = sender})
                        End If
                    End If
                    If Not DirectCast(Me.DataContext, PeoplewatchlistViewModel).StopParentScrollMapList Then
                        Dim scrollviewerMap As System.Windows.Controls.ScrollViewer = Utilities.FindVisualChild(Of System.Windows.Controls.ScrollViewer)(CameraSearchPeopleWatchlist.MapContainerList)
                        If scrollviewerMap IsNot Nothing Then
                            scrollviewerMap.RaiseEvent(New Input.MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {.RoutedEvent = UIElement.MouseWheelEvent, .Source = sender})
                        End If
                    End If
                Else
                    ' This branch is reached when all three flags are True.
                    If CameraSearchPeopleWatchlist.CameraServerPopup.IsOpen Then
                        CameraSearchPeopleWatchlist.CameraServerPopup.IsOpen = False
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates saving to the view model. Nothing happens before the view model is bound.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                DirectCast(Me.DataContext, PeoplewatchlistViewModel).SaveDataChanged()
            End If
        End If
    End Sub
    Private Sub AddNewButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing Then
                If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                    ' Passes Nothing, whereas the copy menu passes the clicked item to the same
                    ' method.
                    DirectCast(Me.DataContext, PeoplewatchlistViewModel).AddOrCopyWatchlistItem(Nothing)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub MnuDeleteWatchlistItem_Click(sender As Object, e As RoutedEventArgs)
        ' Marking the click handled stops it from bubbling to enclosing menu or list handlers.
        e.Handled = True
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                Dim clickedItem As MenuItem = CType(e.OriginalSource, MenuItem)
                If clickedItem IsNot Nothing Then
                    ' The menu item inherits the row's PeopleWatchlistItem as its DataContext,
                    ' which identifies the item to remove.
                    Dim watchlistItem As PeopleWatchlistItem = clickedItem.DataContext
                    If watchlistItem IsNot Nothing Then
                        DirectCast(Me.DataContext, PeoplewatchlistViewModel).RemovePeopleWachlistItem(watchlistItem)
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub MnuCopyWatchlistItem_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                Dim clickedItem As MenuItem = CType(e.OriginalSource, MenuItem)
                If clickedItem IsNot Nothing Then
                    ' The clicked row's item becomes the source of the copy.
                    Dim watchlistItem As PeopleWatchlistItem = clickedItem.DataContext
                    If watchlistItem IsNot Nothing Then
                        DirectCast(Me.DataContext, PeoplewatchlistViewModel).AddOrCopyWatchlistItem(watchlistItem)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub DeselectAllButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                ' Deselecting is skipped when no watchlist item is selected.
                Dim peopleItemSelected = DirectCast(Me.DataContext, PeoplewatchlistViewModel).PeopleItemSelected
                If peopleItemSelected IsNot Nothing Then
                    DirectCast(Me.DataContext, PeoplewatchlistViewModel).DeselectAllFeatureItem(peopleItemSelected, False)
                End If
            End If
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set at the end of Dispose(Boolean), so a repeated call returns without doing anything.
    ''' </summary>
    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                If CameraSearchPeopleWatchlist IsNot Nothing Then
                    ' Detaches the handlers attached in AddHandlerForCameraLayout, so later events
                    ' from the embedded control no longer reach this control.
                    RemoveHandler CameraSearchPeopleWatchlist.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                    RemoveHandler CameraSearchPeopleWatchlist.OnHandleUpdateBorderBrushColor, AddressOf UpdateborderThickness
                    RemoveHandler CameraSearchPeopleWatchlist.OnHandleStopParentScrollForCamera, AddressOf StopScrollCameraList
                    RemoveHandler CameraSearchPeopleWatchlist.OnHandleStopParentScrollForMapList, AddressOf StopScrollMapLocationList
                    If CameraSearchPeopleWatchlist._MapContainerControl IsNot Nothing Then
                        RemoveHandler CameraSearchPeopleWatchlist._MapContainerControl.OnHandlePreviewMouseWheel, AddressOf StopScrollMapContainer
                    End If
                End If
                ' The view model is disposed only when it is the current DataContext, meaning it
                ' was bound after a successful initialization.
                If Me.DataContext IsNot Nothing Then
                    If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                        DirectCast(Me.DataContext, PeoplewatchlistViewModel).Dispose()
                        Me.DataContext = Nothing
                    End If
                End If
                _ViewModel = Nothing
            End If
        End If
        _DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Opens the photo upload dialog for the selected watchlist item. If the item has a non-empty
    ''' MatchingListId, nothing opens. If any appearance attribute is already set, the user must
    ''' confirm overwriting it first. When no item is selected, the dialog opens without asking.
    ''' </summary>
    Private Sub Border_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                Dim viewModel As PeoplewatchlistViewModel = DirectCast(Me.DataContext, PeoplewatchlistViewModel)
                ' Defaults to True, so the dialog opens whenever no confirmation is needed.
                Dim isOverwriteAttributeConfirmation As Boolean = True
                If viewModel.PeopleItemSelected IsNot Nothing Then
                    Dim peopleItemSelected = viewModel.PeopleItemSelected
                    If Not String.IsNullOrEmpty(peopleItemSelected.MatchingListId) Then
                        Exit Sub
                    End If
                    If peopleItemSelected.Sunglasses IsNot Nothing _
                        OrElse peopleItemSelected.UpperColor IsNot Nothing _
                        OrElse peopleItemSelected.LowerColor IsNot Nothing _
                        OrElse peopleItemSelected.UpperGarment IsNot Nothing _
                        OrElse peopleItemSelected.LowerGarment IsNot Nothing _
                        OrElse peopleItemSelected.HairStyle IsNot Nothing _
                        OrElse peopleItemSelected.HairColor IsNot Nothing _
                        OrElse peopleItemSelected.Gender IsNot Nothing _
                        OrElse peopleItemSelected.FaceMask IsNot Nothing _
                        OrElse peopleItemSelected.Beard IsNot Nothing _
                        OrElse peopleItemSelected.Age IsNot Nothing Then
                        ' The message box result decides whether the dialog opens; declining
                        ' leaves the item unchanged.
                        isOverwriteAttributeConfirmation = Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.OverwriteAttributeConfirmation, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1)
                    End If
                End If
                If isOverwriteAttributeConfirmation Then
                    ' Each opening gets a fresh view model, so no state from an earlier upload
                    ' carries over.
                    UploadImageViewModel = New NewRegistrationViewModel(Constants.SystemTypeDetect.People)
                    UploadImageViewModel.SliderValue = 1
                    UploadImageViewModel.IsLoadingDefaultImage = True
                    Dim ImageSource = "pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/outline_image_white_48dp.png"
                    Dim BitmapImage As BitmapImage = New BitmapImage
                    BitmapImage.BeginInit()
                    BitmapImage.UriSource = New Uri(ImageSource)
                    BitmapImage.EndInit()
                    ' Freezing makes the placeholder bitmap immutable, so it can be used from
                    ' threads other than the one that created it.
                    BitmapImage.Freeze()
                    UploadImageViewModel.PreviewImage = BitmapImage
                    Dim dialog As UploadImageWindow = New UploadImageWindow With {
                                .ShowInTaskbar = False,
                                .Topmost = True,
                                .DataContext = UploadImageViewModel
                                }
                    ' Cancel and re-open-parent share one handler.
                    AddHandler dialog.OnHandleReOpenParentPopup, AddressOf OnCancelButtonClick
                    AddHandler dialog.OnSelectPhoto, AddressOf OnSelectPhoto
                    AddHandler dialog.OnCancelButtonClick, AddressOf OnCancelButtonClick
                    AddHandler dialog.OnOkButtonClick, AddressOf OnOkButtonClick
                    ' The owner is Nothing if no setup window was open when this control was
                    ' constructed.
                    dialog.Owner = Me._watchlistSetup
                    ' The main window ignores mouse input while the modal dialog is open.
                    ' ShowDialog blocks until the dialog closes, and its event handlers run during
                    ' that time; input is then re-enabled.
                    Application.Current.MainWindow.IsHitTestVisible = False
                    dialog.Focus()
                    dialog.Activate()
                    dialog.ShowDialog()
                    Application.Current.MainWindow.IsHitTestVisible = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs while the dialog is open. It asks the upload view model to track the chosen image file
    ''' on the dialog's canvas and rectangle, then subscribes to its similarity-change event.
    ''' </summary>
    Private Sub OnSelectPhoto(imageFile As String, imageCanvas As Controls.Canvas, imageRectangle As Shapes.Rectangle)
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                UploadImageViewModel.TrackingImage(imageFile, imageCanvas, imageRectangle)
                AddHandler UploadImageViewModel.OnPhotoSimilarityValueChanged, AddressOf PhotoSimilarityValueChange
            End If
        End If
    End Sub
    Private Sub PhotoSimilarityValueChange(value As Integer)

    End Sub
    Private Sub OnCancelButtonClick()

    End Sub
    ''' <summary>
    ''' Acts only when a detection was chosen in the dialog. The task applies that detection on the
    ''' UI thread, then sleeps one second on the worker. The wait panel therefore stays visible for
    ''' at least that second before the continuation hides it.
    ''' </summary>
    Private Sub OnOkButtonClick()
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                If UploadImageViewModel IsNot Nothing Then
                    If UploadImageViewModel.DetectItemSelected IsNot Nothing Then
                        Using source As CancellationTokenSource = New CancellationTokenSource
                            Task _
                        .Factory _
                        .StartNew(Sub()
                                      Dispatcher.Invoke(Sub()
                                                            SpWaitLoadingBody.Visibility = Visibility.Visible
                                                            OnSelectImage(UploadImageViewModel.DetectItemSelected)
                                                        End Sub)
                                      Thread.Sleep(1000)
                                  End Sub, source.Token, TaskCreationOptions.None, TaskScheduler.Current) _
                        .ContinueWith(Sub(t)
                                          Dispatcher.Invoke(Sub()
                                                                SpWaitLoadingBody.Visibility = Visibility.Collapsed
                                                            End Sub)
                                      End Sub)
                        End Using
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies a detected person to the selected watchlist item. It first clears the selected
    ''' item's attributes, then fills the relation thumbnail with the detection's image and its
    ''' upper-body and whole-body boxes, and finally replaces the item's image list with a single
    ''' entry for this detection.
    ''' </summary>
    Private Sub OnSelectImage(detectItem As BaseDetectItem)
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                Dim viewModel As PeoplewatchlistViewModel = DirectCast(Me.DataContext, PeoplewatchlistViewModel)
                If viewModel.PeopleItemSelected IsNot Nothing Then
                    ' IsEnableMatching is saved before and restored after the deselect call, so
                    ' clearing the attributes does not change the matching setting.
                    Dim isEnableMatching = viewModel.IsEnableMatching
                    viewModel.DeselectAllFeatureItem(viewModel.PeopleItemSelected, False)
                    viewModel.IsEnableMatching = isEnableMatching
                End If
                ' The relation thumbnail parameter is created on first use, with the People detect
                ' type.
                If viewModel.RelationThumbnailParam Is Nothing Then
                    viewModel.RelationThumbnailParam = New RelationThumbnailParam(Constants.SystemTypeDetect.People)
                End If
                If detectItem IsNot Nothing Then
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.RelationThumbnaiItem = detectItem.ItemImage
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Base64RelationThumbnaiItem = detectItem.Base64DetectItem
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1CoordinateX = detectItem.Upperbody1CoordinateX
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1CoordinateY = detectItem.Upperbody1CoordinateY
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1Height = detectItem.Upperbody1Height
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1Width = detectItem.Upperbody1Width
                    ' The detection's Item coordinates and size become the whole-body box, and the
                    ' Upperbody1 values become the upper-body box.
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1CoordinateX = detectItem.ItemCoordinateX
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1CoordinateY = detectItem.ItemCoordinateY
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1Width = detectItem.ItemWidth
                    viewModel.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1Height = detectItem.ItemHeight
                    viewModel.ImagePeopleThumbnail = viewModel.RelationThumbnailParam.RelationThumbnailItem1.RelationThumbnaiItem
                    ' Called after ImagePeopleThumbnail is set, and is given the same thumbnail
                    ' item that was just filled.
                    viewModel.SetAttributeThumbnailItem(viewModel.RelationThumbnailParam.RelationThumbnailItem1)
                    If viewModel.PeopleItemSelected IsNot Nothing Then
                        ' A new list replaces any earlier images, so the item ends up with only
                        ' this detection. The entry receives a newly generated GUID as its
                        ' ImageID.
                        viewModel.PeopleItemSelected.ImageIDList = New List(Of PeopleImageIdItem)
                        Dim imageIdItem As PeopleImageIdItem = New PeopleImageIdItem With {
                                    .ImageID = Guid.NewGuid.ToString,
                                    .Base64ThumbnailResponse = detectItem.Base64DetectItem,
                                    .PeopleCoordinateX = detectItem.ItemCoordinateX,
                                    .PeopleCoordinateY = detectItem.ItemCoordinateY,
                                    .PeopleHeight = detectItem.ItemHeight,
                                    .PeopleWidth = detectItem.ItemWidth,
                                    .UpperBodyCoordinateX = detectItem.Upperbody1CoordinateX,
                                    .UpperBodyCoordinateY = detectItem.Upperbody1CoordinateY,
                                    .UpperBodyHeight = detectItem.Upperbody1Height,
                                    .UpperBodyWidth = detectItem.Upperbody1Width
                                }
                        viewModel.PeopleItemSelected.ImageIDList.Add(imageIdItem)
                        viewModel.PeopleItemSelected.Base64ItemPeoplewatchlist = detectItem.Base64DetectItem
                    End If
                End If
                ' Closes the upload context menu once the image has been applied.
                If CtxUploadImg.IsOpen Then
                    CtxUploadImg.IsOpen = False
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Any change of list selection closes the upload context menu, so it never stays open over a
    ''' different item.
    ''' </summary>
    Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If CtxUploadImg.IsOpen Then
            CtxUploadImg.IsOpen = False
        End If
    End Sub
    Private Sub MnuClearImage_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Me.DataContext IsNot Nothing Then
            If Me.DataContext.[GetType]() Is GetType(PeoplewatchlistViewModel) Then
                Dim clickedItem As MenuItem = CType(e.OriginalSource, MenuItem)
                If clickedItem IsNot Nothing Then
                    ' Clears the view model's people thumbnail. It runs only when the click came
                    ' from a menu item.
                    DirectCast(Me.DataContext, PeoplewatchlistViewModel).ClearImagePeopleThumbnail()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reuses the border handler. That handler never reads its event args, so passing Nothing is
    ''' harmless.
    ''' </summary>
    Private Sub PhotoPeopleWatchlist_Click(sender As Object, e As RoutedEventArgs)
        Border_PreviewMouseLeftButtonUp(sender, Nothing)
    End Sub
End Class
