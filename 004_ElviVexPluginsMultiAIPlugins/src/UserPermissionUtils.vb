' Keeps shared per-camera permission caches for the current host user. Playback and live are keyed
' by camera ID as text; resources are keyed by the integer ID. Each Get method rebuilds its cache
' from ASM300Service and returns it. ResetPermissonUser empties the caches and sets them to
' Nothing, so readers see Nothing until a Get method runs again.
Imports VI_Library.Common

Public Class UserPermissionUtils
    Public Shared AllPlaybackPermission As System.Collections.Generic.Dictionary(Of String, Boolean) = Nothing
    Public Shared AllLivePermission As System.Collections.Generic.Dictionary(Of String, Boolean) = Nothing
    Public Shared AllResourcesPermission As System.Collections.Generic.Dictionary(Of Integer, Boolean) = Nothing

    ''' <summary>
    ''' Returns False when the lookup throws, including when there is no current user.
    ''' </summary>
    Public Shared Function IsAdminUser() As Boolean
        Try
            Return ASM300Service.GetCurrentUser().IsAdmin
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads the playback and live caches, by camera ID, for the cameras the host makes available to
    ''' the current user; playback also needs the user's play right.
    ''' </summary>
    Public Shared Function GetAllCameraPermission() As Dictionary(Of String, Boolean)
        Dim user = ASM300Service.GetCurrentUser()
        AllPlaybackPermission = New Dictionary(Of String, Boolean)
        AllLivePermission = New Dictionary(Of String, Boolean)
        ' A Nothing camera list is treated as empty. A repeated camera ID overwrites its entry
        ' through the indexer instead of throwing.
        For Each camera In If(ASM300Service.GetCameras(), New List(Of ASM300Camera))
            ' With no current user, playback is False for every camera, while live is always True.
            AllPlaybackPermission(CStr(camera.CameraID)) = user IsNot Nothing AndAlso user.AllowRecorderControl
            AllLivePermission(CStr(camera.CameraID)) = True
        Next
        ' Only the playback dictionary is returned; the live cache is filled as a side effect.
        Return AllPlaybackPermission
    End Function

    ''' <summary>
    ''' Loads the resource cache: every camera the host makes available to the current user.
    ''' </summary>
    Public Shared Function GetAllResourcesPermission() As Dictionary(Of Integer, Boolean)
        AllResourcesPermission = New Dictionary(Of Integer, Boolean)
        For Each camera In If(ASM300Service.GetCameras(), New List(Of ASM300Camera))
            AllResourcesPermission(camera.CameraID) = True
        Next
        Return AllResourcesPermission
    End Function

    ''' <summary>
    ''' Clearing before dropping the reference also empties any dictionary a caller still holds from
    ''' an earlier Get call.
    ''' </summary>
    Public Shared Sub ResetPermissonUser()
        If Not AllPlaybackPermission Is Nothing Then
            AllPlaybackPermission.Clear()
            AllPlaybackPermission = Nothing
        End If

        If Not AllLivePermission Is Nothing Then
            AllLivePermission.Clear()
            AllLivePermission = Nothing
        End If

        If Not AllResourcesPermission Is Nothing Then
            AllResourcesPermission.Clear()
            AllResourcesPermission = Nothing
        End If

    End Sub

End Class
