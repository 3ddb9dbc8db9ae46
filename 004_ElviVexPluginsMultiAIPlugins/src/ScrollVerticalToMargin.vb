' Reserves room on the right for a vertical scroll bar: a bound Visibility of Visible gives a
' right margin of 15, and Hidden, Collapsed or Nothing give zero.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class ScrollVerticalToMargin
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' Equals on the boxed enum compares both type and value, so only a Visibility value of Visible
    ' matches.
    If value IsNot Nothing AndAlso value.Equals(Visibility.Visible) Then
      Return New Thickness(0, 0, 15.0, 0)
    End If
    Return New Thickness(0, 0, 0, 0)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
