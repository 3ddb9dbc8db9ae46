' Supplies a border brush for a Boolean state: "#6464E6" for True and "#545295" for False or
' Nothing. The True colour is the same one that BooleanToColorConverter and
' CameraBorderColorConverter return for their active state, so changing it here alone makes those
' elements disagree.
Imports System.Globalization
Imports System.Windows.Media
Imports System.Windows.Data

Public Class BorderBrushConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso CBool(value) Then
      Return CType(New BrushConverter().ConvertFrom("#6464E6"), Brush)
    End If

    Return CType(New BrushConverter().ConvertFrom("#545295"), Brush)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
