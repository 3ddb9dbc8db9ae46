' Supplies the background and foreground brushes of a filter control from the same Boolean state.
' True selects one pair of fixed colors, and False or Nothing select the other pair. Binding both
' converters to one property keeps the two brushes in step, and both are one-way.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class FilterBackgroundConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a value that converts to True picks this brush, and Nothing skips the cast
        ' entirely.
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            Return New BrushConverter().ConvertFrom("#292929")
        End If

        Return New BrushConverter().ConvertFrom("#6B2B5D")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

Public Class FilterForegroundConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' This True case pairs with the background converter's True case above, so changing one
        ' color usually means checking the other.
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            Return New BrushConverter().ConvertFrom("#7e7e7e")
        End If
        Return New BrushConverter().ConvertFrom("#e5e5e5")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
