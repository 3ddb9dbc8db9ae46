''' <summary>
''' Pairs a server name with the list of LPR watchlist entries returned by that server, so results
''' can be grouped per server. Both are plain properties with no change notification, and the list
''' stays Nothing until it is assigned.
''' </summary>
Public Class LPRWatchlistResponseItem
    Private _ServerName As String
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property

    Private _LPRWatchlistItems As List(Of SectionLPRGetResponseItem)
    Public Property LPRWatchlistItems() As List(Of SectionLPRGetResponseItem)
        Get
            Return _LPRWatchlistItems
        End Get
        Set(ByVal value As List(Of SectionLPRGetResponseItem))
            _LPRWatchlistItems = value
        End Set
    End Property
End Class
