Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' CameraInfo and EventMonitor workspaces get a minimum height of 30. Other workspace types and
''' null get 60.
''' </summary>
Public Class MinHeightCameraConverter
    Implements IValueConverter

    ''' <summary>
    ''' Both results are Double literals (30.0 and 60.0) so that they fit a height target such as
    ''' MinHeight.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' This implicit narrowing from Object to the enum converts at run time, so a boxed
            ' value that VB cannot turn into the enum raises an exception here.
            Dim workspaceType As Constants.PluginWorkspaceType = value
            Select Case workspaceType
                Case Constants.PluginWorkspaceType.CameraInfo, Constants.PluginWorkspaceType.EventMonitor
                    Return 30.0
                ' Every other enum member leaves the Select empty and falls through to the shared
                ' 60 default, the same result as null.
                Case Else
            End Select
        End If
        Return 60.0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
