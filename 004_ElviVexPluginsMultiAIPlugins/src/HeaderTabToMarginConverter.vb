' Two one-way converters position a header tab by its title text. The margin converter pushes the
' people watchlists tab 150 units in from the left. The alignment converter puts that tab on the
' right, the face watchlists tab in the center and all others on the left. Both compare against
' resource strings read at call time.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class HeaderTabToMarginConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The type check sends non-string values to the zero margin instead of converting them to
        ' text.
        If value IsNot Nothing AndAlso TypeOf (value) Is String AndAlso CType(value, String) = My.Resources.PeopleWatchlistsTabTitle Then
            Return New Thickness(150, 0, 0, 0)
        End If

        Return New Thickness(0)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

Public Class HeaderTabToHorizontalAlignmentConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing or a non-string value falls through to Left.
        If value IsNot Nothing AndAlso TypeOf (value) Is String Then
            Select Case CType(value, String)
                Case My.Resources.PeopleWatchlistsTabTitle
                    Return HorizontalAlignment.Right
                Case My.Resources.FaceWatchlistsTabTitle
                    Return HorizontalAlignment.Center
                Case Else
            End Select
        End If

        Return HorizontalAlignment.Left
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
