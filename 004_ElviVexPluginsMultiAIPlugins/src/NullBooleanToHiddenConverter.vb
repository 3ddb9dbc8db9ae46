''' <summary>
''' Hides the element (keeping its space) when the value is Nothing or False; shows it otherwise.
''' </summary>
Public Class NullBooleanToHiddenConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse (TypeOf value Is Boolean AndAlso Not CBool(value)) Then
            Return Visibility.Hidden
        End If
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
