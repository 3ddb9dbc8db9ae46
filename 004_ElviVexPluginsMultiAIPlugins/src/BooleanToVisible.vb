' Works as an inverted Boolean-to-Visibility: True collapses the element and False shows it.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BooleanToVisible
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' There is no null check here, but CBool(Nothing) is False in VB, so a null source makes the
    ' element Visible; a value that cannot be converted to Boolean throws instead.
    If CBool(value) Then
      Return Visibility.Collapsed
    End If
    Return Visibility.Visible
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
