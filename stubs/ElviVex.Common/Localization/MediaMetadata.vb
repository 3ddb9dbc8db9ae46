' Stand-in for the maker's ElviVex.Media.Localization.MediaMetadata: the snapshot window's tooltips
' (its other texts come from the plug-in's own resources).
Namespace ElviVex.Media.Localization

    Public NotInheritable Class MediaMetadata
        Public Shared ReadOnly Property Snapshot_ClipboardToolTip As String = "Copy the snapshot to the clipboard"
        Public Shared ReadOnly Property Snapshot_FileToolTip As String = "Save the snapshot to a file"
        Public Shared ReadOnly Property Snapshot_PrintTooltip As String = "Print the snapshot"
        Public Shared ReadOnly Property SnapshotFullImageToolTip As String = "Take the whole image"
        Public Shared ReadOnly Property SnapshotSelectedAreaToolTip As String = "Take only the area selected on the image"
    End Class

End Namespace
