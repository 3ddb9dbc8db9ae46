' Hides an element when either of two bound Boolean flags is True, and shows it otherwise. In
' effect it is a NOR of the two flags mapped to visibility.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class MultiBooleanToVisibleConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' With fewer than two values, the element stays visible.
        If values IsNot Nothing AndAlso values.Length > 1 Then
            ' UnsetValue is supplied while a source binding is unresolved, and it counts as False
            ' here. The element therefore stays visible until one of the flags actually becomes
            ' True.
            If (values(0) IsNot DependencyProperty.UnsetValue AndAlso CType(values(0), Boolean)) OrElse (values(1) IsNot DependencyProperty.UnsetValue AndAlso CType(values(1), Boolean)) Then
                Return Visibility.Collapsed
            End If
        End If
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Enumerable.Repeat(Binding.DoNothing, targetTypes.Length).ToArray()
    End Function
End Class
