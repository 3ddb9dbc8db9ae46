' Maps a Boolean to an opacity: True gives full opacity, and False or Nothing gives half opacity.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BooleanToOpacity : Implements IValueConverter
#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
    If value IsNot Nothing AndAlso CBool(value) Then
      ' The literals are boxed as Integer 1 and Double 0.5, so the two branches hand the binding
      ' engine values of different runtime types.
      Return 1
    End If
    Return 0.5
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region


End Class
