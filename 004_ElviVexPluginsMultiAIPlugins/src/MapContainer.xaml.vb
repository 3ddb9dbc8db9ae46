' Shows a facility map image in WPF with camera icons, view-range wedges, captions and location
' pointers drawn over it on a canvas, and lets the user zoom, pan and select cameras. Setting Map
' decodes the background bitmap and then requests a redraw. Each redraw unregisters the canvas
' element names, clears the canvas and rebuilds it from the map's facility items, and MapItemType
' decides what gets drawn. Selection state is the IsChecked flag of FilterCameras entries, matched
' to map items by camera id and item id; clicks and drag boxes change it, raise
' OnHandleCameraItemChecked and redraw. Zoom and pan act on the scale and translate transforms
' that the constructor attaches to the viewbox.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Drawing.Imaging
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Reflection
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.IO
Imports ElviVex.Plugins.MultiAIPlugins.Constants

Public Class MapContainer
    Implements IDisposable
    ''' <summary>
    ''' Raised with the camera id and its new IsChecked value each time a click or a drag box
    ''' changes a FilterCameras entry.
    ''' </summary>
    Public Event OnHandleCameraItemChecked(ByVal cameraId As String, ByVal status As Boolean)
    ''' <summary>
    ''' Backing field for Map, read by the drawing, sizing and hit-test code; most of it exits early
    ''' or clears when it is Nothing.
    ''' </summary>
    Dim _Map As AIMapInfo
    Dim _ItemMouseOverBrush As Brush = Brushes.OrangeRed
    Dim _ItemBackgroundBrush As Brush = Brushes.White
    Dim _ItemBorderBrush As Brush = Brushes.Black
    Dim _CaptionBackgroundBrush As Brush = Brushes.White
    Dim _CameraRangeBrush As Brush = Brushes.OrangeRed
    Dim _IsSelectAllCamera As Boolean
    ''' <summary>
    ''' In PlaybackPane only pointer markers are drawn, for filtered cameras, and left drag pans. In
    ''' CamSelectPane and PeopleWatchlistPane icons, ranges and captions are drawn and left drag
    ''' selects. VehicleWatchlistPane draws icons without drag selection.
    ''' </summary>
    Public MapItemType As MapItemTypes = MapItemTypes.CamSelectPane
    ''' <summary>
    ''' Used as the suffix of the icon resource name and to pick both the icon scale and the caption
    ''' font scale.
    ''' </summary>
    Dim _ItemSizeIcon As MapItemSizeCategory = MapItemSizeCategory.Large
    Dim _ConverterBrush As New BrushConverter()

    ''' <summary>
    ''' Hex colour strings turned into brushes through _ConverterBrush for checked cameras: this one
    ''' for the icon background, the next for the caption background.
    ''' </summary>
    Const BackgroundCameraSelected As String = "#5855FF"
    Const BackgroundCaption As String = "#333333"
    ''' <summary>
    ''' DoWork marshals all canvas work back to the UI thread, so the worker mainly serves through
    ''' IsBusy, which keeps a second redraw from starting while one runs.
    ''' </summary>
    Private WithEvents _BackgroundWorkerRedrawMapItems As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Cameras that may be drawn or selected; each entry's IsChecked is the selection state. When
    ''' Nothing, no map item matches and every camera is drawn unchecked.
    ''' </summary>
    Public Property FilterCameras As List(Of MapCameraItem)
    ''' <summary>
    ''' Size of the decoded background bitmap, set by LoadMapBackgroundImage; its larger side sets
    ''' the icon size in GetIconFromFile.
    ''' </summary>
    Public Property ImageSize As New Size
    ''' <summary>
    ''' Gap between an icon's bottom edge and its caption, as a fraction of icon height; hover sets
    ''' 0.22 and leave may reset 0.2. Captions pick up a change only on the next redraw.
    ''' </summary>
    Public Property StartPointY As Double = 0.2
    ''' <summary>
    ''' Shared by all instances, so the last GetIconFromFile call in any MapContainer overwrites it.
    ''' </summary>
    Public Shared Property Delta As Double = 0
    Public Property Map() As AIMapInfo
        Get
            Return _Map
        End Get
        Set(ByVal value As AIMapInfo)
            _Map = value
            ' The image is loaded before the redraw is requested so that ImageSize is current when
            ' icon sizes are computed from it.
            LoadMapBackgroundImage()
            RedrawMapItems()
        End Set
    End Property

#Region "Constructor/Destructor"
    Sub New(ByVal isSelectAllCamera As Boolean?)
        InitializeComponent()
        Me.Background = DirectCast((New System.Windows.Media.BrushConverter()).ConvertFrom("#333"), System.Windows.Media.Brush)
        Me.ClipToBounds = True

        ' A Nothing argument leaves the flag at its default False.
        If isSelectAllCamera IsNot Nothing AndAlso isSelectAllCamera.HasValue Then
            _IsSelectAllCamera = isSelectAllCamera
        End If

        ' Scale comes first, then translate, so the translation is in screen units.
        ' GetScaleTransform and GetTranslateTransform cast RenderTransform to TransformGroup and
        ' take the first transform of each type, so replacing this group makes them throw.
        Dim trMap As New TransformGroup()
        Dim scale As New ScaleTransform()
        Dim translate As New TranslateTransform()
        trMap.Children.Add(scale)
        trMap.Children.Add(translate)
        viewbox.RenderTransform = trMap
        ' A (0,0) origin is what the zoom arithmetic in MapContainer_MouseWheel assumes, since it
        ' treats the translation as the offset of the top-left corner.
        viewbox.RenderTransformOrigin = New Point(0, 0)
        _BackgroundWorkerRedrawMapItems = New System.ComponentModel.BackgroundWorker()
        ' Lets the CancellationPending check in DoWork take effect if CancelAsync is called.
        _BackgroundWorkerRedrawMapItems.WorkerSupportsCancellation = True

    End Sub

