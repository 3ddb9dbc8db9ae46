' Computes a minimum height from a workspace type in slot 0 and a base height in slot 1. Recording
' search subtracts 9 from the base, event monitor subtracts 19, and any other case returns a fixed
' 190.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class MinHeightConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' GetType requires an actual enum instance in slot 0, so a boxed integer does not pass and
        ' gets 190.
        If values IsNot Nothing AndAlso values.Length > 1 AndAlso values(0).GetType() Is GetType(Constants.PluginWorkspaceType) Then
            Dim workspaceType = values(0)
            Select Case workspaceType
                Case Constants.PluginWorkspaceType.RecordingSearch
                    ' For example, a base of 400 gives 391 here and 381 for the event monitor.
                    Return CType(values(1), Double) - 9
                Case Constants.PluginWorkspaceType.EventMonitor
                    Return CType(values(1), Double) - 19
                Case Else
            End Select
        End If
        Return 190.0
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Enumerable.Repeat(Binding.DoNothing, targetTypes.Length).ToArray()
    End Function
End Class
