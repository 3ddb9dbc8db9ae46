' Makes an element Visible only when the bound mode equals exactly 1, and collapses it for every
' other value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class ModeDisplayTimelineToVisibilityConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' Paired with ModeDisplayListToVisibilityConverter: mode 1 shows this element and hides the
    ' list one, mode 0 does the reverse, and mode 2 collapses both.
    If CInt(value) = 1 Then
      Return Visibility.Visible
    End If
    Return Visibility.Collapsed
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
