' JSON sort criteria: sort-item defaults to "shot-date-time", and asc-desc starts unset.
Imports Newtonsoft.Json

Public Class SortData
    <JsonProperty(PropertyName:="sort-item")>
    Public Property SortItem As String = "shot-date-time"    ' by default

    <JsonProperty(PropertyName:="asc-desc")>
    Public Property SortType As String

End Class
