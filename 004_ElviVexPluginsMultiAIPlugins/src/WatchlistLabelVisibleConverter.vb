' Shows a label only when the first bound value matches the ConverterParameter, ignoring case, and
' the second bound value is True.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class WatchlistLabelVisibleConverter
  Implements IMultiValueConverter

  Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

    If values IsNot Nothing AndAlso values.Length > 1 Then
      ' Needs a ConverterParameter and a first value that are not Nothing, because ToString is
      ' called on both. The UnsetValue check stops CBool from throwing while the second binding
      ' has no value. Example: ("Face", True) with the parameter "face" gives Visible.
      If values(0).ToString().ToLower.Equals(parameter.ToString().ToLower()) AndAlso values(1) IsNot DependencyProperty.UnsetValue AndAlso CBool(values(1)) Then
        Return Visibility.Visible
      End If
    End If

    Return Visibility.Collapsed
  End Function

  Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Return Enumerable.Repeat(System.Windows.Data.Binding.DoNothing, targetTypes.Length).ToArray()
  End Function
End Class
