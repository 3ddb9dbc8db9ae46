' Shows an element when the bound value's trimmed text is non-empty, and collapses it for Nothing,
' "" or whitespace; for example, a value of 0.85 shows it. This is the exact opposite of
' NoSimilarityToVisibilityConverter, so two elements bound to the same value through these
' converters are never both visible.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class SimilarityToVisibilityConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso value.ToString.Trim.Length > 0 Then
      Return Visibility.Visible
    End If

    Return Visibility.Collapsed
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