#End Region


    Public Sub SetItemSizeIconCamera(itemSize As String)
        ' CInt parses the string and the integer becomes the enum value, so "2" selects member 2.
        ' Non-numeric text throws InvalidCastException. No redraw follows, so the new size shows
        ' on the next one.
        _ItemSizeIcon = CInt(itemSize)
    End Sub

    Public Sub ChangeMapItemType(mapItemType As MapItemTypes)
        ' Only switches the mode; items already drawn stay as they are until the next redraw.
        Me.MapItemType = mapItemType
    End Sub
    Public Sub RedrawMapItems()
        Try
            ' A request made while a redraw is running is dropped, not queued, because
            ' RunWorkerAsync would throw on a busy worker. A change made mid-redraw may therefore
            ' not appear until the next call.
            If Not _BackgroundWorkerRedrawMapItems.IsBusy Then
                _BackgroundWorkerRedrawMapItems.RunWorkerAsync()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a pool thread, but both blocks go through Dispatcher.Invoke, which waits for the UI
    ''' thread to run them. The canvas is therefore only touched on the UI thread.
    ''' </summary>
    Private Sub _BackgroundWorkerRedrawMapItems_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _BackgroundWorkerRedrawMapItems.DoWork
        Try
            Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
            If worker.CancellationPending Then
                e.Cancel = True
            Else
                Me.Dispatcher.Invoke(Sub()
                                         bdProcessingIcon.Visibility = Visibility.Visible
                                     End Sub)
                Me.Dispatcher.Invoke(Sub()
                                         ' Names are unregistered before the canvas is cleared
                                         ' because RegisterName throws on a name already in the
                                         ' scope. The FindName guards in DrawCameraRange and
                                         ' DrawItemLocation would also find stale entries and skip
                                         ' drawing.
                                         For Each frm As FrameworkElement In MapCanvas.Children.OfType(Of FrameworkElement)()
                                             Try
                                                 Dim obj As FrameworkElement = CType(MapCanvas.FindName(frm.Name), FrameworkElement)
                                                 ' UnregisterName throws for a name that is not
                                                 ' registered, so only names that still resolve are
                                                 ' removed.
                                                 If Not String.IsNullOrEmpty(frm.Name) AndAlso obj IsNot Nothing Then
                                                     MapCanvas.UnregisterName(frm.Name)
                                                 End If
                                             Catch ex As Exception
                                                 Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
                                             End Try
                                         Next
                                         MapCanvas.Children.Clear()
                                         DrawMapItems()
                                     End Sub)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Sub _BackgroundWorkerRedrawMapItems_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles _BackgroundWorkerRedrawMapItems.ProgressChanged
    End Sub

    Private Sub _BackgroundWorkerRedrawMapItems_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _BackgroundWorkerRedrawMapItems.RunWorkerCompleted
        ' Raised after DoWork returns, including the cancelled path and after caught exceptions,
        ' so the processing indicator is always hidden again.
        Me.Dispatcher.Invoke(Sub()
                                 bdProcessingIcon.Visibility = Visibility.Collapsed
                             End Sub)
    End Sub
