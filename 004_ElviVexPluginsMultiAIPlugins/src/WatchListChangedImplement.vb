' Holds the current RecordingSearchControl and relays its watchlist changes as this workspace's
' own event. WatchlistCameraItem is a plain record that links a camera to its server and its
' multi-AI server name.
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.MultiAIPlugins.ResponseWrapper.ResponseModel

Partial Public Class PluginRecordingWorkspace

    Private _RecordingSearch As RecordingSearchControl
    Public Event OnFaceWatchlistDataChanged(ByVal matchingListId As String, ByVal serverName As String)
    Public Sub FaceWatchlistDataChanged(ByVal matchingListId As String, ByVal serverName As String)
        RaiseEvent OnFaceWatchlistDataChanged(matchingListId, serverName)
    End Sub

End Class

Public Class WatchlistCameraItem
    Public Property CameraId As String
    Public Property ServerId As String
    Public Property MultiAIServerName As String

End Class
