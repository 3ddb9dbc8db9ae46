Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' True gives "#4DA69A". False or null gives "#999", the shorthand for "#999999".
''' </summary>
Public Class IconBorderColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value must be something VB can convert to Boolean; any other type raises an
        ' exception here instead of falling back to the grey brush.
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            ' A new BrushConverter parses the hex string on every call, so the brush is built
            ' again on each binding update.
            Return New BrushConverter().ConvertFrom("#4DA69A")
        End If

        Return New BrushConverter().ConvertFrom("#999")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Because this returns DoNothing, a two-way binding never pushes a colour back to its
        ' source.
        Return Binding.DoNothing
    End Function
End Class