#Region "Drawing Map"
    ''' <summary>
    ''' With no map or no MapData the image source is cleared and ImageSize keeps its old value.
    ''' Otherwise the System.Drawing MapImage is encoded to PNG in memory and decoded into a WPF
    ''' BitmapImage.
    ''' </summary>
    Private Sub LoadMapBackgroundImage()
        Try
            Dim msMapData As MemoryStream = New MemoryStream()
            If _Map Is Nothing OrElse _Map.MapData Is Nothing Then
                imgMap.Source = Nothing
            Else
                _Map.MapImage.Save(msMapData, ImageFormat.Png)

                Dim backgroundImage As BitmapImage = New BitmapImage()
                Using msMapData
                    msMapData.Position = 0
                    backgroundImage.BeginInit()
                    backgroundImage.CreateOptions = BitmapCreateOptions.PreservePixelFormat
                    ' OnLoad makes EndInit read the whole stream at once, which is why the stream
                    ' can be disposed at End Using while the bitmap stays usable.
                    backgroundImage.CacheOption = BitmapCacheOption.OnLoad
                    backgroundImage.UriSource = Nothing
                    backgroundImage.StreamSource = msMapData
                    backgroundImage.EndInit()
                    ' BitmapImage Width and Height are in device-independent units, so they equal
                    ' the pixel size only for a 96 DPI image.
                    ImageSize = New Size With {.Height = backgroundImage.Height, .Width = backgroundImage.Width}
                End Using
                ' Freezing makes the bitmap immutable, which lets it be used from threads other
                ' than the one that created it.
                backgroundImage.Freeze()
                imgMap.Source = backgroundImage
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try


    End Sub
    ''' <summary>
    ''' For each facility item the centre point is computed, then drawing follows MapItemType.
    ''' PlaybackPane draws a pointer for each item whose LinkId text equals a FilterCameras
    ''' CameraId. The icon panes draw range, caption and icon, for camera items only. Any exception
    ''' not caught inside the loop ends the drawing for the rest of this redraw.
    ''' </summary>
    Private Sub DrawMapItems()
        Try
            If _Map Is Nothing OrElse _Map.FacilityMapItems Is Nothing Then
                Exit Sub
            End If
            Dim index As Integer = 0
            For Each facilityMapItem As FacilityMapItemInfo In _Map.FacilityMapItems
                Dim startPoint As Point = GetItemStartPoint(facilityMapItem)
                Select Case MapItemType
                    Case MapItemTypes.PlaybackPane
                        ' Matches on CameraId alone, whereas GetCameraItemMap also requires a
                        ' matching ItemID.
                        If FilterCameras IsNot Nothing AndAlso FilterCameras.Count > 0 AndAlso FilterCameras.FirstOrDefault(Function(c) c.CameraId.Equals(facilityMapItem.LinkId.ToString())) IsNot Nothing Then
                            DrawItemLocation(facilityMapItem, startPoint)
                        End If
                    Case MapItemTypes.PeopleWatchlistPane, MapItemTypes.CamSelectPane, MapItemTypes.VehicleWatchlistPane
                        Dim elementDraw As UIElement = Nothing
                        Dim itemSize As New Size
                        Select Case facilityMapItem.LinkType
                            Case FacilityMapItemTypes.Camera
                                elementDraw = GetMapCamera(facilityMapItem, startPoint, itemSize)
                                ' The range path is added to the canvas before the caption and the
                                ' icon, so the icon ends up above both in z-order.
                                DrawCameraRange(facilityMapItem, startPoint, itemSize, index)
                            Case Else
                        End Select
                        If elementDraw Is Nothing Then
                            ' Continue For also skips index += 1, so index counts only the items
                            ' that reach the end of the loop body.
                            Continue For
                        End If
                        Try
                            Dim NameElement As String = CType(elementDraw, FrameworkElement).Name
                            ' Name is empty when GetUIElementName cannot build one, and
                            ' RegisterName rejects an empty name.
                            If NameElement.Length > 0 Then
                                ' The element is registered under its Name, so a redraw can
                                ' unregister it. RegisterName throws on a duplicate, and here
                                ' that only gets logged.
                                MapCanvas.RegisterName(NameElement, elementDraw)
                            End If
                        Catch ex As Exception
                            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
                        End Try
                        DrawCaption(facilityMapItem, startPoint, itemSize, index)
                        ' Centres the icon on its point: a 60x40 icon at (400,300) gets left 370
                        ' and top 280.
                        Canvas.SetLeft(elementDraw, startPoint.X - itemSize.Width / 2)
                        Canvas.SetTop(elementDraw, startPoint.Y - itemSize.Height / 2)
                        MapCanvas.Children.Add(elementDraw)
                End Select
                index += 1
            Next
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a wedge in local coordinates: apex at (0,0), a line to (L, L/3), a counterclockwise
    ''' arc with radii L and L/1.55 to (L, -L/3), then back to the apex. For Length 90 the arc runs
    ''' from (90,30) to (90,-30) with radii 90 and about 58.06. Before rotation it opens towards +X.
    ''' </summary>
    Private Sub DrawCameraRange(facilityMapItem As FacilityMapItemInfo, startPoint As Point, itemSize As Size, Optional mapIndex As Integer = 0)
        Try
            Dim pFigure = New PathFigure() With {
                .StartPoint = New Point(0, 0)
            }
            pFigure.Segments.Add(New LineSegment(New Point(facilityMapItem.Length, facilityMapItem.Length / 3), True))
            pFigure.Segments.Add(New ArcSegment(New Point(facilityMapItem.Length, (-1) * facilityMapItem.Length / 3), New Size(facilityMapItem.Length, facilityMapItem.Length / 1.55), 0.0, False, SweepDirection.Counterclockwise, True))
            pFigure.Segments.Add(New LineSegment(New Point(0, 0), True))
            Dim pPath = New PathGeometry()
            pPath.Figures.Add(pFigure)
            ' Named Range_<ItemId>, so two facility items sharing an ItemId get one wedge per
            ' redraw.
            If MapCanvas.FindName(GetUIElementName(facilityMapItem, False, True, False)) Is Nothing Then
                Dim path = New Shapes.Path() With {
                    .Data = pPath,
                    .Stroke = _CameraRangeBrush,
                    .StrokeThickness = 2,
                    .Opacity = 0.75,
                    .Name = GetUIElementName(facilityMapItem, False, True, False)
                }
                ' With no centre given, the rotation turns about the apex at (0,0). In WPF's
                ' y-down space positive angles turn clockwise, so Direction 0 points right and 90
                ' points down.
                path.RenderTransform = New RotateTransform(facilityMapItem.Direction)
                MapCanvas.RegisterName(path.Name, path)
                ' Places the apex at the icon's bottom-right corner, since the icon is centred on
                ' startPoint.
                Canvas.SetLeft(path, startPoint.X + itemSize.Width / 2)
                Canvas.SetTop(path, startPoint.Y + itemSize.Height / 2)
                MapCanvas.Children.Add(path)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Button items get no caption. The caption text is the item name, its colours follow the
    ''' camera's checked state and its font size follows the map size. Margin and border scale with
    ''' icon height: a 40-high icon gives margin 2 and border 4.
    ''' </summary>
    Private Sub DrawCaption(facilityMapItem As FacilityMapItemInfo, startPoint As Point, itemSize As Size, Optional mapIndex As Integer = 0)
        Try
            Select Case facilityMapItem.LinkType
                Case FacilityMapItemTypes.Button
                    Exit Sub
            End Select
            Dim txtblCaption As New TextBlock With {
                       .Text = facilityMapItem.Name,
                       .Margin = New Thickness(0.05 * itemSize.Height),
                       .Background = SetBackgroundForCaption(facilityMapItem),
                       .Foreground = SetForegroundForCaption(facilityMapItem),
                       .FontSize = SetFontSizeForCaption
                       }
            Dim bdCaption As New Border With {
               .BorderThickness = New Thickness(0.1 * itemSize.Height),
               .Background = _CaptionBackgroundBrush,
               .Opacity = 1,
               .Child = txtblCaption,
               .Name = GetUIElementName(facilityMapItem, True, False, False)
               }
            ' The caption is registered under its Name.
            MapCanvas.RegisterName(bdCaption.Name, bdCaption)
            ' Left-aligned with the icon and placed below it: point Y 300, icon height 40 and
            ' StartPointY 0.2 give top 300 + 20 + 8 = 328.
            Canvas.SetLeft(bdCaption, startPoint.X - itemSize.Width / 2)
            Canvas.SetTop(bdCaption, startPoint.Y + itemSize.Height / 2 + StartPointY * itemSize.Height)
            MapCanvas.Children.Add(bdCaption)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Function SetFontSizeForCaption()
        ' Scales with the larger of the map's Width and Height over 640: a 1280 map gives 20 for
        ' Large, 16 for Normal and 12 for Small. Large keeps the initial value, and so does any
        ' other category.
        Dim mapWidth = IIf(_Map.Width > _Map.Height, _Map.Width, _Map.Height)
        Dim fontSizeCaption As Double = (mapWidth * 10) / 640
        Select Case _ItemSizeIcon
            Case MapItemSizeCategory.Small
                fontSizeCaption = (mapWidth * 6) / 640
            Case MapItemSizeCategory.Normal
                fontSizeCaption = (mapWidth * 8) / 640
            Case MapItemSizeCategory.Large
        End Select
        Return fontSizeCaption
    End Function

    ''' <summary>
    ''' A checked camera gets a MediumBlue border; unchecked cameras, cameras not found in
    ''' FilterCameras and other link types keep _ItemBorderBrush.
    ''' </summary>
    Private Function SetBorderBrushCamera(facilityMapItem As FacilityMapItemInfo) As Brush
        Dim borderBrush As Brush = _ItemBorderBrush
        Select Case facilityMapItem.LinkType
            Case FacilityMapItemTypes.Camera
                Dim cameraItem As MapCameraItem = GetCameraItemMap(facilityMapItem.LinkId.ToString(), facilityMapItem.ItemId)
                If cameraItem IsNot Nothing AndAlso cameraItem.IsChecked Then
                    borderBrush = Brushes.MediumBlue
                End If
            Case Else
        End Select

        Return borderBrush
    End Function


    ''' <summary>
    ''' The checked-caption background applies only to camera items found in FilterCameras with
    ''' IsChecked set.
    ''' </summary>
    Private Function SetBackgroundForCaption(facilityMapItem As FacilityMapItemInfo) As Brush
        Dim backgroundBrush As Brush = _ItemBackgroundBrush
        Select Case facilityMapItem.LinkType
            Case FacilityMapItemTypes.Camera
                Dim cameraItem As MapCameraItem = GetCameraItemMap(facilityMapItem.LinkId.ToString(), facilityMapItem.ItemId)
                If cameraItem IsNot Nothing AndAlso cameraItem.IsChecked Then
                    backgroundBrush = _ConverterBrush.ConvertFromString(BackgroundCaption)
                End If
            Case Else
        End Select

        Return backgroundBrush
    End Function
    Private Function SetForegroundForCaption(facilityMapItem As FacilityMapItemInfo) As Brush
        ' White text is paired with the checked caption background; everything else gets black.
        Dim ForegroundBrush = Brushes.Black
        Select Case facilityMapItem.LinkType
            Case FacilityMapItemTypes.Camera
                Dim cameraItem As MapCameraItem = GetCameraItemMap(facilityMapItem.LinkId.ToString(), facilityMapItem.ItemId)
                If cameraItem IsNot Nothing AndAlso cameraItem.IsChecked Then
                    ForegroundBrush = Brushes.White
                End If
            Case Else
        End Select

        Return ForegroundBrush
    End Function


    Private Function GetMapCamera(facilityMapItem As FacilityMapItemInfo, startPoint As Point, ByRef itemSize As Size) As UIElement
        ' Passes itemSize ByRef straight through, so the caller receives the icon size that
        ' GetBaseMapItem sets.
        Return GetBaseMapItem(facilityMapItem, startPoint, itemSize)

    End Function

    ''' <summary>
    ''' Wraps the rotated icon in a Border named after the camera, with the facility item in Tag;
    ''' hover, leave, click and visibility handlers read it back from there. BorderThickness comes
    ''' from itemSize as passed in, before itemSize is overwritten on return.
    ''' </summary>
    Private Function GetBaseMapItem(facilityMapItem As FacilityMapItemInfo, startPoint As Point, ByRef itemSize As Size) As UIElement

        Dim iconItem As Image = GetIconCamera(facilityMapItem)
        Dim newItemBorder As New Border With {
                .BorderBrush = SetBorderBrushCamera(facilityMapItem),
                .BorderThickness = New Thickness(0.05 * itemSize.Height),
                .Background = _ItemBackgroundBrush,
                .Opacity = 1,
                .Name = GetUIElementName(facilityMapItem, False, False, False),
                 .Tag = facilityMapItem
                }
        ' The height loses the border thickness and the width is set to 1.5 times the height:
        ' height 69.33 with thickness 0 gives width 104. If GetIconFromFile returned Nothing, this
        ' line throws and DrawMapItems' outer catch ends the redraw.
        iconItem.Height = iconItem.Height - newItemBorder.BorderThickness.Left
        iconItem.Width = 1.5 * iconItem.Height
        newItemBorder.Child = iconItem

        Select Case facilityMapItem.LinkType
            Case FacilityMapItemTypes.Camera
                Dim cameraItem As MapCameraItem = GetCameraItemMap(facilityMapItem.LinkId.ToString(), facilityMapItem.ItemId)
                If cameraItem IsNot Nothing AndAlso cameraItem.IsChecked Then
                    newItemBorder.Background = _ConverterBrush.ConvertFromString(BackgroundCameraSelected)
                End If
            Case Else
        End Select

        ' These handlers are attached to every icon border; Dispose removes them from the borders
        ' still on the canvas.
        AddHandler newItemBorder.MouseEnter, AddressOf ItemBorder_MouseEnter
        AddHandler newItemBorder.MouseLeave, AddressOf ItemBorder_MouseLeave
        AddHandler newItemBorder.MouseLeftButtonDown, AddressOf ItemBorder_MouseLeftButtonDown
        AddHandler newItemBorder.IsVisibleChanged, AddressOf ItemBorder_VisibleChanged

        ' The size returned is the icon's alone, without border or margin, and callers use it to
        ' centre and offset the caption and range.
        itemSize = New Size(iconItem.Width, iconItem.Height)
        Return newItemBorder

    End Function

    ''' <summary>
    ''' Caption, range and location elements are named Caption_, Range_ or Location_ plus the
    ''' ItemId. Icon borders get the LinkType name plus the LinkId for cameras, so LinkId 17 gives
    ''' Camera_17. Other link types get an empty name. ItemBorder_MouseLeave splits on '_' and reads
    ''' part 1 as the camera id.
    ''' </summary>
    Private Function GetUIElementName(mapItem As FacilityMapItemInfo, isCaption As Boolean, isRange As Boolean, isLocation As Boolean) As String
        Dim elementName As String
        Dim strItemType As String = String.Empty
        Dim strLinkID = String.Empty
        If isCaption Then
            strItemType = "Caption"
            strLinkID = mapItem.ItemId.ToString
        ElseIf isRange Then
            strItemType = "Range"
            strLinkID = mapItem.ItemId.ToString
        ElseIf isLocation Then
            strItemType = "Location"
            strLinkID = mapItem.ItemId.ToString
        Else
            strItemType = mapItem.LinkType.ToString()
            If mapItem.LinkType = FacilityMapItemTypes.Camera Then
                strLinkID = mapItem.LinkId.ToString()
            End If
        End If
        If strItemType.Length > 0 AndAlso strLinkID.Length > 0 Then
            elementName = String.Format("{0}_{1}", strItemType, strLinkID)
        Else
            elementName = String.Empty
        End If
        Return elementName
    End Function
