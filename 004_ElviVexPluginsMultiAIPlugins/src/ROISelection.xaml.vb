' Window where the user drags a rectangle over a background image to pick a region of interest.
' Canvas mouse handlers build ROIRegion values as fractions of the canvas size and assign them to
' ROISelection, whose PropertyChanged notice refreshes bindings. The select button turns those
' fractions into pixel values snapped to a 16-pixel grid in AdjustedROI and closes; cancel clears
' the selection and closes.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class ROISelection
    Inherits BaseWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Rectangle held as fractions of the image size despite the Percent names, so 0.5 means half;
    ''' AdjustedROI reuses the type for pixel values.
    ''' </summary>
    Public Class ROIRegion
        Public Property TopPercent As Double
        Public Property LeftPercent As Double
        Public Property WidthPercent As Double
        Public Property HeightPercent As Double

        Public Overrides Function ToString() As String
            Return String.Format("Top {0}%, Left {1}%, Width {2}%, Height {3}%", Math.Round(_TopPercent * 100, 2), Math.Round(_LeftPercent * 100, 2), Math.Round(_WidthPercent * 100, 2), Math.Round(_HeightPercent * 100, 2))
        End Function

        Public Function IsFullImage() As Boolean
            ' Exact comparisons, so only regions of exactly 0, 0, 1 and 1, such as the full-image
            ' button's, count as full.
            If _TopPercent = 0 And _LeftPercent = 0 And _WidthPercent = 1 And _HeightPercent = 1 Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>
    ''' _IsMouseDown limits MouseMove to an active drag; _StartPoint is the canvas point where the
    ''' drag began.
    ''' </summary>
    Private _IsMouseDown As Boolean
    Private _StartPoint As Windows.Point
    Public Property ROISelection As ROIRegion
        Get
            Return _ROISelection
        End Get
        Set(value As ROIRegion)
            _ROISelection = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ROISelection"))
        End Set
    End Property

    Private _ROISelection As ROIRegion
    ''' <summary>
    ''' Read by the caller after the window closes: Nothing when no region or the full image was
    ''' chosen, otherwise pixel offsets and sizes in the Percent-named fields.
    ''' </summary>
    Public Property AdjustedROI As ROIRegion
    Private _BackgroundImage As BitmapImage
    Public ReadOnly Property BackgroundImage As BitmapImage
        Get
            Return _BackgroundImage
        End Get
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Sub New(backgroundImage As BitmapImage)
        InitializeComponent()
        _BackgroundImage = backgroundImage

        Me.DataContext = Me
    End Sub

    Private Sub btnSelectFullImage_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSelectFullImage.Click
        ROISelection = New ROIRegion With {
            .TopPercent = 0,
            .LeftPercent = 0,
            .WidthPercent = 1,
            .HeightPercent = 1
        }
    End Sub
    Private Sub btnSelectROI_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSelectROI.Click
        If _ROISelection Is Nothing OrElse _ROISelection.IsFullImage Then
            AdjustedROI = Nothing
        Else
            AdjustedROI = New ROIRegion()

            Dim nsx As Double = _ROISelection.LeftPercent
            Dim nsy As Double = _ROISelection.TopPercent
            Dim nw As Double = _ROISelection.WidthPercent
            Dim nh As Double = _ROISelection.HeightPercent
            Dim SrcWidth As Integer = _BackgroundImage.PixelWidth
            Dim SrcHeight As Integer = _BackgroundImage.PixelHeight

            ' VB copies ByRef property arguments back after the call, so AdjustedROI receives the
            ' pixel results.
            AdjustROI(nsx, nsy, nw, nh, SrcWidth, SrcHeight, AdjustedROI.LeftPercent, AdjustedROI.TopPercent,
                      AdjustedROI.WidthPercent, AdjustedROI.HeightPercent)
        End If
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click
        ' Clears the field without raising PropertyChanged; AdjustedROI keeps whatever it already
        ' held.
        _ROISelection = Nothing
        Me.Close()
    End Sub

    Private Sub AdjustROI(ByVal nsx As Double, ByVal nsy As Double, ByVal nw As Double, ByVal nh As Double, ByVal SrcWidth As Integer, ByVal SrcHeight As Integer,
ByRef asx As Double, ByRef asy As Double, ByRef aw As Double, ByRef ah As Double)
        ' Same test as IsFullImage, so from btnSelectROI it always passes. Example with SrcWidth
        ' 1920, nsx 0.1, nw 0.5: tsx 192 becomes 176, tw 960 stays 960, and 176 plus 960 fits in
        ' 1920.
        If nsx <> 0 OrElse nsy <> 0 OrElse nw <> 1 OrElse nh <> 1 Then
            Dim tsx As Integer = nsx * SrcWidth
            ' Takes x minus 8 down to a multiple of 16; Max stops small starts going negative, so
            ' 5 gives -3, then -16, then 0.
            tsx = Math.Max(0, (tsx - 8) >> 4 << 4)
            Dim tsy As Integer = nsy * SrcHeight
            tsy = Math.Max(0, (tsy - 8) >> 4 << 4)
            Dim tw As Integer = nw * SrcWidth
            ' Adding 8 before truncating rounds to the nearest multiple of 16; sizes under 8
            ' pixels become 0.
            tw = (tw + 8) >> 4 << 4
            ' Clips to the image edge; a clipped size need not be a multiple of 16.
            If tsx + tw > SrcWidth Then tw = SrcWidth - tsx
            Dim th As Integer = nh * SrcHeight
            th = (th + 8) >> 4 << 4
            If tsy + th > SrcHeight Then th = SrcHeight - tsy
            asx = tsx
            asy = tsy
            aw = tw
            ah = th
        End If
    End Sub

    Private Sub canvasMain_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles canvasMain.MouseDown
        Dim pos As Windows.Point = e.GetPosition(sender)

        ' A press starts a fresh zero-size selection at the pointer, as fractions of the canvas's
        ' rendered size.
        ROISelection = New ROIRegion With {
            .LeftPercent = pos.X / canvasMain.ActualWidth,
            .TopPercent = pos.Y / canvasMain.ActualHeight,
            .WidthPercent = 0,
            .HeightPercent = 0
        }

        _StartPoint = pos
        _IsMouseDown = True
    End Sub

    Private Sub canvasMain_MouseMove(sender As Object, e As MouseEventArgs) Handles canvasMain.MouseMove
        If _IsMouseDown Then
            ' Drag direction does not matter: from (300,200) to (100,50) on a 400 by 400 canvas
            ' gives Left 0.25, Top 0.125, Width 0.5, Height 0.375.
            Dim pos As Windows.Point = e.GetPosition(sender)

            ' The MouseDown point stays as one corner. A new instance is needed so the binding
            ' refreshes.
            ROISelection = New ROIRegion With {
                .LeftPercent = Math.Min(_StartPoint.X, pos.X) / canvasMain.ActualWidth,
                .TopPercent = Math.Min(_StartPoint.Y, pos.Y) / canvasMain.ActualHeight,
                .WidthPercent = Math.Abs(pos.X - _StartPoint.X) / canvasMain.ActualWidth,
                .HeightPercent = Math.Abs(pos.Y - _StartPoint.Y) / canvasMain.ActualHeight
            }
        End If
    End Sub

    Private Sub canvasMain_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles canvasMain.MouseUp
        ' Ends the drag; the last region from MouseMove remains, and a click without movement
        ' leaves a zero-size region.
        _IsMouseDown = False
    End Sub
End Class
