' Json.NET maps JSON "brand" to DisplayText and "model" to Models; the other properties bind by
' their own names.
Imports Newtonsoft.Json

Public Class DataItem
    <JsonProperty(PropertyName:="brand")>
    Public Property DisplayText() As String
    <JsonProperty(PropertyName:="model")>
    Public Property Models() As List(Of String)
    Public Property ValueText() As String
    Public Property ServerName() As String = Nothing
End Class
