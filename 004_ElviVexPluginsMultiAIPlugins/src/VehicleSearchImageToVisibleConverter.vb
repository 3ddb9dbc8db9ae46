' Shows a bound element only when its image differs from the built-in VehicleIcon resource
' picture, comparing both as byte arrays from Utilities.ToBytes; Nothing or an identical image
' gives Collapsed. Conversion is one-way.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Public Class VehicleSearchImageToVisibleConverter
    Implements IValueConverter

    ' Method to convert the image to visibility
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' The default image bytes are rebuilt on every call.
            Dim dataDefault As Byte() = Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.VehicleIcon))
            ' A non-null value that is not a BitmapImage makes CType throw InvalidCastException.
            Dim areValuesEqual As Boolean = Linq.Enumerable.SequenceEqual(Utilities.ToBytes(CType(value, BitmapImage)), dataDefault)
            If Not areValuesEqual Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Binding.DoNothing leaves the source untouched.
        Return Binding.DoNothing
    End Function
End Class
