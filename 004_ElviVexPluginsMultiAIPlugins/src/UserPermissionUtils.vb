Imports VI_Library.Common

Public Class UserPermissionUtils
    ''' <summary>
    ''' Shared permission caches. Nothing means not loaded, and ResetPermissonUser returns them to
    ''' that state.
    ''' </summary>
    Public Shared AllPlaybackPermission As System.Collections.Generic.Dictionary(Of String, Boolean) = Nothing
    Public Shared AllLivePermission As System.Collections.Generic.Dictionary(Of String, Boolean) = Nothing
    Public Shared AllResourcesPermission As System.Collections.Generic.Dictionary(Of Integer, Boolean) = Nothing

    ''' <summary>
    ''' Returns False when the user lookup throws, so a failure counts as not admin.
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
    ''' Each cache is cleared before it is set to Nothing, so code still holding a reference sees it
    ''' empty.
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
