' Stand-in for MahApps.Metro's ProgressRing: a dashed ring in the Foreground colour that turns while
' IsActive is True and is hidden while it is False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Namespace MahApps.Metro.Controls

    Public Class ProgressRing
        Inherits ContentControl

        Public Shared ReadOnly IsActiveProperty As DependencyProperty =
            DependencyProperty.Register("IsActive", GetType(Boolean), GetType(ProgressRing), New PropertyMetadata(True, AddressOf OnIsActiveChanged))

        Private ReadOnly _Turn As New RotateTransform()
        Private ReadOnly _Ring As New Ellipse With {
            .StrokeThickness = 4,
            .StrokeDashArray = New DoubleCollection({3.0, 1.5}),
            .RenderTransformOrigin = New Point(0.5, 0.5)}

        Public Sub New()
            Focusable = False
            IsTabStop = False
            _Ring.RenderTransform = _Turn
            _Ring.SetBinding(Shape.StrokeProperty, New Binding("Foreground") With {.Source = Me})
            Content = _Ring
            AddHandler Loaded, Sub(sender, e) UpdateRing()
            AddHandler Unloaded, Sub(sender, e) _Turn.BeginAnimation(RotateTransform.AngleProperty, Nothing)
        End Sub

        Public Property IsActive As Boolean
            Get
                Return CBool(GetValue(IsActiveProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsActiveChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, ProgressRing).UpdateRing()
        End Sub

        Private Sub UpdateRing()
            If IsActive Then
                _Ring.Visibility = Visibility.Visible
                Dim turn As New DoubleAnimation(0, 360, New Duration(TimeSpan.FromSeconds(1))) With {.RepeatBehavior = RepeatBehavior.Forever}
                _Turn.BeginAnimation(RotateTransform.AngleProperty, turn)
            Else
                _Ring.Visibility = Visibility.Collapsed
                _Turn.BeginAnimation(RotateTransform.AngleProperty, Nothing)
            End If
        End Sub
    End Class

End Namespace
