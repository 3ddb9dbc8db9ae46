' Shows an element only when the bound BitmapImage matches neither the PeopleRegister nor the
' PeopleRegisterRev resource image, compared byte for byte.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports ElviVex.Plugins.FaceMatching.Common

Public Class ImageWatchListToVisibleConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing Then
      ' Each call re-encodes both resource bitmaps through BaseViewModel.BitmapToImageSource and
      ' Utilities.ToBytes. The match therefore depends on those helpers giving the same bytes for
      ' a resource as for the bound image.
      Dim imageCheckedCompare = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegisterRev))
      ' The value must be a BitmapImage; for any other type, CType throws InvalidCastException.
      Dim imageCheckCurrent = Utilities.ToBytes(CType(value, BitmapImage))
      Dim imageUnCheckCompare = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegister))

      ' Visible needs a mismatch against both images. Matching either one, or a null value,
      ' collapses the element.
      If Not imageCheckedCompare.SequenceEqual(imageCheckCurrent) AndAlso Not imageUnCheckCompare.SequenceEqual(imageCheckCurrent) Then
        Return Visibility.Visible
      End If
    End If
    Return Visibility.Collapsed
  End Function


  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region
End Class
