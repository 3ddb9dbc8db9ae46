' Hosts a PluginSetupControl inside the PluginSetup panel and closes this window when that control
' raises OnHandleCloseWindow.
Imports ElviVex.Plugins.FaceMatching.Common

Partial Public Class AdminSetupControl
    Inherits BaseWindow

    Private _PluginSetupControl As PluginSetupControl
    Public Sub New()
        Me.InitializeComponent()

        _PluginSetupControl = New PluginSetupControl
        Me.PluginSetup.Children.Add(_PluginSetupControl)

        AddHandler _PluginSetupControl.OnHandleCloseWindow, AddressOf WindowClosed
    End Sub

    Private Sub WindowClosed()
        ' Unhooking before Close drops the child control's handler reference back to this window.
        RemoveHandler _PluginSetupControl.OnHandleCloseWindow, AddressOf WindowClosed
        Me.Close()
    End Sub
End Class
