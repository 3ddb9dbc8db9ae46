' Two one-way converters map whole numbers to fixed brushes. Nothing or an unmatched value gets a
' shared fallback brush. The first converter keys on a small set of indexes, and the second keys
' only on 0 and 100.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class IndexToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' For example, 3 returns the same brush as 0, 12 the same brush as 2, and 7 falls
            ' through to the fallback below.
            Select Case CType(value, Integer)
                Case 0, 3
                    Return New BrushConverter().ConvertFrom("#9C617D")
                ' Case 1 has no body, so it leaves the Select and gets the fallback brush like any
                ' unlisted index.
                Case 1
                Case 2, 12
                    Return New BrushConverter().ConvertFrom("#D71471")
            End Select
        End If

        Return New BrushConverter().ConvertFrom("#D64D8F")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

Public Class IntegerToColorInformationConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' Only exactly 0 and 100 get their own brushes, so a value such as 50 falls through to
            ' the fallback.
            Select Case CType(value, Integer)
                Case 0
                    Return New BrushConverter().ConvertFrom("#9C617D")
                Case 100
                    Return New BrushConverter().ConvertFrom("#D71471")
            End Select
        End If

        Return New BrushConverter().ConvertFrom("#D64D8F")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
