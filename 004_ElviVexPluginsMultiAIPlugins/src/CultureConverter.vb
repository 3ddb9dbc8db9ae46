' Builds date-time format pattern strings from the current culture, for use as a string format.
' The bound value only decides whether a pattern is produced, and the date and time parts are
' joined by four spaces.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class CultureDateFormatConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing yields an empty pattern, and any other value gets the full pattern whatever its
        ' content.
        If value Is Nothing Then
            Return String.Empty
        End If
        ' Reads CultureInfo.CurrentCulture, not the culture argument that the binding passes in.
        Dim cultureFormat = CultureInfo.CurrentCulture.DateTimeFormat
        ' String.Intern makes repeated calls return one shared string instance.
        Return String.Intern(String.Format("{0}    {1}", cultureFormat.ShortDatePattern, cultureFormat.LongTimePattern))

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class CultureDateFormatNotHasSecondConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim cultureFormat = CultureInfo.CurrentCulture.DateTimeFormat
        ' A "tt" in the long time pattern marks a 12-hour clock, so the seconds-free form keeps
        ' AM/PM as "hh:mm tt" and otherwise uses "HH:mm". For example, a long time pattern of
        ' "h:mm:ss tt" yields the short date, four spaces, then "hh:mm tt".
        Dim cultureTime = If(cultureFormat.LongTimePattern.Contains("tt"), "hh:mm tt", "HH:mm")
        Return String.Intern(String.Format("{0}    {1}", cultureFormat.ShortDatePattern, cultureTime))

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
