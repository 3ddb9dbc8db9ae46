' Maps a bound flag to a width: 300 when the value converts to True, and 140 otherwise.
Imports System.Globalization
Imports System.Windows.Data

Public Class MaxWidthConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null value short-circuits to 140. A non-null value that CBool cannot convert throws.
        If value IsNot Nothing AndAlso CBool(value) Then
            Return 300.0
        End If
        Return 140.0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
