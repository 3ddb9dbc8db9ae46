' One-way converter that shows a bound date as short date plus long time, always using the current
' culture rather than the culture argument.
Imports System.Globalization
Imports System.Windows.Data

Public Class DateItemConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            Dim dateTimeFormatInfo As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            ' For en-US this builds "M/d/yyyy h:mm:ss tt". The pattern is rebuilt on every call.
            Dim timeFormat As [String] = [String].Intern(DirectCast(System.String.Format("{0} {1}", dateTimeFormatInfo.ShortDatePattern, dateTimeFormatInfo.LongTimePattern), String))
            Return CDate(value).ToString(timeFormat)
        Else
            ' A null value leaves the target unchanged instead of showing text.
            Return Binding.DoNothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
