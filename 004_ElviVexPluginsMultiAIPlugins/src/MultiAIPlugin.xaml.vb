Imports System.Windows
Imports ASM300PluginSDK

Public Class MultiAIPlugin
    Public Sub New()
        Me.InitializeComponent()

        ' Plugin.PluginSDK is shared, so only the first control creates it, named VendorName_Name;
        ' later instances reuse it.
        If Plugin.PluginSDK Is Nothing Then
            Dim objPlugin As New Plugin
            Plugin.PluginSDK = New PluginSDKAPI($"{objPlugin.VendorName}_{objPlugin.Name}", objPlugin.VendorName) ' replace it with your plugin name
        End If
    End Sub

    ''' <summary>
    ''' Wired from XAML to bdEvent's MouseLeftButtonDown; the RoutedEventArgs parameter accepts the
    ''' mouse event args.
    ''' </summary>
    Private Sub EventMonitor_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Let's find the sub-plugin named "EventMonitorPlugin.dll". You should replace this by your sub-plugin name
            ' Enter the sub-plugin main form.
            Plugin.PluginSDK.RunSubPlugin("EventMonitorPlugin")
        Catch ex As Exception
            ' Failures are logged and swallowed, so a click never throws into the host UI.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub RecordingSearch_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles bdRecord.MouseLeftButtonDown
        Try
            ' Let's find the sub-plugin named "RecordingSearchPlugin.dll". You should replace this by your sub-plugin name
            ' Enter the sub-plugin main form.
            Plugin.PluginSDK.RunSubPlugin("RecordingSearchPlugin")
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
