' Picks a text brush from a Boolean flag: True gives "#04d419", and anything else, including
' Nothing, gives "#FFE3EE06". Both brushes are parsed through BrushConverter on every call, so
' each binding update creates a new Brush instance.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class BooleanToTextColorConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso CBool(value) Then
      Return CType(New BrushConverter().ConvertFrom("#04d419"), Brush)
    End If

    Return CType(New BrushConverter().ConvertFrom("#FFE3EE06"), Brush)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
