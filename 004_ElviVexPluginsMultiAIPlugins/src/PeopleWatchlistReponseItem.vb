''' <summary>
''' Pairs a server name with the list of people watchlist entries returned by that server, keeping
''' results grouped per server. Both are plain properties without change notification, and the list
''' is Nothing until it is assigned.
''' </summary>
Public Class PeopleWatchlistReponseItem
    Private _ServerName As String
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property

    Private _PeopleWatchlistItems As List(Of SectionPeopleGetResponseItem)
    Public Property PeopleWatchlistItems() As List(Of SectionPeopleGetResponseItem)
        Get
            Return _PeopleWatchlistItems
        End Get
        Set(ByVal value As List(Of SectionPeopleGetResponseItem))
            _PeopleWatchlistItems = value
        End Set
    End Property
End Class
