''' <summary>
''' The Genetec client module, this host's start on the client side: the host loads it on its
''' workspace, and Load registers the plug-in's pages (recording search, which registers the map
''' builders while it is active, and playback extension), the role config page and the download tray.
''' </summary>
Public Class GenetecClientModule
    Inherits Genetec.Sdk.Workspace.Module

    Public Overrides Sub Load()
        Workspace.Components.Register(New GenetecRecordingWorkspacePageDescriptor())
        Workspace.Components.Register(New GenetecPlaybackExtendWindowPageDescriptor())
        Workspace.Components.Register(New GenetecConfigPage())
        Dim tray As New DownloadTrayView()
        tray.Initialize(Workspace)
        Workspace.Components.Register(tray)
    End Sub

End Class
