Imports System.Windows
Imports ElviVex.Media.Log

Partial Public Class App

    ' The markup compiler writes InitializeComponent without its Implements clause when the
    ' Application sets StartupUri; this joins it to IComponentConnector.
    Private Sub IComponentConnector_InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        InitializeComponent()
    End Sub

End Class
