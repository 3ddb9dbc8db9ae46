' Drives a popup for picking cameras, optionally alongside a map panel, bound to a
' CameraSearchViewModel held in DataContext. The constructor puts one map control into the
' MapContainer grid: the host's workspace map when the video player's shared workspace is set,
' otherwise a MapContainer kept in _MapContainerControl. Opening the popup asks the host for a
' layout rectangle through a ByRef event, sizes and places the popup from it, then resets the map
' button's look through RefreshCamera. Expanding the map panel subscribes to the view model's
' map-selection and icon-size events, and collapsing, reopening or disposing unsubscribes them, so
' these steps must stay paired. Checks made on the map are pushed into both the map and the tree
' state of the view model.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports ElviVex.Plugins.MultiAIPlugins.CameraThumbnail
Partial Public Class CameraSearchControl : Inherits UserControl : Implements IDisposable
    ''' <summary>
    ''' Size of the rectangle last supplied by the host through OnHandleRenderPositionLayout;
    ''' CalculateWidthPopup reads it, so it is 0 until the popup has been opened once.
    ''' </summary>
    Private _RenderSizeWidth As Double = 0
    Private _RenderSizeHeight As Double = 0
    Public _MapContainerControl As MapContainer = Nothing
    Public Event OnHandleUpdateBorderBrushColor(IsOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
    ''' <summary>
    ''' Raised ByRef: handlers fill in the rectangle the popup is laid out against; with no handler
    ''' it stays an empty Rect.
    ''' </summary>
    Public Event OnHandleRenderPositionLayout(ByRef rect As Rect)
    ''' <summary>
    ''' True asks the parent to stop scrolling and False lets it scroll; the camera and map lists
    ''' raise True when the mouse leaves and False while it moves over them.
    ''' </summary>
    Public Event OnHandleStopParentScrollForCamera(stopParentScroll As Boolean)
    Public Event OnHandleStopParentScrollForMapList(stopParentScroll As Boolean)
    ''' <summary>
    ''' Raised each time the popup opens; both constructor branches route it to RefreshCameraLayout.
    ''' </summary>
    Public Event RefreshCamera()

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ' In Genetec (its page sets the workspace first) the host's map takes the map grid.
        If GenetecVideoPlayer._Workspace IsNot Nothing Then
            Dim genetecMap As New GenetecMapContainer()
            genetecMap.Initialize(GenetecVideoPlayer._Workspace)
            AddHandler genetecMap.OnHandleCameraItemChecked, AddressOf HandleCameraItemChecked
            MapContainer.Children.Add(genetecMap)
            AddHandler RefreshCamera, AddressOf RefreshCameraLayout
            ' Returning here leaves _MapContainerControl as Nothing, so MapItemSelectionChanged
            ' returns at its guard and no second map is added to the grid.
            Return
        End If
        ' The initial all-checked state is taken from the view model when one is already set and
        ' its value is present; otherwise it starts as False.
        If CType(DataContext, CameraSearchViewModel) IsNot Nothing Then
            If CType(DataContext, CameraSearchViewModel).IsCheckedAll.HasValue Then
                _MapContainerControl = New MapContainer(CType(DataContext, CameraSearchViewModel).IsCheckedAll)
            Else
                _MapContainerControl = New MapContainer(New Boolean?(False))
            End If
        Else
            _MapContainerControl = New MapContainer(New Boolean?(False))
        End If
        AddHandler _MapContainerControl.OnHandleCameraItemChecked, AddressOf HandleCameraItemChecked
        MapContainer.Children.Add(_MapContainerControl)
        AddHandler RefreshCamera, AddressOf RefreshCameraLayout
    End Sub
    Public Sub AddPreferenceHandler()
        ' Seeds the flag from the stored preference, inverted, before listening for changes; each
        ' call adds another handler, so pair it with RemovePreferenceHandler.
        CType(DataContext, CameraSearchViewModel).IsMultiServerLiveAlarm = Not Utilities.GetShowMultiServerLiveAlarm()
        AddHandler PreferenceViewModel.GetInstance.OnGetMultiServerAlarmStatus, AddressOf GetMultiServerAlarmStatus
    End Sub
    Public Sub RemovePreferenceHandler()
        RemoveHandler PreferenceViewModel.GetInstance.OnGetMultiServerAlarmStatus, AddressOf GetMultiServerAlarmStatus
    End Sub
    Private Sub GetMultiServerAlarmStatus(multiServerEnable As Boolean)
        ' The view model flag is the inverse of the setting: an enabled multi-server alarm gives
        ' IsMultiServerLiveAlarm False.
        CType(DataContext, CameraSearchViewModel).IsMultiServerLiveAlarm = Not multiServerEnable
    End Sub
    Private Sub CameraPopupButton_Click(sender As Object, e As RoutedEventArgs)
        ' Opening always starts with the map panel collapsed: the map handlers are dropped and
        ' CalculateWidthPopup sets column 1 to zero width, which is why it can run before
        ' DrawingRectangleBorder has supplied a size.
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(CameraSearchViewModel) Then
            CType(DataContext, CameraSearchViewModel).IsExpandMapContainer = False
            RemoveHandler CType(DataContext, CameraSearchViewModel).OnHandleSelectedMapItem, AddressOf MapItemSelectionChanged
            RemoveHandler CType(DataContext, CameraSearchViewModel).OnHandleCameraSizeChanged, AddressOf CameraSizeSelectionChanged
            CalculateWidthPopup()
        End If
        ' Placement must come before SetHeightForAvailableCamera, which reads the popup height set
        ' here.
        DrawingRectangleBorder()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.CameraSearch)
        CameraServerPopup.IsOpen = True
        btnOpenMap.Focus()
        SetHeightForAvailableCamera()
        RaiseEvent RefreshCamera()
    End Sub
    Private Sub SetHeightForAvailableCamera()
        Dim heightOfPopup = CameraServerPopup.Height
        Dim heightOfSearchBox = GridCamera.RowDefinitions(0).ActualHeight
        Dim heightOfSearchIcon = GridCamera.RowDefinitions(1).ActualHeight
        Dim heightOfSplit = GridCamera.RowDefinitions(2).ActualHeight
        Dim heightOfSlider = GridCamera.RowDefinitions(3).ActualHeight
        ' The list area is what is left of the popup after the four top rows and a 15 unit
        ' allowance; e.g. popup 591 with rows 40, 30, 10 and 20 leaves 476, and with an unmeasured
        ' title row (taken as 50) the camera list gets 476 - 50 - 5 = 421. A result of zero or
        ' less leaves both heights as they were.
        Dim heightOfAvailableCamera = heightOfPopup - heightOfSearchBox - heightOfSearchIcon - heightOfSplit - heightOfSlider - 15
        If heightOfAvailableCamera > 0 Then
            BorderCameraAvailable.Height = heightOfAvailableCamera
            Dim titleItemHeight = GridCameraInfo.RowDefinitions(0).ActualHeight
            If titleItemHeight = 0 Then
                titleItemHeight = 50
            End If
            CameraSideList.Height = BorderCameraAvailable.Height - titleItemHeight - 5
        End If
    End Sub
    Private Sub DrawingRectangleBorder()
        Dim rect As Rect
        RaiseEvent OnHandleRenderPositionLayout(rect)
        _RenderSizeWidth = rect.Width
        _RenderSizeHeight = rect.Height

        ' A full layout pass is forced first so the absolute placement read below reflects current
        ' sizes.
        BorderCameraLayoutParent.InvalidateMeasure()
        BorderCameraLayoutParent.InvalidateArrange()
        BorderCameraLayoutParent.InvalidateVisual()
        BorderCameraLayoutParent.UpdateLayout()

        Dim rec = Utilities.GetAbsolutePlacement(BorderCameraLayoutParent, True)
        Dim dpi = VisualTreeHelper.GetDpi(BorderCameraLayoutParent)

        Dim displayMagnification = 1.0
        Plugin.PluginSDK.GetDisplayMagnification(displayMagnification)

        ' Host coordinates are divided by the DPI scale for the popup offsets; e.g. rect.Y 150 at
        ' scale 1.5 gives VerticalOffset 100, and rec.Left 300 with width 40 gives
        ' HorizontalOffset 300 / 1.5 + 40 - 2 = 238, just right of the border.
        CameraServerPopup.VerticalOffset = rect.Y / dpi.DpiScaleY
        CameraServerPopup.HorizontalOffset = rec.Left / dpi.DpiScaleX + rec.Width - 2
        Dim correction = 2
        ' The gap between the border's top and the popup's top, plus 2, becomes BorderCommon's top
        ' margin so it lines up with the button border; popup height is the host height over
        ' display magnification minus 9, e.g. 600 at 1.0 gives 591.
        Dim topOffset = Math.Abs(rec.Top / dpi.DpiScaleY - CameraServerPopup.VerticalOffset) + correction
        CameraServerPopup.Height = rect.Height / displayMagnification - 9
        BorderCommon.Margin = New Thickness(0, topOffset / displayMagnification, 0, 0)
        BorderCommon.Height = rec.Height / displayMagnification - correction * 2
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        CameraServerPopup.IsOpen = False
        BtnIconCameraServer.Focus()

    End Sub

    Private Sub CloseMapContainerButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(CameraSearchViewModel) Then
            CType(DataContext, CameraSearchViewModel).IsExpandMapContainer = False
            RemoveHandler CType(DataContext, CameraSearchViewModel).OnHandleSelectedMapItem, AddressOf MapItemSelectionChanged
            RemoveHandler CType(DataContext, CameraSearchViewModel).OnHandleCameraSizeChanged, AddressOf CameraSizeSelectionChanged
            CalculateWidthPopup()
            RefreshCameraLayout()
        End If
    End Sub
    Private Sub OpenMapLocation_Click(sender As Object, e As RoutedEventArgs)
        Try
            If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(CameraSearchViewModel) Then
                ' Already expanded: returning here keeps the map handlers from being subscribed a
                ' second time.
                If CType(DataContext, CameraSearchViewModel).IsExpandMapContainer Then Return

                ' With no map locations there is nothing to show, so a message appears instead and
                ' the panel stays collapsed.
                If CType(DataContext, CameraSearchViewModel).MaplocationItemList Is Nothing OrElse CType(DataContext, CameraSearchViewModel).MaplocationItemList.Count = 0 Then
                    Dim message = My.Resources.ViewMapPermissionMessage
                    ' The resource text holds a literal "&#10;" entity, which is turned into a
                    ' real line break here.
                    If message.Contains("&#10;") Then
                        message = message.Replace("&#10;", Environment.NewLine)
                    End If
                    Utilities.ShowMessageBox(New MessageBoxUI(message, String.Empty, Constants.MessageLayoutType.OKLayout), False, True)
                    Return
                End If
                ' Handlers are attached before GetMapItemSelected runs, so a selection it reports
                ' can reach MapItemSelectionChanged; CloseMapContainerButton_Click,
                ' CameraPopupButton_Click and Dispose remove them.
                AddHandler CType(DataContext, CameraSearchViewModel).OnHandleSelectedMapItem, AddressOf MapItemSelectionChanged
                AddHandler CType(DataContext, CameraSearchViewModel).OnHandleCameraSizeChanged, AddressOf CameraSizeSelectionChanged
                CType(DataContext, CameraSearchViewModel).IsExpandMapContainer = True
                CType(DataContext, CameraSearchViewModel).GetMapItemSelected()

                ' The darker background and the wider right margin mark the expanded state;
                ' RefreshCameraLayout restores #373737 and a margin of 5.
                borderOpenMap.Background = DirectCast(New BrushConverter().ConvertFrom("#292929"), Brush)
                btnOpenMap.Background = DirectCast(New BrushConverter().ConvertFrom("#292929"), Brush)

                BorderCameraAvailable.Margin = New Thickness(5, 0, 15, 0)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try

    End Sub
    ''' <summary>
    ''' Resets the map button to its collapsed look; runs on every popup open through RefreshCamera
    ''' and when the map panel is closed.
    ''' </summary>
    Private Sub RefreshCameraLayout()
        borderOpenMap.Background = DirectCast(New BrushConverter().ConvertFrom("#373737"), Brush)
        btnOpenMap.Background = DirectCast(New BrushConverter().ConvertFrom("#373737"), Brush)
        BorderCameraAvailable.Margin = New Thickness(5, 0, 5, 0)
    End Sub
    Private Sub MapItemSelectionChanged(mapItem As MapItemViewModel)
        Try
            ' Does nothing without loaded map locations, or when the host workspace map was used
            ' and _MapContainerControl is Nothing.
            If AIPluginViewModel.MapLocations Is Nothing OrElse AIPluginViewModel.MapLocations.Count < 1 OrElse _MapContainerControl Is Nothing Then Return
            ' Matches the selected item to a location by MapID; an unknown ID leaves the map
            ' unchanged.
            Dim maplocation = AIPluginViewModel.MapLocations.FirstOrDefault(Function(b) b.MapID = mapItem.MapItemID)
            If maplocation IsNot Nothing Then
                CalculateWidthPopup()
                CType(DataContext, CameraSearchViewModel).MapName = maplocation.MapName
                ' The camera filter and icon size are set before Map is assigned, and then the map
                ' image is reset to its default.
                _MapContainerControl.FilterCameras = mapItem.CameraItems
                _MapContainerControl.SetItemSizeIconCamera(CType(DataContext, CameraSearchViewModel).ItemCameraSize)
                _MapContainerControl.Map = maplocation
                _MapContainerControl.SetDefaultOriginalImage()

            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try

    End Sub
    Private Sub CalculateWidthPopup()
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(CameraSearchViewModel) Then
            Dim displayMagnification = 1.0
            Plugin.PluginSDK.GetDisplayMagnification(displayMagnification)
            If Not CType(DataContext, CameraSearchViewModel).IsExpandMapContainer Then
                GridMainCommon.ColumnDefinitions(1).Width = New GridLength(0)
                Return
            End If
            ' The map column takes the smaller of the host rectangle's width and height, divided
            ' by display magnification; e.g. 800 by 600 at 1.25 gives 600 / 1.25 = 480.
            Dim width = _RenderSizeWidth
            If width > _RenderSizeHeight Then width = _RenderSizeHeight
            GridMainCommon.ColumnDefinitions(1).Width = New GridLength(width / displayMagnification)
        End If
    End Sub
    Private Sub CameraPopup_KeyDown(sender As Object, e As KeyEventArgs)
        ' Escape closes the popup and gives focus back to BtnIconCameraServer, as the close button
        ' does.
        If e.Key = Key.Escape Then
            CameraServerPopup.IsOpen = False
            BtnIconCameraServer.Focus()
        End If

    End Sub

    Private Sub CameraPopup_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.CameraSearch)

    End Sub
    Private Sub CameraInfoList_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        RaiseEvent OnHandleStopParentScrollForCamera(True)
    End Sub
    Private Sub CameraInfoList_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        RaiseEvent OnHandleStopParentScrollForCamera(False)
    End Sub
    Private Sub MapLocationList_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        RaiseEvent OnHandleStopParentScrollForMapList(False)
    End Sub
    Private Sub MapLocationList_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        RaiseEvent OnHandleStopParentScrollForMapList(True)
    End Sub
    Private Sub HandleCameraItemChecked(cameraId As String, status As Boolean)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(CameraSearchViewModel) Then
            ' A check made on the map is applied to both the map state and the camera tree so the
            ' two views agree.
            CType(DataContext, CameraSearchViewModel).HandleCameraChangeStatusInMap(cameraId, status)
            CType(DataContext, CameraSearchViewModel).HandleCameraChangeStatusInCameraTree(cameraId, status)
        End If
    End Sub
    Private Sub CameraSizeSelectionChanged(value As Integer)
        If DataContext IsNot Nothing Then
            ' Reached through OnHandleCameraSizeChanged, which is subscribed only while the map
            ' panel is expanded; the icons are resized and redrawn at once.
            _MapContainerControl.SetItemSizeIconCamera(value)
            _MapContainerControl.RedrawMapItems()
        End If
    End Sub
    ''' <summary>
    ''' Both handlers mark the event handled so it stops routing to ancestor elements, keeping these
    ''' clicks and wheel turns from reaching the parent.
    ''' </summary>
    Private Sub OnDisableShowMapLayer(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub
    Private Sub OnDisableScrollableMouseWheel(sender As Object, e As MouseWheelEventArgs)
        e.Handled = True
    End Sub
    Private _DisposedValue As Boolean

    ''' <summary>
    ''' Releases the map control after detaching its check handler, then disposes the view model,
    ''' drops its map handlers and clears DataContext; _DisposedValue makes later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                If _MapContainerControl IsNot Nothing Then
                    RemoveHandler _MapContainerControl.OnHandleCameraItemChecked, AddressOf HandleCameraItemChecked
                    _MapContainerControl.Dispose()
                    _MapContainerControl = Nothing
                End If
                If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(CameraSearchViewModel) Then
                    CType(DataContext, CameraSearchViewModel).Dispose()
                    RemoveHandler CType(DataContext, CameraSearchViewModel).OnHandleSelectedMapItem, AddressOf MapItemSelectionChanged
                    RemoveHandler CType(DataContext, CameraSearchViewModel).OnHandleCameraSizeChanged, AddressOf CameraSizeSelectionChanged
                    DataContext = Nothing
                End If
            End If

        End If
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
