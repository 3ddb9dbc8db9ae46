' Returns an image size as a Double: an explicit False gives 88.0, while True and Nothing both
' give 98.0.
Imports System.Globalization
Imports System.Windows.Data

Public Class ImageSizeConverter
  Implements IValueConverter

#Region "Implement IValueConverter"


  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' The branch tests for False rather than True, so a missing value gets the larger size. The
    ' Double literals match the Double type of WPF Width and Height.
    If value IsNot Nothing AndAlso Not CBool(value) Then
      Return 88.0
    Else
      Return 98.0
    End If

  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
