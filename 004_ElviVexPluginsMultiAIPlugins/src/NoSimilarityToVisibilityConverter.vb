' Collapses an element when the bound value has non-blank text, and shows it when the value is
' Nothing, empty or only whitespace. ToString is applied to any type, so a number such as 0 counts
' as text. This is the exact inverse of SimilarityToVisibilityConverter.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class NoSimilarityToVisibilityConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso value.ToString.Trim.Length > 0 Then
      Return Visibility.Collapsed
    End If

    Return Visibility.Visible
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
