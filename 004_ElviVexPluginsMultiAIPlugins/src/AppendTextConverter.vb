Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' One-way WPF converter that turns a bound value into parenthesized display text and never writes
''' anything back to the source.
''' </summary>
Public Class AppendTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' Wraps any non-null value in parentheses, so 5 becomes "(5)". ToString ignores
            ' the culture argument.
            Return String.Format("({0})", value.ToString())
        End If

        ' A null value returns an empty string instead of "()", so nothing is shown when the
        ' source is null.
        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
