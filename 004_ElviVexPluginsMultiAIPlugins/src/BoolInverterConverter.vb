' Negates a Boolean binding value for one-way bindings. Any other input type yields Nothing
' instead of a converted result.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BoolInverterConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The exact type check stops CBool from converting strings or numbers, so the text "True"
        ' returns Nothing rather than False.
        If TypeOf (value) Is Boolean Then
            Return Not CBool(value)
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
