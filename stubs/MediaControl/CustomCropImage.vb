' Stand-in for the maker's MediaControl.CustomCropImage: a crop-rectangle picker over an image. It shows
' Source with the Selection rectangle (in the control's own units) drawn over it; dragging with the left
' mouse button draws a new Selection inside the control, kept at width:height = Ratio when Ratio > 0.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace MediaControl

    Public Class CustomCropImage
        Inherits Grid

        Public Shared ReadOnly SourceProperty As DependencyProperty =
            DependencyProperty.Register("Source", GetType(ImageSource), GetType(CustomCropImage), New PropertyMetadata(Nothing, AddressOf OnSourceChanged))

        Public Shared ReadOnly RatioProperty As DependencyProperty =
            DependencyProperty.Register("Ratio", GetType(Double), GetType(CustomCropImage), New PropertyMetadata(0.0))

        Public Shared ReadOnly SelectionProperty As DependencyProperty =
            DependencyProperty.Register("Selection", GetType(Rect), GetType(CustomCropImage),
                                        New FrameworkPropertyMetadata(Rect.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectionChanged))

        Private ReadOnly _Image As New Image With {.Stretch = Stretch.Uniform}
        Private ReadOnly _Layer As New Canvas With {.Background = Brushes.Transparent, .ClipToBounds = True}
        Private ReadOnly _Frame As New Rectangle With {
            .Stroke = Brushes.White,
            .StrokeThickness = 1,
            .StrokeDashArray = New DoubleCollection({4.0, 2.0}),
            .IsHitTestVisible = False}
        Private _DragStart As Point?

        Public Sub New()
            Children.Add(_Image)
            _Layer.Children.Add(_Frame)
            Children.Add(_Layer)
            ShowSelection()
        End Sub

        Public Property Source As ImageSource
            Get
                Return CType(GetValue(SourceProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(SourceProperty, value)
            End Set
        End Property

        ''' <summary>Width:height the drawn selection keeps; 0 leaves it free.</summary>
        Public Property Ratio As Double
            Get
                Return CDbl(GetValue(RatioProperty))
            End Get
            Set(value As Double)
                SetValue(RatioProperty, value)
            End Set
        End Property

        Public Property Selection As Rect
            Get
                Return CType(GetValue(SelectionProperty), Rect)
            End Get
            Set(value As Rect)
                SetValue(SelectionProperty, value)
            End Set
        End Property

        Private Shared Sub OnSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, CustomCropImage)._Image.Source = CType(e.NewValue, ImageSource)
        End Sub

        Private Shared Sub OnSelectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, CustomCropImage).ShowSelection()
        End Sub

        Private Sub ShowSelection()
            Dim area = Selection
            If area.IsEmpty Then
                _Frame.Visibility = Visibility.Collapsed
                Return
            End If
            _Frame.Visibility = Visibility.Visible
            Canvas.SetLeft(_Frame, area.X)
            Canvas.SetTop(_Frame, area.Y)
            _Frame.Width = area.Width
            _Frame.Height = area.Height
        End Sub

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            _DragStart = e.GetPosition(_Layer)
            CaptureMouse()
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If _DragStart.HasValue AndAlso e.LeftButton = MouseButtonState.Pressed Then
                Selection = SelectionTo(e.GetPosition(_Layer))
            End If
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            If _DragStart.HasValue Then
                ReleaseMouseCapture()
            End If
        End Sub

        Protected Overrides Sub OnLostMouseCapture(e As MouseEventArgs)
            MyBase.OnLostMouseCapture(e)
            _DragStart = Nothing
        End Sub

        ''' <summary>The rectangle from the drag start to the given point, inside the control and at Ratio.</summary>
        Private Function SelectionTo(current As Point) As Rect
            Dim start = _DragStart.Value
            Dim x = Math.Max(0, Math.Min(current.X, ActualWidth))
            Dim y = Math.Max(0, Math.Min(current.Y, ActualHeight))
            Dim width = Math.Abs(x - start.X)
            Dim height = Math.Abs(y - start.Y)
            If Ratio > 0 Then
                ' The shorter side sets the size, so the rectangle stays within what was dragged.
                If width / Ratio > height Then
                    width = height * Ratio
                Else
                    height = width / Ratio
                End If
            End If
            Dim left = If(x < start.X, start.X - width, start.X)
            Dim top = If(y < start.Y, start.Y - height, start.Y)
            Return New Rect(left, top, width, height)
        End Function
    End Class

End Namespace
