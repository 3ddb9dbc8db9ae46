''' <summary>
''' Descriptor of the playback extension page: the recording page's category, name, icons and
''' privilege check, under its own page type.
''' </summary>
Public Class GenetecPlaybackExtendWindowPageDescriptor
    Inherits GenetecRecordingWorkspacePageDescriptor

    Public Overrides ReadOnly Property Type() As Guid
        Get
            Return New Guid("{6C0B2E1A-7D43-4F5E-9A8B-3E2D1C0F4B57}")
        End Get
    End Property

End Class
