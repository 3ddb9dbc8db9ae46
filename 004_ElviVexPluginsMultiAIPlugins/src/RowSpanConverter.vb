' Sets a grid row span from a Boolean. True spans three rows, and False or Nothing span one.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class RowSpanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            ' Returned as a boxed Integer to match the Integer type of Grid.RowSpan.
            Return 3
        Else
            Return 1
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
