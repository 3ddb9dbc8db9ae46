' Negates a Boolean, returning False for True and True for False.
Imports System.Globalization
Imports System.Windows.Data

Public Class IsDisableChecboxSimilarColor
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' CBool(Nothing) is False in VB, so a null value returns True. A value that cannot be
    ' converted throws InvalidCastException.
    If CBool(value) Then
      Return False
    End If
    Return True
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
