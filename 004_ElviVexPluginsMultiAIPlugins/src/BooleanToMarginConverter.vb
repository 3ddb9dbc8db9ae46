' Turns a Boolean into a margin that keeps 10 on the left and right and moves the other 10 between
' top and bottom: True gives (10,0,10,10), and False or Nothing gives (10,10,10,0).
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class BooleanToMarginConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  ''' <summary>
  ''' Thickness arguments are in left, top, right, bottom order.
  ''' </summary>
  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso CBool(value) Then
      Return New Thickness(10, 0, 10, 10)
    End If

    Return New Thickness(10, 10, 10, 0)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
