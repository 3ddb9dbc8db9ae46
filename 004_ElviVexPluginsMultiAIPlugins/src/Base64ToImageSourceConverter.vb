''' <summary>
''' Gives an ImageSource for an image value: an ImageSource passes through, a Byte() or a Base64
''' string is decoded. Nothing or an empty string gives Nothing.
''' </summary>
Public Class Base64ToImageSourceConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is ImageSource Then
            Return value
        End If
        Dim bytes As Byte() = TryCast(value, Byte())
        If bytes Is Nothing AndAlso TypeOf value Is String AndAlso CStr(value).Length > 0 Then
            bytes = System.Convert.FromBase64String(CStr(value))
        End If
        If bytes Is Nothing Then
            Return Nothing
        End If
        Dim image As New BitmapImage()
        Using stream As New IO.MemoryStream(bytes)
            image.BeginInit()
            image.CacheOption = BitmapCacheOption.OnLoad
            image.StreamSource = stream
            image.EndInit()
        End Using
        image.Freeze()
        Return image
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
