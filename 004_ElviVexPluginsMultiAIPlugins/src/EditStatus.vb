''' <summary>
''' Edit state of a licence-plate row, kept as text in LicensePlateItem.ModifiedTextType. The values
''' follow the marks the other editors write into that kind of field: "2" for a new record
''' (LicensePlateEditControl), "1" for a saved record changed since (LPRWatchlistViewModel), "0" for
''' none.
''' </summary>
Public NotInheritable Class EditStatus
    Public Const NONE As String = "0"
    Public Const VALUE_CHANGED As String = "1"
    Public Const NEW_RECORD As String = "2"
End Class
