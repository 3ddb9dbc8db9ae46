' Provides an export menu for event monitor reports. Clicking the export button opens that
' button's context menu just below it, scaled by the plugin's display magnification. Each menu
' item raises OnHandleEventMonitorReport with a different Constants.ReportType. The control writes
' no report itself; whatever handles the event does the export for the type it receives.
Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class EventMonitorMenuReport
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "DECLARATIONS"

    ''' <summary>
    ''' Carries the chosen report type to subscribers, which do the actual export.
    ''' </summary>
    Public Event OnHandleEventMonitorReport(reportType As Constants.ReportType)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "FUNCTIONS"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ExportResults_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Starts at 1, an unscaled transform, before the SDK is asked for the current
        ' magnification.
        Dim _displayMagnification As Double = 1
        Plugin.PluginSDK.GetDisplayMagnification(_displayMagnification)
        CType(sender, Button).ContextMenu.IsEnabled = True
        CType(sender, Button).ContextMenu.PlacementTarget = CType(sender, Button)
        CType(sender, Button).ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        ' Scales both axes by the same factor, so a magnification of 1.5 draws the menu at 150%
        ' size. Placement target and mode are set before IsOpen so the menu opens below the
        ' button.
        CType(sender, Button).ContextMenu.LayoutTransform = New System.Windows.Media.ScaleTransform(_displayMagnification, _displayMagnification)
        CType(sender, Button).ContextMenu.IsOpen = True
    End Sub

    Private Sub ExportCSV_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' The plain CSV item maps to ReportType.Common rather than a type named for CSV.
        RaiseEvent OnHandleEventMonitorReport(Constants.ReportType.Common)
    End Sub

    Private Sub ExportHTML_Click(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent OnHandleEventMonitorReport(Constants.ReportType.Html)
    End Sub

    Private Sub ExportCSVPersonDate_Click(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent OnHandleEventMonitorReport(Constants.ReportType.PersonDate)
    End Sub

    Private Sub ExportCSVPersonTime_Click(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent OnHandleEventMonitorReport(Constants.ReportType.PersonTime)
    End Sub

    Private Sub ExportCSVCameraTime_Click(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent OnHandleEventMonitorReport(Constants.ReportType.CameraTime)
    End Sub

#End Region

End Class
