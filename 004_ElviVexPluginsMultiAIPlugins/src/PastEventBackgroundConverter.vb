Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' True gives the darker "#111", the three-digit form of "#111111". False or null gives
''' "#292929".
''' </summary>
Public Class PastEventBackgroundConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value must be convertible to Boolean; any other type raises an exception on CType
        ' instead of getting the default background.
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            Return New BrushConverter().ConvertFrom("#111")
        End If

        ' Both a non-null False and a null value reach this line, so they share the lighter
        ' background.
        Return New BrushConverter().ConvertFrom("#292929")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' DoNothing keeps this converter one-way, so no background is written back to the source.
        Return Binding.DoNothing
    End Function
End Class
