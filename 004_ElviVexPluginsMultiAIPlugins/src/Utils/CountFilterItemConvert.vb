Namespace Utils
    ''' <summary>
    ''' The number of selected filter items for display; Nothing counts as 0. The view's
    ''' StringFormat puts it in brackets.
    ''' </summary>
    Public Class CountFilterItemConvert
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Return If(value, 0)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class
End Namespace
