' Shows an element only when the bound mode number is zero or negative; any positive value
' collapses it.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class ModeDisplayListToVisibilityConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' CInt(Nothing) is 0, so a null value leaves the element Visible. CInt rounds fractional
    ' values: 0.4 becomes 0 and stays Visible, while 0.6 becomes 1 and collapses.
    If CInt(value) > 0 Then
      Return Visibility.Collapsed
    End If
    Return Visibility.Visible
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