#Region "Draw Camera"
    ''' <summary>
    ''' Only camera items get an icon name; other types ask GetIconFromFile for a resource with an
    ''' empty name prefix. The rotation centre is taken from the icon's size at this point, before
    ''' GetBaseMapItem changes it.
    ''' </summary>
    Private Function GetIconCamera(mapItem As FacilityMapItemInfo)
        Dim iconName As String = String.Empty
        Dim iconCamera As Image = Nothing
        Select Case mapItem.LinkType
            Case FacilityMapItemTypes.Camera
                iconName = "Map_Camera"
        End Select
        iconCamera = GetIconFromFile(iconName)
        If mapItem.LinkType = FacilityMapItemTypes.Camera Then
            iconCamera.RenderTransform = New RotateTransform(mapItem.Direction, iconCamera.Width / 2, iconCamera.Height / 2)
        End If
        Return iconCamera
    End Function
    Private Function GetItemStartPoint(facilityMapItem As FacilityMapItemInfo) As Point
        ' Percent fields are fractions of the MapImage pixel size, and CInt rounds to the nearest
        ' integer, with halves going to even: X_Percent 0.25 on a 1600-wide image gives X 400.
        Return New Point(CInt(facilityMapItem.X_Percent * _Map.MapImage.Width), CInt(facilityMapItem.Y_Percent * _Map.MapImage.Height))
    End Function
    ''' <summary>
    ''' Draws a pointer image for one item, once per Location_&lt;ItemId&gt; name per redraw. It is
    ''' sized from the map: 75/640 of Width and 75/480 of Height, so a 1280x960 map gives 150x150.
    ''' </summary>
    Private Sub DrawItemLocation(mapItem As FacilityMapItemInfo, startPoint As Point)
        Try
            If MapCanvas.FindName(GetUIElementName(mapItem, False, False, True)) Is Nothing Then
                Dim assemblyName As String = "pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/map_pointer.png"
                Dim bmImage As BitmapImage = New BitmapImage(New Uri(assemblyName))
                Dim iconCamera As New Image With {
                    .Source = bmImage,
                    .Width = (Map.Width * 75) / 640,
                    .Height = (Map.Height * 75) / 480,
                    .Margin = New Thickness(2),
                    .Name = GetUIElementName(mapItem, False, False, True),
                    .Stretch = Stretch.Uniform
                    }
                MapCanvas.RegisterName(iconCamera.Name, iconCamera)
                ' Centres the pointer, then shifts it by the sum of both margins (4): point X 400
                ' and width 150 give left 400 - 75 - 4 = 321.
                Canvas.SetLeft(iconCamera, startPoint.X - iconCamera.Width / 2 - (iconCamera.Margin.Left + iconCamera.Margin.Right))
                Canvas.SetTop(iconCamera, startPoint.Y - iconCamera.Height / 2 - (iconCamera.Margin.Top + iconCamera.Margin.Bottom))
                MapCanvas.Children.Add(iconCamera)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub
#End Region

    Private Function GetIconFromFile(iconName As String) As Image
        Dim newImage As Image
        Try
            ' The resource name joins the icon name and the size category's enum name, for example
            ' Map_Camera_Large.png under Resources/Map.
            Dim sIcon As String = String.Format("pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/Map/{0}_{1}.png", iconName, _ItemSizeIcon.ToString())
            Dim bmImage As BitmapImage = New BitmapImage(New Uri(sIcon))
            Dim iconHeight As Double = 0
            Dim iconWidth As Double = 0

            ' Delta is the larger side of ImageSize, so icons scale with the background image
            ' rather than with the control.
            If ImageSize.Height > ImageSize.Width Then
                Delta = ImageSize.Height
            Else
                Delta = ImageSize.Width
            End If

            ' The base value is 2.5%, 4.5% or 6.5% of Delta, and the smaller value is that divided
            ' by 1.5. Delta 1600 at Large gives 104 and about 69.33. Any other category leaves
            ' both at 0.
            Select Case _ItemSizeIcon
                Case MapItemSizeCategory.Small
                    iconHeight = Delta * 0.025
                    iconWidth = (Delta * 0.025 / 1.5)
                Case MapItemSizeCategory.Normal
                    iconHeight = Delta * 0.045
                    iconWidth = (Delta * 0.045 / 1.5)
                Case MapItemSizeCategory.Large
                    iconHeight = Delta * 0.065
                    iconWidth = (Delta * 0.065 / 1.5)
                Case Else
            End Select
            ' Width receives the larger value and Height the smaller, so the example above gives a
            ' 104 x 69.33 image with a margin of about 6.93.
            newImage = New Image With {
                  .Source = bmImage,
                  .Width = iconHeight,
                  .Height = iconWidth,
                  .Margin = New Thickness(0.1 * iconWidth)
                  }
        Catch ex As Exception
            ' Any failure here, such as a resource that cannot be loaded, is logged and Nothing is
            ' returned to the caller.
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            newImage = Nothing
        End Try

        Return newImage
    End Function
#End Region

#Region "Map Events"
    ''' <summary>
    ''' Raised with False while the pointer moves over the map in PlaybackPane and
    ''' PeopleWatchlistPane, and with True when it leaves in the two watchlist panes.
    ''' </summary>
    Public Event OnHandlePreviewMouseWheel(ByVal isStopSroll As Boolean)
    Private Sub imgMap_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles imgMap.SizeChanged
        ' Item positions depend on the image, so a size change triggers a fresh redraw.
        RedrawMapItems()
    End Sub

#Region "Scroll, Zoom, Click, Double Click"
    ''' <summary>
    ''' _RelativePoint is the last wheel position over the viewbox, _Start the pan press point in
    ''' control coordinates, and _Origin the translation at that press.
    ''' </summary>
    Private _RelativePoint As Point
    Private _Start As Point
    Private _Origin As Point

    ''' <summary>
    ''' Each notch changes the scale by a fixed 0.02, whatever the size of e.Delta. The point under
    ''' the pointer stays put: at relative X 100, scale 1 and translate 0, the screen X is 100. With
    ''' the new scale 1.02 the translate becomes -2, and 100*1.02 - 2 is still 100.
    ''' </summary>
    Private Sub MapContainer_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.MouseWheel
        Dim scaleTransform As ScaleTransform = GetScaleTransform(viewbox)
        Dim translateTransform As TranslateTransform = GetTranslateTransform(viewbox)
        Dim zoomAmounts As Double = If(e.Delta > 0, 0.02, (-0.02))
        ' Scale after the step as a whole percentage: 1.02 becomes 102. The two guards below
        ' refuse a step past the 12.5% and 800% limits.
        Dim zoomValue As Decimal = Math.Round((scaleTransform.ScaleX + zoomAmounts) * 100, MidpointRounding.AwayFromZero)
        If e.Delta <= 0 AndAlso CDbl(zoomValue) < 12.5 AndAlso (scaleTransform.ScaleX < 0.125 OrElse scaleTransform.ScaleY < 0.125) Then
            Return
        End If
        If e.Delta > 0 AndAlso zoomValue > 800 AndAlso (scaleTransform.ScaleX > 8 OrElse scaleTransform.ScaleY > 8) Then
            Return
        End If
        _RelativePoint = e.GetPosition(viewbox)
        Dim absoluteX = _RelativePoint.X * scaleTransform.ScaleX + translateTransform.X
        Dim absoluteY = _RelativePoint.Y * scaleTransform.ScaleY + translateTransform.Y
        scaleTransform.ScaleX += zoomAmounts
        scaleTransform.ScaleY += zoomAmounts

        ' The scale is clamped to 0.125..8 and rounded to three decimals so repeated 0.02 steps do
        ' not accumulate floating-point drift.
        scaleTransform.ScaleX = CDbl(IIf(scaleTransform.ScaleX < 0.125, 0.125, Math.Round(scaleTransform.ScaleX, 3, MidpointRounding.AwayFromZero)))
        scaleTransform.ScaleY = CDbl(IIf(scaleTransform.ScaleY < 0.125, 0.125, Math.Round(scaleTransform.ScaleY, 3, MidpointRounding.AwayFromZero)))

        scaleTransform.ScaleX = CDbl(IIf(scaleTransform.ScaleX > 8, 8, Math.Round(scaleTransform.ScaleX, 3, MidpointRounding.AwayFromZero)))
        scaleTransform.ScaleY = CDbl(IIf(scaleTransform.ScaleY > 8, 8, Math.Round(scaleTransform.ScaleY, 3, MidpointRounding.AwayFromZero)))

        translateTransform.X = absoluteX - _RelativePoint.X * scaleTransform.ScaleX
        translateTransform.Y = absoluteY - _RelativePoint.Y * scaleTransform.ScaleY
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Drag-selection state: the flag says a box is in progress, the rectangle is the dashed box on
    ''' the canvas and _StartPoint is where the press happened.
    ''' </summary>
    Private _IsDrawSelectedCamera As Boolean
    Private _RectangleSelected As Rectangle
    Private _StartPoint As Point
    ''' <summary>
    ''' Item borders mark their own MouseLeftButtonDown as handled, so a click on an icon toggles
    ''' that camera without starting a drag box here. A new box has no Width or Height, which stay
    ''' NaN until the first move.
    ''' </summary>
    Private Sub MapContainer_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Select Case MapItemType
            Case MapItemTypes.CamSelectPane, MapItemTypes.PeopleWatchlistPane
                _IsDrawSelectedCamera = True
                _StartPoint = e.GetPosition(MapCanvas)
                Dim dashVals As New DoubleCollection()
                dashVals.Add(6)
                ' Dash pattern of 6 units drawn, 1 unit gap, in multiples of the stroke thickness.
                dashVals.Add(1)
                _RectangleSelected = New Rectangle With {.Stroke = Brushes.Black,
                 .StrokeThickness = 2, .StrokeDashArray = dashVals}
                Canvas.SetLeft(_RectangleSelected, _StartPoint.X)
                Canvas.SetTop(_RectangleSelected, _StartPoint.Y)
                MapCanvas.Children.Add(_RectangleSelected)
            Case MapItemTypes.PlaybackPane
                Dim translateTransform As TranslateTransform = GetTranslateTransform(viewbox)

                _Start = e.GetPosition(Me)
                _Origin = New Point(translateTransform.X, translateTransform.Y)
                Me.Cursor = Cursors.ScrollAll
                ' Capturing the mouse keeps move and up events coming while the pointer is outside
                ' the viewbox, and MouseMove pans only while the capture holds.
                viewbox.CaptureMouse()
                e.Handled = True
        End Select
    End Sub
    Private Sub MapContainer_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        Select Case MapItemType
            Case MapItemTypes.CamSelectPane, MapItemTypes.PeopleWatchlistPane
                SelectedCameraDragEvent()
            Case MapItemTypes.PlaybackPane
                viewbox.ReleaseMouseCapture()
                Me.Cursor = System.Windows.Input.Cursors.Arrow
        End Select

    End Sub

    Private Sub MapContainer_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Select Case MapItemType
            Case MapItemTypes.CamSelectPane, MapItemTypes.PeopleWatchlistPane
                If MapItemType.Equals(MapItemTypes.PeopleWatchlistPane) Then
                    RaiseEvent OnHandlePreviewMouseWheel(False)
                End If
                ' The box spans the press point and the pointer, in any direction. It is resized
                ' only while the button is held.
                If e.LeftButton <> MouseButtonState.Released AndAlso _RectangleSelected IsNot Nothing Then
                    ' Press at (200,150) and pointer at (120,180) give a box at (120,150) sized
                    ' 80x30.
                    Dim pos As Point = e.GetPosition(MapCanvas)
                    Dim x = Math.Min(pos.X, _StartPoint.X)
                    Dim y = Math.Min(pos.Y, _StartPoint.Y)
                    Dim w = Math.Max(pos.X, _StartPoint.X) - x
                    Dim h = Math.Max(pos.Y, _StartPoint.Y) - y

                    _RectangleSelected.Width = w
                    _RectangleSelected.Height = h
                    Canvas.SetLeft(_RectangleSelected, x)
                    Canvas.SetTop(_RectangleSelected, y)

                End If
            Case MapItemTypes.PlaybackPane
                RaiseEvent OnHandlePreviewMouseWheel(False)
                If Not viewbox.IsMouseCaptured Then Return
                Dim translateTransform As TranslateTransform = GetTranslateTransform(viewbox)
                ' v is the press point minus the current point, so the translation is the origin
                ' plus the pointer's travel: dragging from (50,50) to (80,40) shifts the map by
                ' +30 and -10.
                Dim v = _Start - e.GetPosition(Me)
                translateTransform.X = _Origin.X - v.X
                translateTransform.Y = _Origin.Y - v.Y
                e.Handled = True

        End Select

    End Sub
    ''' <summary>
    ''' The preview event tunnels down before any child can handle it, so a right click anywhere
    ''' resets zoom and pan.
    ''' </summary>
    Private Sub MapContainer_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseRightButtonDown
        SetDefaultOriginalImage()
    End Sub
    Public Sub SetDefaultOriginalImage()
        Dim scaleTransform As ScaleTransform = GetScaleTransform(viewbox)
        scaleTransform.ScaleX = 1
        scaleTransform.ScaleY = 1
        Dim translateTransform As TranslateTransform = GetTranslateTransform(viewbox)
        translateTransform.X = 0
        translateTransform.Y = 0
    End Sub
    Private Sub MapContainer_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Select Case MapItemType
            Case MapItemTypes.CamSelectPane
                ' Leaving the control in CamSelectPane finishes a drag box as if the button were
                ' released; PeopleWatchlistPane finishes only on button up.
                SelectedCameraDragEvent()
            Case MapItemTypes.PeopleWatchlistPane, MapItemTypes.VehicleWatchlistPane
                RaiseEvent OnHandlePreviewMouseWheel(True)
        End Select
    End Sub
    Private Function GetScaleTransform(element As UIElement) As ScaleTransform
        ' Requires RenderTransform to be the TransformGroup built in the constructor; First throws
        ' if no ScaleTransform is in it.
        Dim transforms As TransformCollection = (CType(element.RenderTransform, TransformGroup)).Children
        Return CType(transforms.First(Function(tr) TypeOf tr Is ScaleTransform), ScaleTransform)
    End Function

    Private Function GetTranslateTransform(element As UIElement) As TranslateTransform
        Dim transforms As TransformCollection = (CType(element.RenderTransform, TransformGroup)).Children
        Return CType(transforms.First(Function(tr) TypeOf tr Is TranslateTransform), TranslateTransform)
    End Function
#End Region

#Region "Border Mouse Event"
    Private Sub ItemBorder_VisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Copies an icon border's visibility to its caption, found by the Caption_<ItemId> name
        ' built from the Tag. Hidden keeps the caption's layout space, unlike Collapsed.
        If e.OldValue <> e.NewValue Then
            Dim i = TryCast(sender, Border)
            If i Is Nothing Then
                Return
            End If
            Try
                Dim facilityMapInfo As FacilityMapItemInfo = CType(i.Tag, FacilityMapItemInfo)
                Dim captionBorder As Border = CType(MapCanvas.FindName(GetUIElementName(facilityMapInfo, True, False, False)), Border)
                If captionBorder IsNot Nothing AndAlso e.NewValue <> captionBorder.IsVisible Then
                    If CBool(e.NewValue) Then
                        captionBorder.Visibility = Visibility.Visible
                    Else
                        captionBorder.Visibility = Visibility.Hidden
                    End If
                End If
            Catch ex As Exception
                Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            End Try
        End If
    End Sub

    Private Sub ItemBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Marking the event handled stops it bubbling to MapContainer_MouseLeftButtonDown, so no
        ' drag box starts on an icon click.
        e.Handled = True
        SelectedCamera(sender)
    End Sub

    Private Sub ItemBorder_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If TypeOf (sender) Is Border Then
            Dim mouseOverItemBorder As Border = CType(sender, Border)
            ' A name such as Camera_17 yields the camera id 17. A name with no '_' makes
            ' elementNames(1) throw.
            Dim elementNames As String() = mouseOverItemBorder.Name.Split(New [Char]() {"_"c})
            Dim cameraId As String = elementNames(1)
            Dim facilityMapInfo As FacilityMapItemInfo = GetFacilityMapInfo(cameraId)
            If facilityMapInfo IsNot Nothing Then
                mouseOverItemBorder.BorderBrush = SetBorderBrushCamera(facilityMapInfo)
                mouseOverItemBorder.BorderThickness = New Thickness(0)
            Else
                mouseOverItemBorder.BorderBrush = _ItemBorderBrush
                mouseOverItemBorder.BorderThickness = New Thickness(0)
                ' StartPointY goes back to 0.2 only when no camera item matches the id. It affects
                ' captions on the next redraw.
                StartPointY = 0.2
            End If
        End If
    End Sub

    Private Sub ItemBorder_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If TypeOf (sender) Is Border Then
            Dim mouseOverItemBorder As Border = CType(sender, Border)
            mouseOverItemBorder.BorderBrush = _ItemMouseOverBrush
            ' The hover border is 2% of the rendered height, so a 60-high border gets 1.2.
            ' StartPointY 0.22 pushes captions slightly lower on the next redraw.
            mouseOverItemBorder.BorderThickness = New Thickness(0.02 * mouseOverItemBorder.ActualHeight)
            StartPointY = 0.22
        End If
    End Sub

    Private Function GetFacilityMapInfo(cameraId As String) As FacilityMapItemInfo
        If _Map Is Nothing OrElse _Map.FacilityMapItems Is Nothing Then
            Return Nothing
        Else
            For Each facilityMapItem As FacilityMapItemInfo In _Map.FacilityMapItems
                ' Returns the first camera item whose LinkId equals the id text, or Nothing when
                ' there is no map or no match.
                If facilityMapItem.LinkType = FacilityMapItemTypes.Camera AndAlso facilityMapItem.LinkId.Equals(cameraId) Then
                    Return facilityMapItem
                End If
            Next
        End If
        Return Nothing
    End Function
#End Region
    Private Function GetCameraItemMap(cameraID As String, itemId As String) As MapCameraItem
        Dim cameraItem As MapCameraItem
        If FilterCameras IsNot Nothing Then
            ' Both CameraId and ItemID must match, so one camera placed as several map items can
            ' be checked per placement.
            cameraItem = FilterCameras.FirstOrDefault(Function(c) c.CameraId.Equals(cameraID) AndAlso c.ItemID.Equals(itemId))
        Else
            cameraItem = Nothing
        End If
        Return cameraItem

    End Function

    Private Sub SelectedCameraDragEvent()
        Try
            ' Tests each facility item's centre point against the drag box and sets matching
            ' cameras to checked; it never unchecks them. The rectangle uses ActualWidth and
            ' ActualHeight, the size from the last layout pass. System.Drawing.Rectangle.Contains
            ' includes the left and top edges but not the right and bottom: a box at (100,100)
            ' sized 200x150 contains (150,120) but not (300,120).
            If _IsDrawSelectedCamera AndAlso _Map IsNot Nothing Then
                For Each mapItem As FacilityMapItemInfo In _Map.FacilityMapItems
                    Dim itemSize As New Size
                    Dim itemStartPoint = GetItemStartPoint(mapItem)
                    ' A box that was never resized has NaN Width and Height, which are replaced
                    ' here with the current item's coordinates.
                    If Double.IsNaN(_RectangleSelected.Width) Then
                        _RectangleSelected.Width = itemStartPoint.X
                    End If
                    If Double.IsNaN(_RectangleSelected.Height) Then
                        _RectangleSelected.Height = itemStartPoint.Y
                    End If

                    Dim rectSelected As System.Drawing.Rectangle = New System.Drawing.Rectangle(CInt(Canvas.GetLeft(_RectangleSelected)), CInt(Canvas.GetTop(_RectangleSelected)), CInt(_RectangleSelected.ActualWidth), CInt(_RectangleSelected.ActualHeight))
                    ' itemSize is left empty in this loop, so both Contains calls test the same
                    ' centre point.
                    If rectSelected.Contains(New System.Drawing.Point(CInt(itemStartPoint.X), CInt(itemStartPoint.Y))) AndAlso rectSelected.Contains(New System.Drawing.Point(CInt(itemStartPoint.X + itemSize.Width), CInt(itemStartPoint.Y + itemSize.Height))) Then
                        SelectedCamera(mapItem, True)
                    End If
                Next
                RedrawMapItems()

                If _RectangleSelected IsNot Nothing Then
                    MapCanvas.Children.Remove(_RectangleSelected)
                End If
            End If
            ' Cleared even when no map is set, so a mouse leave followed by a button up does not
            ' process the same box twice.
            _IsDrawSelectedCamera = False
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets, rather than toggles, IsChecked on every FilterCameras entry whose CameraId and ItemID
    ''' both match, raising the event once per entry. A Nothing FilterCameras throws here, and
    ''' SelectedCameraDragEvent's catch logs it.
    ''' </summary>
    Private Sub SelectedCamera(itemSelected As FacilityMapItemInfo, selectedFlag As Boolean)
        Select Case MapItemType
            Case MapItemTypes.CamSelectPane, MapItemTypes.PeopleWatchlistPane
                If itemSelected IsNot Nothing Then
                    Select Case itemSelected.LinkType
                        Case FacilityMapItemTypes.Camera
                            For Each t In FilterCameras
                                If t.CameraId.Equals(itemSelected.LinkId.ToString()) AndAlso t.ItemID.Equals(itemSelected.ItemId.ToString()) Then
                                    t.IsChecked = selectedFlag
                                    RaiseEvent OnHandleCameraItemChecked(t.CameraId, t.IsChecked)
                                End If
                            Next
                        Case Else
                    End Select
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Click path: flips IsChecked for the camera in the clicked Border's Tag, redraws, then raises
    ''' the event. Unlike the other overload it does not check MapItemType. A sender that is not a
    ''' Border throws on the cast.
    ''' </summary>
    Private Sub SelectedCamera(sender As Object)
        If sender Is Nothing Then
            Return
        End If
        Dim mapItemById As FacilityMapItemInfo = CType(CType(sender, Border).Tag, FacilityMapItemInfo)
        If mapItemById Is Nothing Then
            Return
        End If
        Select Case mapItemById.LinkType
            Case FacilityMapItemTypes.Camera
                Dim selectedCameraItemMap As MapCameraItem = GetCameraItemMap(mapItemById.LinkId.ToString(), mapItemById.ItemId)
                If selectedCameraItemMap IsNot Nothing Then
                    selectedCameraItemMap.IsChecked = Not selectedCameraItemMap.IsChecked
                    RedrawMapItems()
                    RaiseEvent OnHandleCameraItemChecked(selectedCameraItemMap.CameraId, selectedCameraItemMap.IsChecked)
                End If
            Case Else
        End Select
    End Sub
#End Region

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Clear empties the list object itself, not just this reference, so a caller that
                ' passed the list in sees it emptied.
                If FilterCameras IsNot Nothing Then
                    FilterCameras.Clear()
                    FilterCameras = Nothing
                End If
                If MapCanvas.Children IsNot Nothing AndAlso MapCanvas.Children.Count > 0 Then
                    ' Detaches the four handlers that GetBaseMapItem added to each icon border
                    ' before the canvas is cleared.
                    For Each obj In MapCanvas.Children
                        If TypeOf obj Is Border Then
                            RemoveHandler DirectCast(obj, Border).MouseEnter, AddressOf ItemBorder_MouseEnter
                            RemoveHandler DirectCast(obj, Border).MouseLeave, AddressOf ItemBorder_MouseLeave
                            RemoveHandler DirectCast(obj, Border).MouseLeftButtonDown, AddressOf ItemBorder_MouseLeftButtonDown
                            RemoveHandler DirectCast(obj, Border).IsVisibleChanged, AddressOf ItemBorder_VisibleChanged
                        End If
                    Next
                    MapCanvas.Children.Clear()
                End If
            End If

        End If
        Me._DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
