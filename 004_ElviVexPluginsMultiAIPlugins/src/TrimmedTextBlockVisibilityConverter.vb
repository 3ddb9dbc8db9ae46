' Returns Visible only when the bound element's rendered width is smaller than the width its
' content asks for, which means the content is cut off.
Imports System.Globalization
Imports System.Windows.Data

Public Class TrimmedTextBlockVisibilityConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return Windows.Visibility.Collapsed
        End If

        Dim tb As Windows.FrameworkElement = DirectCast(value, Windows.FrameworkElement)
        ' Measuring with infinite space makes DesiredSize the full natural width. Comparing it to
        ' ActualWidth from the last layout detects clipping: for example, 80 against 120 gives
        ' Visible.
        tb.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Return If(tb.ActualWidth < tb.DesiredSize.Width, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
