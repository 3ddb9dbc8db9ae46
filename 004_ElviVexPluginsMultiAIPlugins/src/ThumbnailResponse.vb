' Models a thumbnail detection result. ThumbnailResponse wraps DetectInfoThumbnailResponse in the
' shared envelope and creates an empty body when it is constructed. The body holds the thumbnail
' image string together with person attributes, vehicle attributes and licence-plate fields. Most
' attributes are lists of small classes with one property per possible value, and each of those
' properties stores as a string whatever the server sent under its JSON key.
Imports Newtonsoft.Json
Public Class ThumbnailResponse
    Inherits DefaultResponse(Of DetectInfoThumbnailResponse)

    ''' <summary>
    ''' Creating the body here means ResultBody refers to an object from the start, with all of its
    ''' properties Nothing until something fills them.
    ''' </summary>
    Public Sub New()
        Me.ResultBody = New DetectInfoThumbnailResponse
    End Sub
End Class



Public Class DetectInfoThumbnailResponse
    <JsonProperty(PropertyName:="thumbnail_image")>
    Public Property ThumbnailImage As String
    ''' <summary>
    ''' Gender, age, hair, garment, colour and accessory attributes are lists of per-attribute
    ''' classes rather than plain strings.
    ''' </summary>
    <JsonProperty(PropertyName:="gender")>
    Public Property Genders As List(Of GenderThumbnailResponse)
    <JsonProperty(PropertyName:="age")>
    Public Property Ages As List(Of AgeThumbnailResponse)
    <JsonProperty(PropertyName:="hair_style")>
    Public Property HairStyles As List(Of HairStyleThumbnailResponse)
    <JsonProperty(PropertyName:="hair_color")>
    Public Property HairColors As List(Of HairColorThumbnailResponse)
    <JsonProperty(PropertyName:="upper_garment")>
    Public Property UpperGarments As List(Of UpperGarmentThumbnailResponse)
    <JsonProperty(PropertyName:="upper_color")>
    Public Property UpperColors As List(Of UpperColorThumbnailResponse)
    <JsonProperty(PropertyName:="lower_garment")>
    Public Property LowerGarments As List(Of LowerGarmentThumbnailResponse)
    <JsonProperty(PropertyName:="lower_color")>
    Public Property LowerColors As List(Of LowerColorThumbnailResponse)
    <JsonProperty(PropertyName:="belongings")>
    Public Property Belongings As List(Of BelongingsThumbnailResponse)
    <JsonProperty(PropertyName:="sunglasses")>
    Public Property Sunglasses As List(Of SunglassesThumbnailResponse)
    <JsonProperty(PropertyName:="face_mask")>
    Public Property FaceMasks As List(Of FaceMasksThumbnailResponse)
    <JsonProperty(PropertyName:="beard")>
    Public Property Beards As List(Of BeardThumbnailResponse)
    ''' <summary>
    ''' whole_body, upper_body and face are single strings, unlike the list-valued attributes above
    ''' them.
    ''' </summary>
    <JsonProperty(PropertyName:="whole_body")>
    Public Property WholeBody As String
    <JsonProperty(PropertyName:="upper_body")>
    Public Property UpperBody As String
    <JsonProperty(PropertyName:="face")>
    Public Property Face As String
    ''' <summary>
    ''' Vehicle type, vehicle colour and recommended size also come as lists of their own small
    ''' classes.
    ''' </summary>
    <JsonProperty(PropertyName:="vehicle_type")>
    Public Property VehicleTypes As List(Of VehicleTypeThumbnailResponse)
    <JsonProperty(PropertyName:="vehicle_color")>
    Public Property VehicleColors As List(Of VehicleColorThumbnailResponse)
    <JsonProperty(PropertyName:="recommended_size")>
    Public Property RecommendedSize As List(Of RecommendedSizeThumbnailResponse)
    ''' <summary>
    ''' Day/night, direction and likelihood are single strings for the whole detection.
    ''' </summary>
    <JsonProperty(PropertyName:="day_night")>
    Public Property Daynight As String
    <JsonProperty(PropertyName:="direction")>
    Public Property Direction As String
    <JsonProperty(PropertyName:="likelihood")>
    Public Property Likelihood As String
    ''' <summary>
    ''' Licence-plate attributes of an LPR thumbnail: the plate read, its country and its state, each
    ''' with a likelihood.
    ''' </summary>
    <JsonProperty(PropertyName:="license_plate_number")>
    Public Property LicensePlateNumber As LicensePlateNumberThumbnailResponse
    ''' <summary>
    ''' The licence-plate country and state use separate classes from the plate number.
    ''' </summary>
    <JsonProperty(PropertyName:="license_plate_country")>
    Public Property LicensePlateCountry As LicensePlateCountryThumbnailResponse
    <JsonProperty(PropertyName:="license_plate_state")>
    Public Property LicensePlateState As StateThumbnailResponse


End Class

''' <summary>
''' Each gender value is read from its own key, male or female.
''' </summary>
Public Class GenderThumbnailResponse
    <JsonProperty(PropertyName:="male")>
    Public Property Male As String
    <JsonProperty(PropertyName:="female")>
    Public Property Female As String

End Class

''' <summary>
''' Keys such as "0-10" and "61+" are not valid VB identifiers, so the attributes map them to names
''' like Age010 and Age61Plus. Each key must match exactly, including the hyphen and the plus sign.
''' </summary>
Public Class AgeThumbnailResponse
    <JsonProperty(PropertyName:="0-10")>
    Public Property Age010 As String
    <JsonProperty(PropertyName:="11-20")>
    Public Property Age1120 As String
    <JsonProperty(PropertyName:="21-60")>
    Public Property Age2160 As String
    <JsonProperty(PropertyName:="61+")>
    Public Property Age61Plus As String


End Class

''' <summary>
''' The hyphenated keys long-hair and short-hair map to LongHair and ShortHair, and hat is carried
''' in the same class.
''' </summary>
Public Class HairStyleThumbnailResponse
    <JsonProperty(PropertyName:="long-hair")>
    Public Property LongHair As String
    <JsonProperty(PropertyName:="short-hair")>
    Public Property ShortHair As String
    <JsonProperty(PropertyName:="hat")>
    Public Property Hat As String

End Class
