' Chooses a font size from the plugin workspace type. The camera info and event monitor workspaces
' get 12, and every other workspace, as well as Nothing, gets 16.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class FontsizeCameraConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' Assigning the Object straight to the enum relies on implicit conversion, so the
            ' bound value must be the enum or a compatible number.
            Dim workspaceType As Constants.PluginWorkspaceType = value
            Select Case workspaceType
                Case Constants.PluginWorkspaceType.CameraInfo, Constants.PluginWorkspaceType.EventMonitor
                    Return 12.0
                Case Else
                    Exit Select
            End Select
        End If
        ' Returned as a Double because FontSize is a Double property.
        Return 16.0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
