' Base section that carries the day_night and direction filters, written under those JSON keys.
Imports Newtonsoft.Json

Public Class Section_Search

    <JsonProperty(PropertyName:="day_night")>
    Public Property DayNight As String

    <JsonProperty(PropertyName:="direction")>
    Public Property Direction As List(Of String)

End Class
