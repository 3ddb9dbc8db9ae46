' Turns a Boolean flag into a background: True gives a brush parsed from "#6464E6", while False or
' Nothing gives the plain string "Transparent" instead of a Brush object.
Imports System.Globalization
Imports System.Windows.Media
Imports System.Windows.Data

Public Class BooleanToColorConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' CBool runs only after the null test, and a value VB cannot convert to Boolean, such as the
    ' text "abc", throws InvalidCastException.
    If value IsNot Nothing AndAlso CBool(value) Then
      Return CType(New BrushConverter().ConvertFrom("#6464E6"), Brush)
    End If

    Return "Transparent"
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
