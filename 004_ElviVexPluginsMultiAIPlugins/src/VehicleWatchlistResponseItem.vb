''' <summary>
''' Pairs a server name with the list of vehicle watchlist entries returned by that server, keeping
''' results grouped per server. Both are plain properties without change notification, and the list
''' is Nothing until it is assigned.
''' </summary>
Public Class VehicleWatchlistResponseItem
    Private _ServerName As String
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property

    Private _VehicleWatchlistItems As List(Of SectionVehicleGetResponseItem)
    Public Property VehicleWatchlistItems() As List(Of SectionVehicleGetResponseItem)
        Get
            Return _VehicleWatchlistItems
        End Get
        Set(ByVal value As List(Of SectionVehicleGetResponseItem))
            _VehicleWatchlistItems = value
        End Set
    End Property
End Class
