' Picks a border background from an alarm's selection flag: True gives "#FFBCF00E", and False or
' Nothing gives "#FF807979". Brushes are parsed anew on every call, and a value CBool cannot
' convert, such as arbitrary text, throws InvalidCastException instead of falling back.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class SelectedAlarmToBackgroudBorderConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso CBool(value) Then
      Return CType(New BrushConverter().ConvertFrom("#FFBCF00E"), Brush)
    End If

    Return CType(New BrushConverter().ConvertFrom("#FF807979"), Brush)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
