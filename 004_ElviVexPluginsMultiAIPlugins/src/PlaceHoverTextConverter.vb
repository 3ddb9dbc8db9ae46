' Hides placeholder content once the bound value is a non-empty String.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class PlaceHoverTextConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' Unlike the blank-text converters, whitespace counts as text here: "  " collapses the
    ' element. Nothing, "" or a non-String value such as a number leave it Visible.
    If value IsNot Nothing AndAlso value.GetType() Is GetType(String) AndAlso Not String.IsNullOrEmpty(CStr(value)) Then
      Return Visibility.Collapsed
    End If

    Return Visibility.Visible
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
