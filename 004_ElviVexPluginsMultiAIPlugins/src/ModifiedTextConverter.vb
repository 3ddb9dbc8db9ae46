' Marks an item by its modification state. Edit shows "*", AddNew shows "+", and any other state
' or Nothing shows an empty string.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class ModifiedTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' The cast means the bound value must be a ModifiedType or a number convertible to it.
            Select Case CType(value, Constants.ModifiedType)
                Case Constants.ModifiedType.Edit
                    Return "*"
                Case Constants.ModifiedType.AddNew
                    Return "+"
                Case Else
            End Select
        End If
        ' Returns an empty string rather than Nothing, so the text target always receives a
        ' string.
        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
