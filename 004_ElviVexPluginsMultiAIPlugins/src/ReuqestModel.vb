' Defines the request bodies that the plugin turns into JSON with Newtonsoft.Json, where each
' JsonProperty attribute maps a PascalCase member to its snake_case key. CameraInfoRequest,
' ServerInfoRequest, CancelSearchThumbnailRequest and SectionSetRequest derive from BaseRequest.
' SectionPeopleSetRequest and SectionVehicleSetRequest build on SectionSetRequest and nest lists
' of CameraSectionItem and of per-image item classes. Every scalar value, numbers and coordinates
' included, is typed as String, so it is written as quoted JSON text.
Imports Newtonsoft.Json

''' <summary>
''' API請求模型
''' </summary>
Public Class CameraInfoRequest
    Inherits BaseRequest

    ''' <summary>
    ''' SrvId is a public field rather than a property, and Json.NET serializes it the same way. A
    ''' list of two ids becomes "srv_id":["a","b"].
    ''' </summary>
    <JsonProperty(PropertyName:="srv_id")>
    Public SrvId As List(Of String)

    <JsonProperty(PropertyName:="status")>
    Public Status As String

End Class

''' <summary>
''' Datetime is plain text that goes out unparsed, so its format is whatever the caller puts in it.
''' </summary>
Public Class ServerInfoRequest
    Inherits BaseRequest


    <JsonProperty(PropertyName:="status")>
    Public Property Status As String

    <JsonProperty(PropertyName:="datetime")>
    Public Property Datetime As String

End Class

Public Class CancelSearchThumbnailRequest
    Inherits BaseRequest

    ''' <summary>
    ''' This member has no JsonProperty, so the key is the member name exactly, search_session_id.
    ''' Renaming the property changes the wire key.
    ''' </summary>
    Public Property search_session_id As String
End Class

#Region "NEW API"

#Region "view type"
''' <summary>
''' ImageIDListRequest does not inherit BaseRequest, so its JSON object holds only the nine keys
''' declared below. These are a face box, an image, a feature and a norm, all as strings.
''' </summary>
Public Class ImageIDListRequest

    <JsonProperty(PropertyName:="image_id")>
    Public Property ImageId As String

    <JsonProperty(PropertyName:="image_representive")>
    Public Property ImageRepresentive As String

    <JsonProperty(PropertyName:="image")>
    Public Property Image As String

    <JsonProperty(PropertyName:="face_coordinate_x")>
    Public Property FaceCoordinateX As String

    <JsonProperty(PropertyName:="face_coordinate_y")>
    Public Property FaceCoordinateY As String

    <JsonProperty(PropertyName:="face_width")>
    Public Property FaceWidth As String

    <JsonProperty(PropertyName:="face_height")>
    Public Property FaceHeight As String

    <JsonProperty(PropertyName:="feature")>
    Public Property Feature As String

    ''' <summary>
    ''' The key keeps its capital L when written. Json.NET also accepts other casings when it reads
    ''' the value back.
    ''' </summary>
    <JsonProperty(PropertyName:="L2_norm")>
    Public Property L2_norm As String

End Class


