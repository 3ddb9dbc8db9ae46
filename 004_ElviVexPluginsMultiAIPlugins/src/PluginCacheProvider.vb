' Wraps the process-wide MemoryCache.Default in shared helpers for reading, storing and removing
' entries, including regex-based bulk removal. Set replaces any existing entry, keeps it for
' thirty days and refuses Nothing.
Imports System.Runtime.Caching
Imports System.Text.RegularExpressions

Public Class PluginCacheProvider
    Protected Shared ReadOnly Property Cache() As ObjectCache
        Get
            Return MemoryCache.Default
        End Get
    End Property

    Public Shared Function [Get](Of T)(ByVal key As String) As T
        ' A missing key gives Nothing, which CType turns into the default of T for value types,
        ' such as 0 for Integer.
        Return CType(Cache(key), T)
    End Function

    Public Shared Function [Set](ByVal key As String, data As Object) As Boolean
        Try

            If data Is Nothing Then
                Return False
            End If

            ' The old entry is removed first because ObjectCache.Add does not overwrite an
            ' existing key and would return False.
            If IsSet(key) Then
                Remove(key)
            End If

            Dim cacheItemPolicy As CacheItemPolicy = New CacheItemPolicy() With {
            .AbsoluteExpiration = DateTime.Now.AddDays(30)
            }
            Return Cache.Add(New CacheItem(key, data), cacheItemPolicy)

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End Try
    End Function

    Public Shared Function IsSet(ByVal key As String) As Boolean
        Return (Cache.Contains(key))
    End Function

    Public Shared Sub Remove(ByVal key As String)
        Cache.Remove(key)
    End Sub

    Public Shared Sub RemoveByPattern(ByVal pattern As String)
        ' The pattern matches anywhere in a key unless anchored, and case is ignored, so
        ' "^camera_" removes "Camera_1" but not "old_camera_1".
        Dim regex As Regex = New Regex(pattern, RegexOptions.Singleline Or RegexOptions.Compiled Or RegexOptions.IgnoreCase)
        Dim keysToRemove As List(Of String) = New List(Of String)()

        For Each keyValuePair In Cache
            If regex.IsMatch(keyValuePair.Key) Then
                keysToRemove.Add(keyValuePair.Key)
            End If
        Next

        For Each key In keysToRemove
            Remove(key)
        Next
    End Sub

    Public Shared Sub Clear()
        For Each keyValuePair In Cache
            Remove(keyValuePair.Key)
        Next
    End Sub
End Class
