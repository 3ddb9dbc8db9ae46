''' <summary>
''' Pairs a server name with the list of face watchlist entries returned by that server, so results
''' can be grouped per server. Both are plain properties with no change notification, and the list
''' stays Nothing until it is assigned.
''' </summary>
Public Class FaceWatchlistResponseItem

    Private _ServerName As String
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property

    Private _FaceWatchlistItems As List(Of SectionFaceGetResponseItem)
    Public Property FaceWatchlistItems() As List(Of SectionFaceGetResponseItem)
        Get
            Return _FaceWatchlistItems
        End Get
        Set(ByVal value As List(Of SectionFaceGetResponseItem))
            _FaceWatchlistItems = value
        End Set
    End Property
End Class
