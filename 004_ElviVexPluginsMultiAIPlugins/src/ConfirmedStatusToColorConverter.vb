' Colours a confirmation status string. Select Case tries the localized new-status text first,
' which gives "#e5e5e5", then the literal "unchecked", which gives "#ffff00". Non-strings, Nothing
' and any other text also get "#e5e5e5".
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ConfirmedStatusToColorConverter
  Implements IValueConverter

#Region "Implement IValueConverter"


  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso value.GetType() Is GetType(String) Then
      Select Case value.ToString
        ' The first matching Case wins, so if the new-status resource text were "unchecked", the
        ' "#ffff00" brush would never be returned.
        Case My.Resources.DisplayTextNotificationStatusNew
          Return CType(New BrushConverter().ConvertFrom("#e5e5e5"), Brush)
        Case "unchecked"
          Return CType(New BrushConverter().ConvertFrom("#ffff00"), Brush)

      End Select
    End If
    Return CType(New BrushConverter().ConvertFrom("#e5e5e5"), Brush)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
