' Picks a foreground brush from a Boolean. An explicit False gives "#FF9E9393", while True and
' Nothing both give "#FFFFFFFF", so a null or unbound source looks the same as True.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class BooleanToForegroundConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso Not CBool(value) Then
      Return CType(New BrushConverter().ConvertFrom("#FF9E9393"), Brush)
    End If

    Return CType(New BrushConverter().ConvertFrom("#FFFFFFFF"), Brush)
  End Function

  ''' <summary>
  ''' Reverse conversion is not supported, and Binding.DoNothing leaves the source unchanged.
  ''' </summary>
  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
