' Picks a button background brush from a Boolean. True selects one fixed brush, and anything else,
' including Nothing, selects the other.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ButtonBackgroundConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Each call parses the hex string into a new brush, so separate elements never share a
        ' brush instance.
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            Return New BrushConverter().ConvertFrom("#6464E6")
        End If

        Return New BrushConverter().ConvertFrom("#585780")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
