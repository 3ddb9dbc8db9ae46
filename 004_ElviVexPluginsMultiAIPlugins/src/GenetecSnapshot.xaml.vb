' Shows one frame in a window and lets the user copy it to the clipboard, save it to a file, or
' print it, optionally after cropping it to a rectangle dragged on the canvas. The constructor
' stores the frame and starts a 100 ms dispatcher timer. Whichever of ContentRendered or the timer
' first finds a frame converts it to a frozen WPF bitmap, shows it, enables the Snapshot button
' and stops the timer. The mouse handlers keep the selection in canvas coordinates and raise
' PropertyChanged so bindings follow it. Snapshot_Click maps that selection onto the bitmap and
' then runs the chosen output, and every path here that closes the window stops the timer first.
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports System.Text
Imports System.Xml.Serialization

Partial Public Class GenetecSnapshot
    Inherits Window
    Implements INotifyPropertyChanged
#Region "Properties"
    ''' <summary>
    ''' Runs on the UI dispatcher, so Tick can touch controls directly; it must be stopped before
    ''' closing so no tick runs against a closed window.
    ''' </summary>
    Private WithEvents _Timer As DispatcherTimer
    Private ReadOnly _PlaybackImage As System.Drawing.Image
    ''' <summary>
    ''' The bitmap the chosen output uses: the displayed frame, or the cropped part of it once
    ''' Snapshot_Click has applied a selection.
    ''' </summary>
    Private _BitmapSource As BitmapSource
    Private _IsFailed As Boolean
    Private _IsCropped As Boolean
    Private _Vertical1 As Double
    Private _Vertical2 As Double
    Private _Horizontal1 As Double
    Private _Horizontal2 As Double
    Private _IsMouseDown As Boolean
    ''' <summary>
    ''' Selection in canvas coordinates: top and left come from the mouse-down point, and width and
    ''' height from the latest mouse move, so they are negative when the drag goes left or up.
    ''' </summary>
    Private _SelectRectTop As Integer
    Private _SelectRectLeft As Integer
    Private _SelectRectWidth As Integer
    Private _SelectRectHeight As Integer
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property SelectRectTop As Integer
        Get
            Return _SelectRectTop
        End Get
    End Property

    Public ReadOnly Property SelectRectLeft As Integer
        Get
            Return _SelectRectLeft
        End Get
    End Property

    Public ReadOnly Property SelectRectWidth As Integer
        Get
            Return _SelectRectWidth
        End Get
    End Property

    Public ReadOnly Property SelectRectHeight As Integer
        Get
            Return _SelectRectHeight
        End Get
    End Property

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GenetecSnapshot"/> class. 
    ''' </summary>
    ''' <param name="playbackImage">Source bitmap of image
    ''' </param>
    Public Sub New(playbackImage As System.Drawing.Image)
        InitializeComponent()
        _PlaybackImage = playbackImage
        ' IsEnabled = True starts the timer at once, so ticks can begin even before
        ' ContentRendered fires.
        _Timer = New DispatcherTimer With {.IsEnabled = True, .Interval = TimeSpan.FromMilliseconds(100)}
        ' The retrieving indicator stays visible until a frame has been put on screen.
        RetrieveImageBorder.Visibility = Visibility.Visible
        ' Lets XAML bindings read the SelectRect properties, which are refreshed through
        ' PropertyChanged.
        Me.DataContext = Me 'Bind this Window to Control
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Raises the Snapshot_ContentRendered event. 
    ''' </summary>
    ''' <param name="sender">The source of the event</param>
    ''' <param name="e">EventArg that contains the event data </param>
    Private Sub Snapshot_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        ' With no frame yet, the timer keeps polling; otherwise the frame is shown straight away
        ' and polling ends.
        If _PlaybackImage Is Nothing Then
            _Timer.Start()
        Else
            Dim bitmapI = ConvertImageToBitmapImage(_PlaybackImage)

            _BitmapSource = bitmapI
            SnapshotImage.Source = _BitmapSource
            RetrieveImageBorder.Visibility = Visibility.Collapsed
            Snapshot.IsEnabled = True
            _Timer.Stop()
        End If
    End Sub
    ''' <summary>
    ''' Raises the Tick event.
    ''' </summary>
    ''' <param name="sender">The source of the event</param>
    ''' <param name="e">EventArg that contains the event data </param>
    Private Sub DispatcherTimer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick

        'Fails if image is not able to retrieve - time out reach
        If _IsFailed Then
            _Timer.Stop()
            Me.Close()
            Return
        End If
        ' Takes the same steps as ContentRendered; stopping the timer afterwards keeps the
        ' conversion from running again on later ticks.
        If _PlaybackImage IsNot Nothing Then
            RetrieveImageBorder.Visibility = Visibility.Collapsed
            _BitmapSource = ConvertImageToBitmapImage(_PlaybackImage)
            DrawFullImage()
            Snapshot.IsEnabled = True
            _Timer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Draw Full image
    ''' </summary>
    Private Sub DrawFullImage()
        _SnapshotImage.Source = _BitmapSource
    End Sub

    ''' <summary>
    ''' Raises the Click event of the Browse control.
    ''' </summary>
    ''' <param name="sender">The source of the event</param>
    ''' <param name="e">EventArg that contains the event data </param>
    Private Sub Browse_Click(sender As Object, e As EventArgs) Handles Browse.Click
        ' FilterIndex 1 preselects the JPEG entry, and CheckPathExists = False accepts any typed
        ' path; the path is checked only when the file is written.
        Dim saveFileDialog = New SaveFileDialog() With {.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop), .Filter = "Jpeg files (*.jpg)|*.jpg| Bitmap files (*.bmp)|*.bmp|Gif Image (*.gif)|*.gif| Portable Network Graphic (PNG) files (*.png)| *.png", .FilterIndex = 1, .RestoreDirectory = True, .CheckPathExists = False}
        ' ShowDialog returns a nullable Boolean, so a dismissed dialog counts as False and leaves
        ' the text box unchanged.
        If saveFileDialog.ShowDialog().GetValueOrDefault() Then
            txtLocation.Text = saveFileDialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Raises the Click event of the Cancel control.
    ''' </summary>
    ''' <param name="sender">The source of the event</param>
    ''' <param name="e">EventArg that contains the event data </param>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        _Timer.Stop()
        Close()
    End Sub


    ''' <summary>
    ''' Raises the Click event of the Snapshot control.
    ''' </summary>
    ''' <param name="sender">The source of the event</param>
    ''' <param name="e">EventArg that contains the event data </param>
    Private Sub Snapshot_Click(sender As Object, e As RoutedEventArgs)

        ' Each attempt starts again from the full frame shown on screen.
        _BitmapSource = CType(SnapshotImage.Source, BitmapSource)

        ' In VB a nullable IsChecked of Nothing counts as not checked, so the crop is skipped.
        If radioBtnCropped.IsChecked() Then
            ' A zero size, or a negative one from dragging up or left, is rejected here and the
            ' window stays open.
            If _SelectRectWidth <= 0 Or _SelectRectHeight <= 0 Then
                Dim messageBox = New MessageBoxUI(My.Resources.Resources.SnapshotSelectImageArea, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                messageBox.ShowDialog()
                Return
            Else
                ' The image is centred in the canvas, so half the spare width is subtracted before
                ' scaling from displayed size to bitmap size. Example: canvas 800 wide, image
                ' shown 600 wide, bitmap 1200 wide, selection left 250 and width 150 gives (250 -
                ' 100) / 600 * 1200 = 300 for X and 150 / 600 * 1200 = 300 for W. The Integer
                ' conversion rounds to the nearest whole number.
                Dim cropX As Integer = ((_SelectRectLeft - (CanvasImage.ActualWidth - SnapshotImage.ActualWidth) / 2) / SnapshotImage.ActualWidth) * _BitmapSource.Width
                Dim cropY As Integer = ((_SelectRectTop - (CanvasImage.ActualHeight - SnapshotImage.ActualHeight) / 2) / SnapshotImage.ActualHeight) * _BitmapSource.Height
                Dim cropW As Integer = (_SelectRectWidth / SnapshotImage.ActualWidth) * _BitmapSource.Width
                Dim cropH As Integer = (_SelectRectHeight / SnapshotImage.ActualHeight) * _BitmapSource.Height


                ' Only the part of the selection that lies on the frame is cropped.
                Dim cropArea As Rect = Rect.Intersect(New Rect(cropX, cropY, cropW, cropH), New Rect(0, 0, _BitmapSource.PixelWidth, _BitmapSource.PixelHeight))
                ' A selection lying wholly off the frame makes Intersect return Rect.Empty, and an
                ' edge-only overlap gives zero width or height; both are rejected with a message.
                If cropArea.IsEmpty OrElse cropArea.Width = 0 OrElse cropArea.Height = 0 Then
                    Dim areaMessageBox = New MessageBoxUI(My.Resources.Resources.SnapshotSelectImageArea, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    areaMessageBox.ShowDialog()
                    Return
                End If
                ' Int32Rect takes the intersected values, which are already inside the pixel
                ' bounds.
                _BitmapSource = New CroppedBitmap(_BitmapSource, New Int32Rect(cropArea.X, cropArea.Y, cropArea.Width, cropArea.Height))
            End If
        End If

        'if clipboard option is selected
        If radioBtnClipboard.IsChecked.GetValueOrDefault() Then
            ' Leaving here skips the close below, so the window stays open.
            If _BitmapSource Is Nothing Then
                Return
            End If

            Clipboard.SetImage(_BitmapSource)

            Dim messageBox = New MessageBoxUI(My.Resources.Resources.ImageSavedClipboard, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False)
            messageBox.ShowDialog()
            'if save option is selected
        ElseIf radioBtnFile.IsChecked.GetValueOrDefault() Then
            Try
                If _BitmapSource IsNot Nothing Then
                    ' FileMode.Create overwrites an existing file. An empty or invalid path throws
                    ' inside the Try, which shows the error message and keeps the window open for
                    ' another attempt.
                    Using fileStream As New FileStream(txtLocation.Text, FileMode.Create)
                        ' The data is always PNG-encoded, whichever extension was picked in the
                        ' Browse dialog.
                        Dim encoder = New PngBitmapEncoder()
                        encoder.Frames.Add(BitmapFrame.Create(_BitmapSource))

                        encoder.Save(fileStream)
                    End Using
                End If

            Catch ex As Exception
                Dim messageBox = New MessageBoxUI(My.Resources.Resources.ErrorSavingFile2, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                messageBox.ShowDialog()
                Return
            End Try
            'if print option is selected
        Else
            ' Reached when neither the clipboard nor the file option is checked.
            PrintImage()
        End If

        _Timer.Stop()
        Me.Close()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Print Image
    ''' </summary>
    Public Sub PrintImage()
        ' Uses whatever _BitmapSource holds at the time, so when called from Snapshot_Click it
        ' prints the cropped area if one was applied.
        If _BitmapSource Is Nothing Then
            Return
        End If

        Dim printDialog = New PrintDialog()
        Dim dialogResult = printDialog.ShowDialog()
        ' A cancelled print dialog returns without printing.
        If Not dialogResult.GetValueOrDefault() Then
            Return
        End If

        Dim printDocumentImage = New DrawingVisual()
        Dim drawingContext = printDocumentImage.RenderOpen()
        ' The bitmap is drawn at its own size in device-independent units, at the top-left of the
        ' printed visual.
        drawingContext.DrawImage(_BitmapSource, New Rect(0, 0, _BitmapSource.Width, _BitmapSource.Height))
        drawingContext.Close()

        ' The empty string is passed as the print job description.
        printDialog.PrintVisual(printDocumentImage, String.Empty)

    End Sub