''' <summary>
''' When serialized, a people section request holds its own keys, SectionSetRequest's matching list
''' keys and BaseRequest's members in one flat object.
''' </summary>
Public Class SectionPeopleSetRequest
    Inherits SectionSetRequest

    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    <JsonProperty(PropertyName:="matching_list_name")>
    Public Property MatchingListName As String

    <JsonProperty(PropertyName:="image")>
    Public Property Image As String

    <JsonProperty(PropertyName:="gender")>
    Public Property Gender As String

    <JsonProperty(PropertyName:="age")>
    Public Property Age As String

    <JsonProperty(PropertyName:="bag")>
    Public Property Bag As String

    <JsonProperty(PropertyName:="bag_color")>
    Public Property BagColor As String

    <JsonProperty(PropertyName:="hair_style")>
    Public Property HairStyle As String

    <JsonProperty(PropertyName:="hair_color")>
    Public Property HairColor As String

    <JsonProperty(PropertyName:="exclude_hair_color_select")>
    Public Property ExcludeHairColorSelect As String

    <JsonProperty(PropertyName:="upper_garment")>
    Public Property UpperGarment As String

    <JsonProperty(PropertyName:="upper_color")>
    Public Property UpperColor As String

    <JsonProperty(PropertyName:="exclude_upper_color_select")>
    Public Property ExcludeUpperColorSelect As String

    <JsonProperty(PropertyName:="lower_garment")>
    Public Property LowerGarment As String

    <JsonProperty(PropertyName:="lower_color")>
    Public Property LowerColor As String

    <JsonProperty(PropertyName:="exclude_lower_color_select")>
    Public Property ExcludeLowerColorSelect As String

    <JsonProperty(PropertyName:="belongings")>
    Public Property Belongings As String

    <JsonProperty(PropertyName:="sunglasses")>
    Public Property Sunglasses As String

    <JsonProperty(PropertyName:="shoes")>
    Public Property Shoes As String

    <JsonProperty(PropertyName:="shoes_color")>
    Public Property ShoesColor As String

    <JsonProperty(PropertyName:="face_mask")>
    Public Property FaceMask As String

    <JsonProperty(PropertyName:="beard")>
    Public Property Beard As String

    <JsonProperty(PropertyName:="day_night")>
    Public Property DayNight As String

    ''' <summary>
    ''' Each PeopleImageItemRequest becomes one object inside the image_id_list array.
    ''' </summary>
    <JsonProperty(PropertyName:="image_id_list")>
    Public Property ImageIDList As List(Of PeopleImageItemRequest)

End Class

''' <summary>
''' A people image item carries a whole-person box and a separate upper-body box. Because the fields
''' are strings, CoordinateX = "120" is written as "coordinate_x":"120" rather than as a number.
''' </summary>
Public Class PeopleImageItemRequest

    <JsonProperty(PropertyName:="image_id")>
    Public Property ImageId As String

    <JsonProperty(PropertyName:="image")>
    Public Property Image As String

    <JsonProperty(PropertyName:="coordinate_x")>
    Public Property CoordinateX As String

    <JsonProperty(PropertyName:="coordinate_y")>
    Public Property CoordinateY As String

    <JsonProperty(PropertyName:="width")>
    Public Property Width As String

    <JsonProperty(PropertyName:="height")>
    Public Property Height As String

    <JsonProperty(PropertyName:="upperbody_coordinate_x")>
    Public Property UpperBodyCoordinateX As String

    <JsonProperty(PropertyName:="upperbody_coordinate_y")>
    Public Property UpperBodyCoordinateY As String

    <JsonProperty(PropertyName:="upperbody_width")>
    Public Property UpperBodyWidth As String

    <JsonProperty(PropertyName:="upperbody_height")>
    Public Property UpperBodyHeight As String

End Class

''' <summary>
''' Holds the matching list fields shared by the people and vehicle section requests. Because both
''' derive from it, a key added here appears in both.
''' </summary>
Public Class SectionSetRequest

    Inherits BaseRequest
    <JsonProperty(PropertyName:="matching_list_id")>
    Public Property MatchingListId As String

    <JsonProperty(PropertyName:="expire_date")>
    Public Property ExpireDate As String

    <JsonProperty(PropertyName:="delete_type")>
    Public Property DeleteType As String

    <JsonProperty(PropertyName:="matching_status")>
    Public Property MatchingStatus As String

    <JsonProperty(PropertyName:="similarity")>
    Public Property Similarity As String

    <JsonProperty(PropertyName:="remarks")>
    Public Property Remarks As String

End Class

''' <summary>
''' This is the vehicle counterpart of SectionPeopleSetRequest. It reuses the same key names for
''' cameras, matching_list_name, image and day_night, so code that fills either class writes the
''' same JSON keys for those members.
''' </summary>
Public Class SectionVehicleSetRequest
    Inherits SectionSetRequest

    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    <JsonProperty(PropertyName:="matching_list_name")>
    Public Property MatchingListName As String

    <JsonProperty(PropertyName:="image")>
    Public Property Image As String

    <JsonProperty(PropertyName:="thumbnail_key")>
    Public Property ThumbnailKey As String

    <JsonProperty(PropertyName:="vehicle_type")>
    Public Property VehicleType As String

    <JsonProperty(PropertyName:="vehicle_color")>
    Public Property VehicleColor As String

    <JsonProperty(PropertyName:="exclude_vehicle_color_select")>
    Public Property ExcludeVehicleColorSelect As String

    <JsonProperty(PropertyName:="direction")>
    Public Property Direction As String

    <JsonProperty(PropertyName:="day_night")>
    Public Property DayNight As String

    ''' <summary>
    ''' Unlike the people list, the items here are VehicleImageItemRequest, which has no upper-body
    ''' box keys.
    ''' </summary>
    <JsonProperty(PropertyName:="image_id_list")>
    Public Property ImageIDList As List(Of VehicleImageItemRequest)

End Class
#End Region

#Region "child type"
''' <summary>
''' Uses the same image_id, image and box keys as PeopleImageItemRequest without the upperbody_*
''' keys.
''' </summary>
Public Class VehicleImageItemRequest

    <JsonProperty(PropertyName:="image_id")>
    Public Property ImageId As String


    <JsonProperty(PropertyName:="image")>
    Public Property Image As String

    <JsonProperty(PropertyName:="coordinate_x")>
    Public Property CoordinateX As String

    <JsonProperty(PropertyName:="coordinate_y")>
    Public Property CoordinateY As String

    <JsonProperty(PropertyName:="width")>
    Public Property Width As String

    <JsonProperty(PropertyName:="height")>
    Public Property Height As String

End Class

''' <summary>
''' Each item pairs one srv_id string with one camera_id. Two cameras on the same server therefore
''' give two items, each repeating that srv_id. CameraInfoRequest instead sends srv_id as a list.
''' </summary>
<Serializable>
Public Class CameraSectionItem
    <JsonProperty(PropertyName:="srv_id")>
    Public Property SrvId As String

    <JsonProperty(PropertyName:="camera_id")>
    Public Property CameraID As String
End Class
#End Region

#End Region
