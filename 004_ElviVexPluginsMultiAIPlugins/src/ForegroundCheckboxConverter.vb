Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' Colors checkbox text from a Boolean. True gives one fixed brush, and False or Nothing give
''' another.
''' </summary>
Public Class ForegroundCheckboxConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            Return New BrushConverter().ConvertFrom("#5855FF")
        End If
        ' This is the same fallback color that FilterForegroundConverter uses for its False case.
        Return New BrushConverter().ConvertFrom("#e5e5e5")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
