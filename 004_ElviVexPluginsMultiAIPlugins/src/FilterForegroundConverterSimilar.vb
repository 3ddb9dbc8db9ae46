' Computes a foreground brush from two bound Booleans: index 0 is read as the checkbox state and
' index 1 as the field-binding state.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class FilterForegroundConverterSimilar
  Implements IMultiValueConverter

#Region "Implement IValueConverter"
  Private Function Convert(values As Object(), targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
    Dim CheckBoxChecked = CBool(values(0))
    Dim FieldBindingChecked = CBool(values(1))
    ' Cases: a checked checkbox gives "#000000" whatever index 1 holds; unchecked with index 1
    ' True gives "#7e7e7e"; both False gives "#e5e5e5". Nothing converts to False, but fewer than
    ' two values throws IndexOutOfRangeException.
    If FieldBindingChecked And Not CheckBoxChecked Then
      Return CType(New BrushConverter().ConvertFrom("#7e7e7e"), Brush)
    ElseIf Not FieldBindingChecked And Not CheckBoxChecked Then
      Return CType(New BrushConverter().ConvertFrom("#e5e5e5"), Brush)
    Else
      If CheckBoxChecked Then
        Return CType(New BrushConverter().ConvertFrom("#000000"), Brush)
      Else
        Return CType(New BrushConverter().ConvertFrom("#7e7e7e"), Brush)
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns Nothing rather than an array of per-target values.
  ''' </summary>
  Private Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Return Nothing
  End Function
#End Region

End Class
