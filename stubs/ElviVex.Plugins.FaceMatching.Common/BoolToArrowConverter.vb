' Stand-in for the maker's BoolToArrowConverter: tells which way a drop-down arrow points for an open
' (True) or closed (False) popup. With the parameter 'Vertical' the arrow points up while the popup is
' open: the result is True for up and False for down.
Imports System.Globalization
Imports System.Windows.Data

Namespace ElviVex.Plugins.FaceMatching.Common

    Public Class BoolToArrowConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim isOpen As Boolean = value IsNot Nothing AndAlso CBool(value)
            If String.Equals(CStr(parameter), "Vertical", StringComparison.OrdinalIgnoreCase) Then
                Return isOpen
            End If
            Return Binding.DoNothing
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

End Namespace
