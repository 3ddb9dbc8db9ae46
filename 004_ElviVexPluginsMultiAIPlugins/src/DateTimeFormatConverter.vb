''' <summary>
''' Formats a date with the format string Format under the current culture, e.g. "d" for the date
''' part and "t" for the short time. Nothing gives an empty string.
''' </summary>
Public Class DateTimeFormatConverter
    Implements IValueConverter

    Public Property Format As String

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return String.Empty
        End If
        Return CDate(value).ToString(Format, Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
