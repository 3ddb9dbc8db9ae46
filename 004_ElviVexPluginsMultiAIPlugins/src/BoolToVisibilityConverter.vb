''' <summary>
''' True shows the element and False or Nothing collapses it. A ConverterParameter of False
''' (Boolean or text) turns the rule round. ConvertBack gives the Boolean back under the same rule.
''' </summary>
Public Class BoolToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim shown As Boolean = TypeOf value Is Boolean AndAlso CBool(value)
        Return If(shown = IsDirect(parameter), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return (TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible) = IsDirect(parameter)
    End Function

    Private Shared Function IsDirect(parameter As Object) As Boolean
        Return parameter Is Nothing OrElse Not String.Equals(parameter.ToString(), "False", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
