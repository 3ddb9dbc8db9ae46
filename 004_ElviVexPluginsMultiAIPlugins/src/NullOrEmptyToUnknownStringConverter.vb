' Passes non-blank text through and substitutes the unknown-gender display resource otherwise.
Imports System.Globalization
Imports System.Windows.Data

Public Class NullOrEmptyToUnknownStringConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' The test trims, but the untrimmed ToString is what gets returned, so " 42 " stays " 42 ".
    ' Nothing, "" and "   " all become the resource text.
    If value IsNot Nothing AndAlso value.ToString.Trim.Length > 0 Then
      Return value.ToString
    End If

    Return My.Resources.DisplayTextGenderUnknow
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
