' Turns a Boolean into a button margin. True sets a right margin of -10, which extends the element
' 10 units past its right slot, and False or Nothing give zero margin.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BooleanToMarginButtonConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso CType(value, Boolean) Then
            Return New Thickness(0, 0, -10, 0)
        Else
            Return New Thickness(0, 0, 0, 0)
        End If
    End Function

    ''' <summary>
    ''' Binding.DoNothing means a two-way binding never writes back to the source.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
