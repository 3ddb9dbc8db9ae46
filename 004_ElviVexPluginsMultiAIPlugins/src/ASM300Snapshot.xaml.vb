' Shows a captured frame in a window and lets the user copy it to the clipboard, save it to a file
' or print it, either whole or as a rectangle dragged over the displayed image. The constructor
' either shows a given image at once or starts a 100 ms timer that polls until an image is
' available. The window is its own DataContext, so the property setters and the mouse handlers
' raise PropertyChanged to drive button state, the loading indicator and the selection rectangle.
' The mouse handlers record the selection in canvas coordinates, and Snapshot_Click maps it to
' image pixels, crops, sends the result to the chosen output and closes.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Input
Imports ElviVex.Media.Objects

Public Class ASM300Snapshot
    Implements INotifyPropertyChanged

#Region "Fields"
    ''' <summary>
    ''' Polls for the image when none is given to the constructor; stays Nothing after the
    ''' parameterless constructor, which is why Close_Click checks it.
    ''' </summary>
    Private WithEvents _Timer As DispatcherTimer
    Private _PlaybackImage As System.Drawing.Image
    Private _BitmapSource As BitmapSource
    Private _IsFailed As Boolean
    Private _IsCropped As Boolean
    Private _Vertical1 As Double
    Private _Vertical2 As Double
    Private _Horizontal1 As Double
    Private _Horizontal2 As Double
    ''' <summary>
    ''' True from a crop-mode mouse-down until the next mouse-up; only then does MouseMove resize
    ''' the selection.
    ''' </summary>
    Private _IsMouseDown As Boolean
    ''' <summary>
    ''' Selection in canvas coordinates, rounded to Integer; width and height go negative when the
    ''' drag runs up or left of the start point.
    ''' </summary>
    Private _SelectRectTop As Integer
    Private _SelectRectLeft As Integer
    Private _SelectRectWidth As Integer
    Private _SelectRectHeight As Integer
    Private _DefaultPath As Object = "C:\Image.bmp"

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _IsBtnEnable As Boolean
    Private _RetrieveImageVisibility As Boolean

#End Region

#End Region

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' With no image, the buttons are disabled and the retrieving indicator is shown while the
    ''' timer polls; otherwise the image is converted and shown at once.
    ''' </summary>
    Public Sub New(ByVal playbackImage As System.Drawing.Image)
        InitializeComponent()
        txtLocation.Text = _DefaultPath
        Me._Timer = New DispatcherTimer

        If playbackImage Is Nothing Then
            RetrieveImageVisibility = True
            IsBtnEnable = False
            _Timer.IsEnabled = True
            _Timer.Interval = TimeSpan.FromMilliseconds(100)
            _Timer.Start()
        Else
            _Timer.Stop()
            Dim bitmap = ConvertImageToBitmapImage(playbackImage)

            _BitmapSource = bitmap
            SnapshotImage.Source = _BitmapSource

            RetrieveImageVisibility = False
            IsBtnEnable = True
        End If
        Me.DataContext = Me
    End Sub

#End Region

    ''' <summary>
    ''' Closes the window if retrieval failed; otherwise it waits for _PlaybackImage, then shows it,
    ''' enables the buttons and stops polling so the conversion runs once.
    ''' </summary>
    Private Sub DispatcherTimer_Tick(sender As Object, e As System.EventArgs) Handles _Timer.Tick
        If _IsFailed Then
            _Timer.Stop()
            Me.Close()
        Else
            If Not _PlaybackImage Is Nothing Then
                _BitmapSource = ConvertImageToBitmapImage(_PlaybackImage)
                DrawFullImage()
                RetrieveImageVisibility = False
                IsBtnEnable = True
                _Timer.Stop()
            End If
        End If
    End Sub

