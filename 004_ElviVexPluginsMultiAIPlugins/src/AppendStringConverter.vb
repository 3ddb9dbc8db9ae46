' One-way WPF converter that ignores the bound value and turns the converter parameter into a
' label with a trailing colon.
Imports System.Globalization
Imports System.Windows.Data

Public Class AppendStringConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Example: parameter "Speed" yields "Speed:". A missing or non-string parameter yields an
        ' empty string.
        If parameter IsNot Nothing AndAlso TypeOf parameter Is String Then
            Return [String].Format("{0}:", parameter.ToString())
        End If

        Return [String].Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
