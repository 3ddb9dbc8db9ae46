' Holds fixed plug-in constants: a priority, an identifying GUID and an unset icon.
Imports System.Windows.Media.Imaging

Public Class PluginDefinitions
    Public Const Priority As Integer = 1500
    Public Shared ReadOnly PluginID As Guid = New Guid("1D671B92-E5E7-4EEA-A8B2-79B3D6E88888")
    Public Shared ReadOnly Icon As BitmapImage = Nothing
End Class