#Region "Methods"
    ''' <summary>
    ''' Setting this raises PropertyChanged so the bound controls update; the constructor sets
    ''' DataContext to Me for these bindings.
    ''' </summary>
    Public Property IsBtnEnable() As Boolean
        Get
            Return _IsBtnEnable
        End Get
        Set(value As Boolean)
            _IsBtnEnable = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBtnEnable"))
        End Set
    End Property

    Public Property RetrieveImageVisibility() As Boolean
        Get
            Return _RetrieveImageVisibility
        End Get
        Set(value As Boolean)
            _RetrieveImageVisibility = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RetrieveImageVisibility"))
        End Set
    End Property

    ''' <summary>
    ''' Read-only for bindings; the mouse handlers change the backing fields and raise
    ''' PropertyChanged themselves.
    ''' </summary>
    Public ReadOnly Property SelectRectTop() As Integer
        Get
            Return _SelectRectTop
        End Get
    End Property

    Public ReadOnly Property SelectRectLeft() As Integer
        Get
            Return _SelectRectLeft
        End Get
    End Property

    Public ReadOnly Property SelectRectWidth() As Integer
        Get
            Return _SelectRectWidth
        End Get
    End Property

    Public ReadOnly Property SelectRectHeight() As Integer
        Get
            Return _SelectRectHeight
        End Get
    End Property

    Private Sub DrawFullImage()
        _SnapshotImage.Source = _BitmapSource
    End Sub

    Private Sub Browse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Browse.Click
        Dim saveDlg As New Microsoft.Win32.SaveFileDialog
        saveDlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        saveDlg.Filter = "Jpg files (*.jpg)|*.jpg|Bitmap files (*.bmp)|*.bmp|Gif Image (*.gif)|*.gif| Portable Network Graphic (PNG) files (*.png)| *.png"
        saveDlg.FilterIndex = 1
        saveDlg.RestoreDirectory = True
        saveDlg.CheckPathExists = False

        ' ShowDialog returns a nullable Boolean; only True, not False or Nothing, means the user
        ' chose a file.
        Dim dialog As Boolean? = saveDlg.ShowDialog()

        If dialog = True Then
            txtLocation.Text = saveDlg.FileName
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        _Timer.Stop()
        Me.Close()
    End Sub

    Private Sub Snapshot_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Cropping replaces _BitmapSource, so the full frame is kept here to restore it when
        ' saving fails and the user tries again.
        Dim fullSource As BitmapSource = _BitmapSource
        If radioBtnCropped.IsChecked() Then
            ' Width or height of zero means only a click with no drag, so no area has been
            ' selected.
            If _SelectRectWidth = 0 Or _SelectRectHeight = 0 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.SnapshotSelectImageArea, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1.0)
                Return
            End If

            ' Math.Min normalises a reversed drag, e.g. left 400 with width -150 gives 250, so the
            ' rectangle always starts at its top-left corner.
            Dim left As Integer = Math.Min(_SelectRectLeft, _SelectRectLeft + _SelectRectWidth)
            Dim top As Integer = Math.Min(_SelectRectTop, _SelectRectTop + _SelectRectHeight)
            ' The image is centred in the canvas, so half the spare space is subtracted before
            ' scaling to pixels. For example, with a canvas 800 wide, an image shown 600 wide,
            ' 1200 pixels wide and left at 250, x = (250 - 100) / 600 * 1200 = 300.
            Dim x As Integer = (left - (CanvasImage.ActualWidth - SnapshotImage.ActualWidth) / 2.0) / SnapshotImage.ActualWidth * _BitmapSource.PixelWidth
            Dim y As Integer = (top - (CanvasImage.ActualHeight - SnapshotImage.ActualHeight) / 2.0) / SnapshotImage.ActualHeight * _BitmapSource.PixelHeight
            Dim w As Integer = Math.Abs(_SelectRectWidth) / SnapshotImage.ActualWidth * _BitmapSource.PixelWidth
            Dim h As Integer = Math.Abs(_SelectRectHeight) / SnapshotImage.ActualHeight * _BitmapSource.PixelHeight
            ' Only the part of the selection that lies on the frame is cropped.
            Dim area As Rect = Rect.Intersect(New Rect(x, y, w, h), New Rect(0, 0, _BitmapSource.PixelWidth, _BitmapSource.PixelHeight))
            ' Rect.Intersect yields Empty when the selection lies wholly outside the frame, and a
            ' zero side when it only touches an edge.
            If area.IsEmpty OrElse area.Width = 0 OrElse area.Height = 0 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.SnapshotSelectImageArea, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1.0)
                Return
            End If

            ' Int32Rect takes the intersected Double values converted to Integer; from here on
            ' every output uses the cropped frame.
            _BitmapSource = New CroppedBitmap(_BitmapSource, New Int32Rect(area.X, area.Y, area.Width, area.Height))
        End If

        If radioBtnClipboard.IsChecked Then
            If _BitmapSource Is Nothing Then Return
            Clipboard.SetImage(_BitmapSource)
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ImageSavedClipboard, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1.0)
        ElseIf radioBtnFile.IsChecked Then
            Try
                If Not Utilities.IsGrantedDirectoryPermission(txtLocation.Text) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ErrorSavingFile2, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                    ' Restores the uncropped frame so the window, which stays open, crops from the
                    ' original on the next attempt.
                    _BitmapSource = fullSource
                    Return
                End If

                If Not _BitmapSource Is Nothing Then
                    ' FileMode.Create overwrites an existing file at that path.
                    Using stream = New FileStream(txtLocation.Text, FileMode.Create)
                        ' PngBitmapEncoder writes PNG data whatever extension was chosen in the
                        ' dialog.
                        Dim encoder As New PngBitmapEncoder()
                        encoder.Frames.Add(BitmapFrame.Create(_BitmapSource))
                        encoder.Save(stream)
                    End Using
                End If
            Catch ex As Exception
                Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ErrorSavingFile2, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                _BitmapSource = fullSource
                Return
            End Try
        Else
            PrintImage()
        End If

        ' Reached only after a successful output; the error paths return early and keep the window
        ' open.
        _Timer.Stop()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs when neither the clipboard nor the file option is checked; a cancelled print dialog
    ''' does nothing.
    ''' </summary>
    Sub PrintImage()
        If _BitmapSource Is Nothing Then Return
        Dim printDlg As New PrintDialog
        Dim b = printDlg.ShowDialog()

        If (b IsNot Nothing) AndAlso (b = True) Then
            Dim visual As New DrawingVisual
            Dim dc As DrawingContext = visual.RenderOpen
            ' Width and Height are in device-independent units rather than pixels, so the printed
            ' size follows the bitmap's DPI.
            dc.DrawImage(_BitmapSource, New Rect(0, 0, _BitmapSource.Width, _BitmapSource.Height))
            dc.Close()
            printDlg.PrintVisual(visual, String.Empty)
        End If
    End Sub

    Private Function GetImageFromArray(inputArray As Byte()) As System.Drawing.Image
        Dim stream = New MemoryStream(inputArray)
        Return System.Drawing.Image.FromStream(stream)
    End Function

    ''' <summary>
    ''' Goes through an in-memory BMP because WPF cannot use a System.Drawing image directly; on
    ''' failure the exception is logged and the BitmapImage is returned anyway.
    ''' </summary>
    Private Function ConvertImageToBitmapImage(img As System.Drawing.Image) As BitmapImage
        Dim bitmap As BitmapImage = New BitmapImage()
        Try
            bitmap.BeginInit()

            Dim ms = New MemoryStream()
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)

            ' Rewinds after the save so the decoder reads the stream from its first byte.
            ms.Seek(0, SeekOrigin.Begin)
            bitmap.StreamSource = ms

            bitmap.EndInit()
            ' Freezing makes the bitmap immutable and usable from threads other than the one that
            ' created it.
            bitmap.Freeze()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Return bitmap
    End Function

    Private Sub Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _Timer IsNot Nothing Then _Timer.Stop()
        Me.Close()
    End Sub

    Private Sub WindowBar_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' A double-click on the bar does not start a drag.
        If e.ClickCount = 1 Then
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Starts a new selection at the click point with zero size, which Snapshot_Click treats as no
    ''' selection.
    ''' </summary>
    Private Sub canvasImage_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles CanvasImage.MouseDown
        If Not radioBtnCropped.IsChecked Then Return

        Dim position = e.GetPosition(sender)
        _SelectRectWidth = 0
        _SelectRectHeight = 0
        _SelectRectTop = position.Y
        _SelectRectLeft = position.X

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectWidth"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectHeight"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectTop"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectLeft"))

        _IsMouseDown = True
    End Sub

    Private Sub canvasImage_MouseMove(sender As Object, e As MouseEventArgs) Handles CanvasImage.MouseMove
        If _IsMouseDown Then
            Dim position = e.GetPosition(sender)
            ' Width and height are measured from the fixed start point, so dragging up or left
            ' gives negative values.
            _SelectRectWidth = position.X - _SelectRectLeft
            _SelectRectHeight = position.Y - _SelectRectTop
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectWidth"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectHeight"))
        End If
    End Sub

    Private Sub canvasImage_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles CanvasImage.MouseUp
        _IsMouseDown = False
    End Sub

    Private Sub RadioBtnFullImage_Checked(sender As Object, e As RoutedEventArgs)
        ' Clears only a selection whose width and height are both positive.
        If _SelectRectWidth > 0 AndAlso _SelectRectHeight > 0 Then
            _SelectRectWidth = 0
            _SelectRectHeight = 0
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectWidth"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectRectHeight"))
        End If
    End Sub
#End Region

End Class
