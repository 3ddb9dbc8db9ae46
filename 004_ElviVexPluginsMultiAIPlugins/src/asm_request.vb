' Newtonsoft.Json data classes bind section lookup responses for face, people and vehicle matching
' lists. SectionGetResponse holds the fields shared by list entries, and the face, people and
' vehicle item classes inherit it and add their own attributes and image lists. The people and
' vehicle response classes wrap a body holding a count, a system type and the item list. Their
' constructors create that body so ResultBody is set before any data is read into it. Each
' JsonProperty name must match the response key exactly, or that property keeps its default value.
Imports Newtonsoft.Json

Public Class SectionFaceGetResponseItem
    Inherits SectionGetResponse

    <JsonProperty("image_id_list")>
    Public Property ImageIDList As List(Of ImageIDListResponse)

    <JsonProperty("last_name")>
    Public Property LastName As String

    <JsonProperty("first_name")>
    Public Property FirstName As String

    <JsonProperty("age")>
    Public Property Age As String

    <JsonProperty("gender")>
    Public Property Gender As String

    <JsonProperty("category")>
    Public Property Category As String

    ''' <summary>
    ''' Sequential has no JsonProperty attribute, so with default serializer settings it binds to a
    ''' key spelled Sequential rather than a snake_case one, and stays 0 when that key is absent.
    ''' </summary>
    Public Property Sequential As Integer

End Class

''' <summary>
''' Face position, size, feature and L2_norm are kept as text exactly as received, so any arithmetic
''' or comparison on them needs parsing first.
''' </summary>
Public Class ImageIDListResponse
    <JsonProperty("image_id")>
    Public Property ImageID As String

    <JsonProperty("image_representive")>
    Public Property ImageRepresentive As String

    <JsonProperty("thumbnail_key")>
    Public Property ThumbnailKey As String
    <JsonProperty("face_coordinate_x")>
    Public Property FaceCoordinateX As String
    <JsonProperty("face_coordinate_y")>
    Public Property FaceCoordinateY As String
    <JsonProperty("face_width")>
    Public Property FaceWidth As String
    <JsonProperty("face_height")>
    Public Property FaceHeight As String
    <JsonProperty("feature")>
    Public Property Feature As String
    <JsonProperty("L2_norm")>
    Public Property L2_norm As String
End Class
''' <summary>
''' Similarity and ExpireDate are strings here, so sorting or comparing entries by them only works
''' as intended after conversion to a number or date.
''' </summary>
Public Class SectionGetResponse
    <JsonProperty("matching_list_id")>
    Public Property matching_list_id As String
    <JsonProperty("expire_date")>
    Public Property ExpireDate As String
    <JsonProperty("delete_type")>
    Public Property DeleteType As String
    <JsonProperty("matching_status")>
    Public Property MatchingStatus As String
    <JsonProperty("remarks")>
    Public Property Remarks As String
    <JsonProperty("similarity")>
    Public Property Similarity As String
End Class

Public Class SectionPeopleGetResponse
    Inherits DefaultResponse(Of SectionPeopleGetResponseBody)
    ''' <summary>
    ''' Creating the body here means ResultBody is never Nothing right after construction, even when
    ''' no body has been parsed.
    ''' </summary>
    Public Sub New()
        MyBase.New
        ResultBody = New SectionPeopleGetResponseBody
    End Sub
End Class

Public Class SectionPeopleGetResponseBody
    <JsonProperty("result_count")>
    Public Property ResultCount As Integer
    <JsonProperty("system_type")>
    Public Property SystemType As String
    ''' <summary>
    ''' Unlike the vehicle body, this list is not created in a constructor, so it is Nothing when
    ''' matching_list is absent and must be checked before iterating.
    ''' </summary>
    <JsonProperty("matching_list")>
    Public Property MatchingList As List(Of SectionPeopleGetResponseItem)
