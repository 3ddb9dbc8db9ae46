' Draws a 1-unit border on all sides when the bound error flag is True, and removes it otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class UIHasErrorToThicknessConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' value = True compares the Object with True through VB's late-bound operators. AndAlso tests
    ' for Nothing first, and both Nothing and False give a zero Thickness.
    If value IsNot Nothing AndAlso value = True Then
      Return New Thickness(1)
    Else
      Return New Thickness(0)
    End If
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