#End Region

#Region "Private Methods"
    Private Function GetImageFromArray(inputArray As Byte()) As System.Drawing.Image
        ' The stream is not disposed, because GDI+ reads from it for as long as the Image is in
        ' use.
        Dim ms = New MemoryStream(inputArray)
        Return System.Drawing.Image.FromStream(ms)
    End Function

    Private Function ConvertImageToBitmapImage(image As System.Drawing.Image) As BitmapImage
        Dim bitmapImage = New BitmapImage()
        Try
            bitmapImage.BeginInit()
            ' The image is re-encoded as BMP in memory and the stream is rewound to 0, so the WPF
            ' decoder reads from the first byte.
            Dim memoryStream = New MemoryStream()
            image.Save(memoryStream, ImageFormat.Bmp)
            memoryStream.Seek(0, SeekOrigin.Begin)
            bitmapImage.StreamSource = memoryStream
            bitmapImage.EndInit()
            ' Freezing makes the bitmap read-only and usable from any thread.
            bitmapImage.Freeze()
        Catch ex As Exception
            ' On failure the message is logged with this method's name, and the same BitmapImage
            ' object is still returned rather than Nothing.
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

        Return bitmapImage
    End Function

    Private Sub canvasImage_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles CanvasImage.MouseDown
        ' A selection can only start in crop mode; moves without a prior mouse-down are ignored
        ' because _IsMouseDown stays False.
        If Not radioBtnCropped.IsChecked Then
            Return
        End If

        Dim pos = e.GetPosition(sender)

        ' A new drag starts from zero size so the old rectangle disappears at once.
        _SelectRectWidth = 0
        _SelectRectHeight = 0

        _SelectRectTop = pos.Y
        _SelectRectLeft = pos.X

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectWidth"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectHeight"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectTop"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectLeft"))
        _IsMouseDown = True
    End Sub

    Private Sub canvasImage_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles CanvasImage.MouseMove
        If Not _IsMouseDown Then
            Return
        End If
        Dim pos = e.GetPosition(sender)

        ' The Double-to-Integer assignment rounds; the top-left stays fixed while the opposite
        ' corner follows the pointer.
        _SelectRectWidth = pos.X - _SelectRectLeft
        _SelectRectHeight = pos.Y - _SelectRectTop

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectWidth"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectHeight"))

    End Sub

    Private Sub canvasImage_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles CanvasImage.MouseUp
        ' Ends the drag in any mode; the last width and height stay as the selection.
        _IsMouseDown = False
    End Sub

    Private Sub RadioBtnFullImage_Checked(sender As Object, e As RoutedEventArgs)
        ' Only a selection of positive size is cleared, so no change notice is raised when there
        ' is nothing to hide.
        If _SelectRectWidth <= 0 OrElse _SelectRectHeight <= 0 Then
            Return
        End If

        _SelectRectWidth = 0
        _SelectRectHeight = 0

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectWidth"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectHeight"))
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        _Timer.Stop()
        Close()
    End Sub

    Private Sub Minimize_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub WindowHeader_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' Only single clicks start a window drag; double-clicks on the header do nothing here.
        If e.ClickCount = 1 Then
            DragMove()
        End If
    End Sub

#End Region

End Class
