' Converts a bound number, parsed from its string form, into that number minus a fixed 490.
Imports System.Globalization
Imports System.Windows.Data

Public Class MapWrapPanelConverter
    Implements IValueConverter
    Private Const Buffer As Integer = 490

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Example: 1200 becomes 710.0. Parsing uses the current culture, and a null value throws.
        Return [Double].Parse(value.ToString()) - Buffer
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
