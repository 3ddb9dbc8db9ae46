' Defines three request bodies derived from BaseRequest, which Newtonsoft.Json writes under the
' hyphenated or snake_case keys in their attributes. One pages through thumbnail search results.
' One sends an image with a face box and an upper-body box. One asks for a single thumbnail by its
' key.
Imports Newtonsoft.Json

Public Class SearchThumbnailResultRequest
    Inherits BaseRequest

    ''' <summary>
    ''' The defaults mean a request whose paging is left unset sends result-from "1" and
    ''' result-count "100", both as strings.
    ''' </summary>
    <JsonProperty(PropertyName:="result-from")>
    Public Property ResultFrom As String = "1"

    <JsonProperty(PropertyName:="result-count")>
    Public Property ResultCount As String = "100"

End Class

Public Class ThumbnailAttributeRequest
    Inherits BaseRequest


    <JsonProperty(PropertyName:="type")>
    Public Property RequestType As String

    <JsonProperty(PropertyName:="image")>
    Public Property Base64Image As String

    <JsonProperty(PropertyName:="width")>
    Public Property Width As String

    <JsonProperty(PropertyName:="height")>
    Public Property Height As String

    <JsonProperty(PropertyName:="coordinate_x")>
    Public Property CoordinateX As String

    <JsonProperty(PropertyName:="coordinate_y")>
    Public Property CoordinateY As String

    ''' <summary>
    ''' These JSON keys drop the "1" from the property names, so Upperbody1CoordinateX is written as
    ''' upperbody_coordinate_x.
    ''' </summary>
    <JsonProperty(PropertyName:="upperbody_coordinate_x")>
    Public Property Upperbody1CoordinateX As String

    <JsonProperty(PropertyName:="upperbody_coordinate_y")>
    Public Property Upperbody1CoordinateY As String

    <JsonProperty(PropertyName:="upperbody_width")>
    Public Property Upperbody1Width As String

    <JsonProperty(PropertyName:="upperbody_height")>
    Public Property Upperbody1Height As String

End Class

Public Class GetThumbnailRequest
    Inherits BaseRequest

    ''' <summary>
    ''' Uses a hyphenated key, like the paging keys above, unlike the snake_case keys of the
    ''' attribute request.
    ''' </summary>
    <JsonProperty(PropertyName:="thumbnail-key")>
    Public Property ThumbnailKey As String

    <JsonProperty(PropertyName:="info")>
    Public Property ThumbnailInfo As String
End Class