End Class
<Serializable>
Public Class SectionPeopleGetResponseItem
    Inherits SectionGetResponse
    <JsonProperty("cameras")>
    Public Property Cameras As List(Of CameraSectionItem)
    <JsonProperty("matching_list_name")>
    Public Property MatchingListName As String
    <JsonProperty("gender")>
    Public Property Gender As String
    <JsonProperty("age")>
    Public Property Age As String
    <JsonProperty("hair_style")>
    Public Property HairStyle As String
    <JsonProperty("hair_color")>
    Public Property HairColor As String
    <JsonProperty("exclude_hair_color_select")>
    Public Property ExcludeHairColorSelect As String
    <JsonProperty("upper_garment")>
    Public Property UpperGarment As String
    <JsonProperty("upper_color")>
    Public Property UpperColor As String
    <JsonProperty("exclude_upper_color_select")>
    Public Property ExcludeUpperColorSelect As String
    <JsonProperty("lower_garment")>
    Public Property LowerGarment As String
    <JsonProperty("lower_color")>
    Public Property LowerColor As String
    <JsonProperty("exclude_lower_color_select")>
    Public Property ExcludeLowerColorSelect As String
    <JsonProperty("belongings")>
    Public Property Belongings As String
    <JsonProperty("sunglasses")>
    Public Property Sunglasses As String
    <JsonProperty("face_mask")>
    Public Property FaceMask As String
    <JsonProperty("beard")>
    Public Property Beard As String
    <JsonProperty("day_night")>
    Public Property DayNight As String
    ''' <summary>
    ''' The same image_id_list key used by face entries is bound here to a people-specific element
    ''' type carrying body boxes instead of face boxes.
    ''' </summary>
    <JsonProperty("image_id_list")>
    Public Property ImageIDList As List(Of PeopleImageItemResponse)
    <JsonProperty("thumbnail_key")>
    Public Property ThumbnailKey As String

End Class
Public Class PeopleImageItemResponse
    <JsonProperty("image_id")>
    Public Property ImageID As String
    <JsonProperty("thumbnail_key")>
    Public Property ThumbnailKey As String
    <JsonProperty("people_coordinate_x")>
    Public Property PeopleCoordinateX As String
    <JsonProperty("people_coordinate_y")>
    Public Property PeopleCoordinateY As String
    <JsonProperty("people_width")>
    Public Property PeopleWidth As String
    <JsonProperty("people_height")>
    Public Property PeopleHeight As String
End Class

Public Class SectionVehicleGetResponse
    Inherits DefaultResponse(Of SectionVehicleGetResponseBody)
    ''' <summary>
    ''' As with the people response, the body is created up front so ResultBody is never Nothing
    ''' right after construction.
    ''' </summary>
    Public Sub New()
        MyBase.New
        ResultBody = New SectionVehicleGetResponseBody
    End Sub
End Class

Public Class SectionVehicleGetResponseBody
    <JsonProperty("result_count")>
    Public Property ResultCount As Integer
    <JsonProperty("system_type")>
    Public Property SystemType As String
    <JsonProperty("matching_list")>
    Public Property MatchingList As List(Of SectionVehicleGetResponseItem)
    ''' <summary>
    ''' Starting MatchingList empty means a response without matching_list yields zero items instead
    ''' of Nothing. With default Newtonsoft settings, parsed items are added into this existing
    ''' list.
    ''' </summary>
    Public Sub New()
        MyBase.New
        MatchingList = New List(Of SectionVehicleGetResponseItem)
    End Sub
End Class
<Serializable>
Public Class SectionVehicleGetResponseItem
    Inherits SectionGetResponse
    <JsonProperty("cameras")>
    Public Property Cameras As List(Of CameraSectionItem)
    <JsonProperty("matching_list_name")>
    Public Property MatchingListName As String
    <JsonProperty("vehicle_type")>
    Public Property VehicleType As String
    <JsonProperty("vehicle_color")>
    Public Property VehicleColor As String
    <JsonProperty("exclude_vehicle_color_select")>
    Public Property ExcludeVehicleColorSelect As String
    <JsonProperty("direction")>
    Public Property Direction As String
    <JsonProperty("day_night")>
    Public Property DayNight As String
    ''' <summary>
    ''' image_id_list is again bound to a type specific to the item kind, here vehicle images, so
    ''' the three item classes cannot share one image list type.
    ''' </summary>
    <JsonProperty("image_id_list")>
    Public Property ImageIDList As List(Of VehicleImageItemResponse)
    <JsonProperty("thumbnail_key")>
    Public Property ThumbnailKey As String
End Class
