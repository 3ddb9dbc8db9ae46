Partial Public Class Constants
    ''' <summary>
    ''' The watchlist editor field whose change is written into the selected watchlist item. The
    ''' values are the codes PeoplewatchlistViewModel passes for the same fields.
    ''' </summary>
    Public Enum WatchListPropertiesChange
        IsEnableMatching = 0
        Color = 1
        Similarity = 2
        IsCheckExpiredDate = 3
        ExpiredDate = 4
        IsDisableMatching = 5
        IsDeleteRegis = 6
        Remarks = 7
        WatchListName = 8
    End Enum
End Class
