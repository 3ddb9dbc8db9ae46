Imports System.Globalization
Imports System.Windows.Media
Imports System.Windows.Data

''' <summary>
''' Chooses a border color from a FilterBorderThicknessStyle. The None style hides the border, and
''' every other case draws it in one fixed color.
''' </summary>
Public Class ThicknessToColorConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' Only the None style becomes transparent. Any other style, a null value or a value of another
    ' type gets the #585780 brush.
    If value IsNot Nothing AndAlso value.GetType() Is GetType(Constants.FilterBorderThicknessStyle) Then
      Dim borderStyle As Constants.FilterBorderThicknessStyle = CType(value, Constants.FilterBorderThicknessStyle)
      Select Case borderStyle
        Case Constants.FilterBorderThicknessStyle.None
          ' This branch returns a String, whereas the fallthrough returns a Brush.
          Return "Transparent"
      End Select
    End If

    Return CType(New BrushConverter().ConvertFrom("#585780"), Brush)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
