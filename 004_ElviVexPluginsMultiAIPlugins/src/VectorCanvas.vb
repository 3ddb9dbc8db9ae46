''' <summary>
''' Draws a detection box over a thumbnail (LiveEventResultControl.xaml): Box is in the pixels of
''' Source, ImageRatio scales it to the shown size (0: fit Source into the element, as the Image
''' under it does), and the box is stroked in Foreground at StrokeThickness.
''' </summary>
Public Class VectorCanvas
    Inherits FrameworkElement

    Public Shared ReadOnly SourceProperty As DependencyProperty = DependencyProperty.Register("Source", GetType(ImageSource), GetType(VectorCanvas), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly ImageRatioProperty As DependencyProperty = DependencyProperty.Register("ImageRatio", GetType(Double), GetType(VectorCanvas), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly BoxProperty As DependencyProperty = DependencyProperty.Register("Box", GetType(Rect), GetType(VectorCanvas), New FrameworkPropertyMetadata(Rect.Empty, FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly ForegroundProperty As DependencyProperty = DependencyProperty.Register("Foreground", GetType(Brush), GetType(VectorCanvas), New FrameworkPropertyMetadata(Brushes.Red, FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly StrokeThicknessProperty As DependencyProperty = DependencyProperty.Register("StrokeThickness", GetType(Double), GetType(VectorCanvas), New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property Source As ImageSource
        Get
            Return CType(GetValue(SourceProperty), ImageSource)
        End Get
        Set(value As ImageSource)
            SetValue(SourceProperty, value)
        End Set
    End Property

    Public Property ImageRatio As Double
        Get
            Return CDbl(GetValue(ImageRatioProperty))
        End Get
        Set(value As Double)
            SetValue(ImageRatioProperty, value)
        End Set
    End Property

    Public Property Box As Rect
        Get
            Return CType(GetValue(BoxProperty), Rect)
        End Get
        Set(value As Rect)
            SetValue(BoxProperty, value)
        End Set
    End Property

    Public Property Foreground As Brush
        Get
            Return CType(GetValue(ForegroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(ForegroundProperty, value)
        End Set
    End Property

    Public Property StrokeThickness As Double
        Get
            Return CDbl(GetValue(StrokeThicknessProperty))
        End Get
        Set(value As Double)
            SetValue(StrokeThicknessProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        If Source Is Nothing OrElse Box.IsEmpty OrElse Source.Width <= 0 OrElse Source.Height <= 0 Then Return
        Dim ratio = ImageRatio
        If ratio <= 0 Then ratio = Math.Min(ActualWidth / Source.Width, ActualHeight / Source.Height)
        ' The image is centred in the element, so the box is moved by the same margin.
        Dim left = (ActualWidth - Source.Width * ratio) / 2 + Box.X * ratio
        Dim top = (ActualHeight - Source.Height * ratio) / 2 + Box.Y * ratio
        drawingContext.DrawRectangle(Nothing, New Pen(Foreground, StrokeThickness), New Rect(left, top, Box.Width * ratio, Box.Height * ratio))
    End Sub
End Class
