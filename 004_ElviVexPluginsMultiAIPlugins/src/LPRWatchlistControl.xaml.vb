' Hosts a watchlist editing screen around a camera search panel that it receives from its creator
' and shares with its view model. On first load it dims the body, builds an LPRWatchlistViewModel
' on a task, loads matches, groups and feature items, and wires events between the view model and
' the camera search control, then restores the body and binds the DataContexts. UI changes in that
' task go through Dispatcher.Invoke because the task body can run off the UI thread. Mouse-wheel
' handling reads three stop-scroll flags on the view model to decide whether the outer scroll
' viewer scrolls or forwards the wheel to a child list. Dispose unhooks the wired handlers and
' disposes the view model.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class LPRWatchlistControl
    Implements IDisposable

    ''' <summary>
    ''' Created inside the load task and later used as the DataContext; stays Nothing if loading
    ''' fails before construction, and is set back to Nothing by Dispose.
    ''' </summary>
    Dim _ViewModel As LPRWatchlistViewModel
    ''' <summary>
    ''' The camera search model passed to the constructor; handed to the view model at creation and
    ''' also returned through GetCameraSearchViewModel.
    ''' </summary>
    Dim _CameraLPRWatchlist As CameraSearchViewModel
    Public Sub New(cameraSearchModel As CameraSearchViewModel)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _CameraLPRWatchlist = cameraSearchModel
    End Sub
    ''' <summary>
    ''' The handler removes itself, so the screen is initialized at most once even if the control is
    ''' unloaded and loaded again.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Queuing at Loaded priority lets the current load and layout pass finish before
        ' InitializeScreen starts its work.
        Dispatcher.BeginInvoke(
            Threading.DispatcherPriority.Loaded, New Action(
            Sub()
                InitializeScreen()
            End Sub))
        RemoveHandler Me.Loaded, AddressOf Me.Window_Loaded
    End Sub
    Private Sub InitializeScreen()
        Dim CancellationTokenSource = New CancellationTokenSource()

        ' StartNew on TaskScheduler.Current; the continuation below runs whether the body succeeds
        ' or throws, so the loading overlay is always removed.
        Dim taskLoadData =
            Task.Factory.StartNew(Sub()
                                      Me.Dispatcher.Invoke(Sub()
                                                               ' The body is half-transparent and disabled, with
                                                               ' the wait indicator visible, until the continuation
                                                               ' reverses all three settings.
                                                               gridBody.Opacity = 0.5
                                                               gridBody.IsEnabled = False
                                                               SpWaitLoadingBody.Visibility = Windows.Visibility.Visible
                                                           End Sub)

                                      ' The view model is built with the shared camera search
                                      ' model, and its two events are hooked before any loading
                                      ' call so that callbacks raised during loading reach this
                                      ' control.
                                      _ViewModel = New LPRWatchlistViewModel(_CameraLPRWatchlist)
                                      AddHandler _ViewModel.OnHandleGetCameraSearchViewModel, AddressOf GetCameraSearchViewModel
                                      AddHandler _ViewModel.OnHandleUpdateCameraSearchDataContext, AddressOf AddHandlerForCameraLayout
                                      ' Loads server matches, then groups, then feature items, in
                                      ' that order; then hooks the camera layout, which is
                                      ' marshalled to the UI thread by AddHandlerForCameraLayout.
                                      _ViewModel.GetLPRMatchingFromServer()
                                      _ViewModel.GetGroups()
                                      _ViewModel.AddHandleFeatureItem()
                                      Me.AddHandlerForCameraLayout()
                                  End Sub, CancellationTokenSource.Token, TaskCreationOptions.None, TaskScheduler.Current).ContinueWith(Sub(t)
                                                                                                                                            ' A fault is only logged; the UI is still re-enabled
                                                                                                                                            ' below.
                                                                                                                                            If t.IsFaulted Then
                                                                                                                                                Logger.WriteException(t.Exception, "InitializeScreen")
                                                                                                                                            End If
                                                                                                                                            Me.Dispatcher.Invoke(Sub()
                                                                                                                                                                     gridBody.Opacity = 1
                                                                                                                                                                     gridBody.IsEnabled = True
                                                                                                                                                                     SpWaitLoadingBody.Visibility = Windows.Visibility.Collapsed
                                                                                                                                                                     ' When the view model was never created, the
                                                                                                                                                                     ' DataContext stays unset, and every handler that
                                                                                                                                                                     ' checks for an LPRWatchlistViewModel DataContext
                                                                                                                                                                     ' then returns early.
                                                                                                                                                                     If _ViewModel IsNot Nothing Then
                                                                                                                                                                         Me.DataContext = _ViewModel
                                                                                                                                                                         CameraSearchLPRWatchlist.DataContext = _ViewModel.CameraLPRWatchlistModel
                                                                                                                                                                     End If
                                                                                                                                                                 End Sub)


                                                                                                                                        End Sub)

    End Sub
    ''' <summary>
    ''' Answers the view model's request through the ByRef parameter, giving it the camera search
    ''' model this control was built with.
    ''' </summary>
    Private Sub GetCameraSearchViewModel(ByRef cameraSearchModel As CameraSearchViewModel)
        cameraSearchModel = _CameraLPRWatchlist
    End Sub
    ''' <summary>
    ''' Points the camera search panel at the view model's camera model and subscribes to its
    ''' layout, border and scroll events; it does nothing until _ViewModel exists.
    ''' </summary>
    Private Sub AddHandlerForCameraLayout()
        Dispatcher.Invoke(Sub()
                              If _ViewModel IsNot Nothing Then
                                  CameraSearchLPRWatchlist.DataContext = _ViewModel.CameraLPRWatchlistModel
                                  ' The map item type is switched only when the map container is
                                  ' an actual MapContainer.
                                  If CameraSearchLPRWatchlist._MapContainerControl IsNot Nothing AndAlso TypeOf CameraSearchLPRWatchlist._MapContainerControl Is MapContainer Then
                                      CameraSearchLPRWatchlist._MapContainerControl.ChangeMapItemType(Constants.MapItemTypes.VehicleWatchlistPane)
                                  End If
                                  AddHandler CameraSearchLPRWatchlist._MapContainerControl.OnHandlePreviewMouseWheel, AddressOf StopScrollMapContainer
                                  AddHandler CameraSearchLPRWatchlist.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                                  AddHandler CameraSearchLPRWatchlist.OnHandleUpdateBorderBrushColor, AddressOf UpdateborderThickness
                                  AddHandler CameraSearchLPRWatchlist.OnHandleStopParentScrollForCamera, AddressOf StopScrollCameraList
                                  AddHandler CameraSearchLPRWatchlist.OnHandleStopParentScrollForMapList, AddressOf StopScrollMapLocationList

                              End If
                          End Sub)
    End Sub
    ''' <summary>
    ''' An open filter popup shows only the right border on the camera panel; a closed one shows
    ''' both. The filterControl argument is not read.
    ''' </summary>
    Private Sub UpdateborderThickness(IsOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
        If _ViewModel IsNot Nothing Then
            If IsOpenPopup Then
                _ViewModel.CameraLPRWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Right
            Else
                _ViewModel.CameraLPRWatchlistModel.CameraBorderthickness = Constants.FilterBorderThicknessStyle.Both
            End If
        End If

    End Sub
    ''' <summary>
    ''' Computes a rectangle that starts at the right edge of the camera search panel, with
    ''' gridBody's top and height, and is clipped to the main window's screen. Example: panel X 100,
    ''' width 300 gives beginX 400; gridBody width 1800 on a 1920-wide screen gives 2200 &gt; 1920,
    ''' so width becomes 1520.
    ''' </summary>
    Private Sub GetRenderPositionScreen(ByRef rect As Rect)
        Dim rect1 = Utilities.GetAbsolutePlacement(gridBody, True)
        Dim rect2 = Utilities.GetAbsolutePlacement(CameraSearchLPRWatchlist, False)
        Dim beginX As Double = rect2.X + CameraSearchLPRWatchlist.ActualWidth
        Dim width As Double = rect1.Width
        Dim screen = ASM300VideoPlayer.GetScreenFrom(Application.Current.MainWindow)
        If screen.Bounds.Width < beginX + width Then
            width = screen.Bounds.Width - beginX
        End If

        rect = New Rect(beginX, rect1.Y, width, rect1.Height)
    End Sub
    ''' <summary>
    ''' Stores whether the map container wants the parent to stop scrolling; the wheel handler reads
    ''' this flag. The exact-type check skips any other DataContext, including subclasses.
    ''' </summary>
    Private Sub StopScrollMapContainer(stopParentScroll As Boolean)
        Try
            If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
            CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollMapContainer = stopParentScroll
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub
    ''' <summary>
    ''' Same pattern as StopScrollMapContainer, for the camera list flag.
    ''' </summary>
    Private Sub StopScrollCameraList(stopParentScroll As Boolean)
        If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
        CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollCameraList = stopParentScroll
    End Sub
    ''' <summary>
    ''' Same pattern again, for the map location list flag.
    ''' </summary>
    Private Sub StopScrollMapLocationList(stopParentScroll As Boolean)
        If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
        CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollMapList = stopParentScroll
    End Sub
    ''' <summary>
    ''' Routes the wheel: when any of the three stop-scroll flags is False, the outer scroll viewer
    ''' is blocked and the wheel goes to each child whose flag is False; when all three are True,
    ''' the outer viewer scrolls normally and the camera server popup is closed.
    ''' </summary>
    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
        Try
            If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
            Dim scrollCameraLayout = CType(sender, ScrollViewer)
            If scrollCameraLayout Is Nothing Then Exit Sub

            If CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollMapContainer = False OrElse CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollCameraList = False OrElse CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollMapList = False Then
                ' Marking the event handled keeps the outer ScrollViewer from scrolling while a
                ' child is meant to receive the wheel.
                e.Handled = True
                Dim eventForChild As MouseWheelEventArgs
                ' A fresh event with the same device, timestamp and delta is raised on the child,
                ' since the original is already handled; its Source is the outer viewer.
                eventForChild = New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
                eventForChild.RoutedEvent = MouseWheelEvent
                eventForChild.Source = sender

                If CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollMapContainer = False Then
                    CameraSearchLPRWatchlist._MapContainerControl.RaiseEvent(eventForChild)

                End If

                If CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollCameraList = False Then
                    ' The camera list scrolls through the first ScrollViewer found inside
                    ' CameraSideList; if none is found the wheel is dropped for that list.
                    Dim itemSearchDataGridheaderScrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(CameraSearchLPRWatchlist.CameraSideList)
                    If itemSearchDataGridheaderScrollViewer IsNot Nothing Then
                        itemSearchDataGridheaderScrollViewer.RaiseEvent(New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {.RoutedEvent = MouseWheelEvent, .Source = sender})
                    End If
                End If
                If CType(Me.DataContext, LPRWatchlistViewModel).StopParentScrollMapList = False Then
                    ' The map location list is treated the same way, through the first
                    ' ScrollViewer inside MapContainerList.
                    Dim scrollMapList = Utilities.FindVisualChild(Of ScrollViewer)(CameraSearchLPRWatchlist.MapContainerList)
                    If scrollMapList IsNot Nothing Then
                        scrollMapList.RaiseEvent(New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {.RoutedEvent = MouseWheelEvent, .Source = sender})
                    End If
                End If


            Else
                ' Reached only when all three flags are True.
                If CameraSearchLPRWatchlist.CameraServerPopup.IsOpen Then
                    CameraSearchLPRWatchlist.CameraServerPopup.IsOpen = False
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub
    ''' <summary>
    ''' Persists pending edits through the view model; ignored until the view model is bound.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
        CType(Me.DataContext, LPRWatchlistViewModel).SaveDataChanged()
    End Sub
    ''' <summary>
    ''' Discards pending edits through the view model.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
        CType(Me.DataContext, LPRWatchlistViewModel).CancelDataChanged()
    End Sub

    ''' <summary>
    ''' Passing Nothing to AddOrCopyWatchListItem adds a new item, while MnuCopyGroupRuleItem_Click
    ''' passes an existing item to copy.
    ''' </summary>
    Private Sub AddNewButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
            CType(Me.DataContext, LPRWatchlistViewModel).AddOrCopyWatchListItem(Nothing)

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' The clicked menu item's DataContext is the row's LPRWatchListItem, which is removed through
    ''' the view model; a missing item or context makes it a no-op.
    ''' </summary>
    Private Sub MnuDeleteGroupRuleItem_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
        Dim mnuItem = CType(e.OriginalSource, MenuItem)
        If mnuItem Is Nothing Then Return
        Dim selectedItem = CType(mnuItem.DataContext, LPRWatchListItem)
        If selectedItem Is Nothing Then Return
        CType(Me.DataContext, LPRWatchlistViewModel).RemoveLPRWachlistItem(selectedItem)

    End Sub
    ''' <summary>
    ''' Copies the row under the context menu by passing it to AddOrCopyWatchListItem.
    ''' </summary>
    Private Sub MnuCopyGroupRuleItem_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
        Dim mnuItem = CType(e.OriginalSource, MenuItem)
        If mnuItem Is Nothing Then Return
        Dim selectedItem = CType(mnuItem.DataContext, LPRWatchListItem)
        If selectedItem Is Nothing Then Return
        CType(Me.DataContext, LPRWatchlistViewModel).AddOrCopyWatchListItem(selectedItem)
    End Sub

    ''' <summary>
    ''' Returns False after showing the unsaved-changes message when the bound view model reports
    ''' changes; returns True otherwise, including when no view model is bound.
    ''' </summary>
    Public Function AlreadyChangeData() As Boolean
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(LPRWatchlistViewModel) AndAlso CType(Me.DataContext, LPRWatchlistViewModel).IsChangedData Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.LPRWatchlistUnsavedChanges, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clears every feature selection of the selected watchlist item; does nothing when no item is
    ''' selected.
    ''' </summary>
    Private Sub ClearAllButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext Is Nothing OrElse Me.DataContext.GetType IsNot GetType(LPRWatchlistViewModel) Then Return
        Dim selectedItem = CType(Me.DataContext, LPRWatchlistViewModel).LPRWatchListItemSelected
        If selectedItem Is Nothing Then Return
        CType(Me.DataContext, LPRWatchlistViewModel).DeselectAllFeatureItem(selectedItem, False)
    End Sub

    ''' <summary>
    ''' Overlays the license plate list on gridBody, offset 10 from the top, built on the view
    ''' model's group model, and sets the watchlist panel flag to False.
    ''' </summary>
    Private Sub btnLicensePlateList_Click(sender As Object, e As RoutedEventArgs)
        Dim LicensePlateListPopup = New LicensePlateListControl(CType(Me.DataContext, LPRWatchlistViewModel).GroupViewModel)
        LicensePlateListPopup.Margin = New Thickness(0, 10, 0, 0)
        gridBody.Children.Add(LicensePlateListPopup)
        _ViewModel.IsLPRWatchlistPanel = False
    End Sub

    ''' <summary>
    ''' Runs before the pressed key is applied, so only leading whitespace already typed is removed.
    ''' Example: "  ABC" becomes "ABC" on the next key press.
    ''' </summary>
    Private Sub WatchlistName_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim tbox = CType(sender, TextBox)
        Dim s = tbox.Text
        If tbox IsNot Nothing AndAlso Not String.IsNullOrEmpty(s) Then tbox.Text = s.TrimStart()
    End Sub
#Region "Release resources"
    ''' <summary>
    ''' Set after the first Dispose call, so later calls skip the cleanup.
    ''' </summary>
    Private _DisposedValue As Boolean

    ''' <summary>
    ''' Undoes the subscriptions made in AddHandlerForCameraLayout and InitializeScreen, then
    ''' disposes and releases the view model; managed cleanup runs only when disposing is True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                If CameraSearchLPRWatchlist IsNot Nothing Then
                    RemoveHandler CameraSearchLPRWatchlist.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
                    RemoveHandler CameraSearchLPRWatchlist.OnHandleUpdateBorderBrushColor, AddressOf UpdateborderThickness
                    RemoveHandler CameraSearchLPRWatchlist.OnHandleStopParentScrollForCamera, AddressOf StopScrollCameraList
                    RemoveHandler CameraSearchLPRWatchlist.OnHandleStopParentScrollForMapList, AddressOf StopScrollMapLocationList
                    If CameraSearchLPRWatchlist._MapContainerControl IsNot Nothing Then
                        RemoveHandler CameraSearchLPRWatchlist._MapContainerControl.OnHandlePreviewMouseWheel, AddressOf StopScrollMapContainer
                    End If

                End If
                If _ViewModel IsNot Nothing Then
                    RemoveHandler _ViewModel.OnHandleGetCameraSearchViewModel, AddressOf GetCameraSearchViewModel
                    RemoveHandler _ViewModel.OnHandleUpdateCameraSearchDataContext, AddressOf AddHandlerForCameraLayout
                    _ViewModel.Dispose()
                    _ViewModel = Nothing
                End If

            End If

        End If
        _DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since Dispose has
        ' already run the cleanup.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
