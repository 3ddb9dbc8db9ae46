' Gives a 1-unit right border to elements whose bound text equals one of three resource strings,
' and no border otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class FaceEventBorderConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' The titles are read from My.Resources on each call, so the match follows their
            ' current values. Nothing and unmatched text both reach the zero thickness below.
            Select Case CType(value, String)
                Case My.Resources.DisplayTextWatchlistFaceAlarmEvent, My.Resources.PeopleWatchlistsTabTitle, My.Resources.FaceWatchlistsTabTitle
                    Return New Thickness(0, 0, 1, 0)
                Case Else
            End Select
        End If

        Return New Thickness(0)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
