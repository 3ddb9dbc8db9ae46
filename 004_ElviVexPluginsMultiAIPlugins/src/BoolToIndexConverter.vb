Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Turns a Boolean into an index value for a binding target. False forces the target back to index
''' 0, while True keeps whatever index it already holds.
''' </summary>
Public Class BoolToIndexConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' True returns Binding.DoNothing, which leaves the target index unchanged. False or null reset
    ' the index to 0.
    If value IsNot Nothing AndAlso CBool(value) Then
      Return System.Windows.Data.Binding.DoNothing
    End If

    Return 0
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    ' Every call returns DoNothing, so changes on the target are never written back to the source.
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
