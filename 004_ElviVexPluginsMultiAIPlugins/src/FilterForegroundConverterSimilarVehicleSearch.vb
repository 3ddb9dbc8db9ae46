' A True flag gives "#000000", and False or Nothing gives "#e5e5e5".
' FilterForegroundConverterSimilar uses these same two colours for its checked and fully-unchecked
' cases, so the two stay consistent only if they are edited together.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class FilterForegroundConverterSimilarVehicleSearch
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing AndAlso CBool(value) Then
      Return CType(New BrushConverter().ConvertFrom("#000000"), Brush)
    End If
    Return CType(New BrushConverter().ConvertFrom("#e5e5e5"), Brush)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
