' Turns a Boolean into an icon border. True draws a uniform 2-unit border, and False or Nothing
' remove it.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class IconBorderThicknessConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The Nothing check runs first, so the Boolean cast is never given a null.
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            Return New Thickness(2)
        End If

        Return New Thickness(0)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
