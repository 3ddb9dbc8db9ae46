' Shows an element whenever its bound value exists, and collapses it when the value is Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class SectionToVisibleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Any non-null value counts, including False, zero or an empty string.
        If value IsNot Nothing Then
            Return Visibility.Visible
        End If
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
