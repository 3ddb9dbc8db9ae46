' Maps a Boolean binding value to a toast background brush for one-way WPF bindings. True gives
' one fixed color, while False or Nothing give the other.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class BackgroundToastConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing is tested first, so the Boolean cast only ever sees a real value.
        If value Is Nothing OrElse Not CType(value, Boolean) Then
            Return New BrushConverter().ConvertFrom("#611111")
        Else
            Return New BrushConverter().ConvertFrom("#26AD8D")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
