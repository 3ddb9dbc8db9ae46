' Inherits the day_night and direction keys from Section_Search, so its JSON carries them next to
' cameras, vehicle types and colours.
Imports Newtonsoft.Json

Public Class Section_Vehicle
    Inherits Section_Search

    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    <JsonProperty(PropertyName:="vehicle_type")>
    Public Property VehicleType As List(Of String)

    <JsonProperty(PropertyName:="vehicle_color")>
    Public Property VehicleColor As List(Of String)

    ''' <summary>
    ''' Type and colour each carry their own similarity string.
    ''' </summary>
    <JsonProperty(PropertyName:="vehicle_type_similarity")>
    Public Property VehicleTypeSimilarity As String
    <JsonProperty(PropertyName:="vehicle_color_similarity")>
    Public Property VehicleColorSimilarity As String

End Class
