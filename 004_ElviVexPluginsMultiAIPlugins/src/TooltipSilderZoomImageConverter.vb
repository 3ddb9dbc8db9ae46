' Turns a zoom slider position into tooltip text taken from resource strings. Position 0 reads
' small, 2 reads large, and every other position, including 1 and Nothing, reads normal.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class TooltipSilderZoomImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' A Double from a slider is rounded by CType, so 1.6 counts as 2 and shows the large
            ' text. A value of 3 falls through to the normal text.
            Select Case CType(value, Integer)
                Case 0
                    Return My.Resources.DisplayTextSmall
                Case 2
                    Return My.Resources.DisplayTextLarge
                Case Else
                    Exit Select
            End Select
        End If

        Return My.Resources.DisplayTextNormal
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
