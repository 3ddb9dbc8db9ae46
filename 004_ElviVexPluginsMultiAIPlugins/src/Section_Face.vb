' Describes a face search section that Newtonsoft.Json reads or writes under the snake_case keys
' given by each JsonProperty. It holds a similarity, a camera list, a matching list id and two
' thumbnails, each with its own face box. Every value except the camera list is a string, so
' numbers travel as JSON strings.
Imports Newtonsoft.Json

Public Class Section_Face

    <JsonProperty(PropertyName:="similarity")>
    Public Property Similarity As String

    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    <JsonProperty(PropertyName:="matching_list_id")>
    Public Property MatchingListId As String

    ''' <summary>
    ''' The fields with suffix 1 belong together, and the fields with suffix 2 belong together, each
    ''' group describing one thumbnail.
    ''' </summary>
    <JsonProperty(PropertyName:="search_thumbnail_1")>
    Public Property SearchThumbnail1 As String

    <JsonProperty(PropertyName:="face1_coordinate_x")>
    Public Property Face1CoordinateX As String

    <JsonProperty(PropertyName:="face1_coordinate_y")>
    Public Property Face1CoordinateY As String

    <JsonProperty(PropertyName:="face1_width")>
    Public Property Face1Width As String

    <JsonProperty(PropertyName:="face1_height")>
    Public Property Face1Height As String

    <JsonProperty(PropertyName:="search_thumbnail_2")>
    Public Property SearchThumbnail2 As String

    <JsonProperty(PropertyName:="face2_coordinate_x")>
    Public Property Face2CoordinateX As String

    <JsonProperty(PropertyName:="face2_coordinate_y")>
    Public Property Face2CoordinateY As String

    <JsonProperty(PropertyName:="face2_width")>
    Public Property Face2Width As String

    <JsonProperty(PropertyName:="face2_height")>
    Public Property Face2Height As String

End Class
