Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
''' <summary>
''' Picks one of two dark background brushes from an integer, which gives alternating rows or items
''' a striped look.
''' </summary>
Public Class ItemBackgroundConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' Alternates by parity. Even values, including 0, get #111, while odd values, negative odd
    ' ones and null get #292929.
    If value IsNot Nothing AndAlso CInt(value) Mod 2 = 0 Then
      ' A new BrushConverter parses the color string on every call, and #111 is the three-digit
      ' shorthand for #111111.
      Return CType(New BrushConverter().ConvertFrom("#111"), Brush)
    End If

    Return CType(New BrushConverter().ConvertFrom("#292929"), Brush)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
