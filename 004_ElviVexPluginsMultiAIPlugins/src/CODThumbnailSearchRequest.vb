' Carries four string fields of a thumbnail search request, each written by Newtonsoft.Json under
' a fixed lowercase key, alongside BaseRequest's members.
Imports Newtonsoft.Json

Public Class CODThumbnailSearchRequest
    Inherits BaseRequest

    <JsonProperty(PropertyName:="application")>
    Public Property Application As String
    <JsonProperty(PropertyName:="version")>
    Public Property Version As String
    <JsonProperty(PropertyName:="request")>
    Public Property Request As String
    <JsonProperty(PropertyName:="file")>
    Public Property File As String
End Class
