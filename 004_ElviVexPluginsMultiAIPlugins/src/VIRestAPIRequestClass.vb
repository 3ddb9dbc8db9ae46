' Request bodies for the license-plate (LPR) REST calls, built as plain property bags and written
' as JSON by Newtonsoft.Json. Each JsonProperty attribute fixes the wire key, so renaming a
' property in code leaves the JSON unchanged, while editing a key changes what the server
' receives. SectionLPRSetRequest carries one value per vehicle attribute. SectionLPR filters by
' lists and nests a VehicleSpeedRequest under its speed key.
Imports Newtonsoft.Json
#Region "LPR Section"
Public Class SectionLPRSetRequest
    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    <JsonProperty(PropertyName:="matching_list_name")>
    Public Property MatchingName As String

    <JsonProperty(PropertyName:="matching_status")>
    Public Property MatchingStatus As String

    <JsonProperty(PropertyName:="matching_rule")>
    Public Property MatchingRule As String

    <JsonProperty(PropertyName:="country_code")>
    Public Property CountryCode As String

    <JsonProperty(PropertyName:="remarks")>
    Public Property Remarks As String

    <JsonProperty(PropertyName:="expire_date")>
    Public Property ExpireDate As String

    <JsonProperty(PropertyName:="delete_type")>
    Public Property DeleteType As String

    <JsonProperty(PropertyName:="matching_type")>
    Public Property MatchingType As String

    <JsonProperty(PropertyName:="target_group_list")>
    Public Property TargetGroupList As List(Of String)

    <JsonProperty(PropertyName:="issuing_entity")>
    Public Property IssuingEntity As String

    <JsonProperty(PropertyName:="vehicle_type")>
    Public Property VehicleType As String

    <JsonProperty(PropertyName:="vehicle_color")>
    Public Property VehicleColor As String

    <JsonProperty(PropertyName:="vehicle_brand")>
    Public Property VehicleBrand As String

    <JsonProperty(PropertyName:="vehicle_model")>
    Public Property VehicleModel As String

    <JsonProperty(PropertyName:="direction")>
    Public Property Direction As String

    ''' <summary>
    ''' Nullable so a request can leave speed unset. With Newtonsoft's default null handling, an
    ''' unset value is still written as "speed": null rather than left out.
    ''' </summary>
    <JsonProperty(PropertyName:="speed")>
    Public Property Speed As Double?

    <JsonProperty(PropertyName:="day_night")>
    Public Property DayNight As String

End Class

''' <summary>
''' Search filter whose keys are added to whatever Section_Search serializes. Its keys differ from
''' the set request: it uses brand and model where the set request uses vehicle_brand and
''' vehicle_model.
''' </summary>
Public Class SectionLPR
    Inherits Section_Search

    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    <JsonProperty(PropertyName:="vehicle_type")>
    Public Property VehicleType As List(Of String)

    <JsonProperty(PropertyName:="vehicle_color")>
    Public Property VehicleColor As List(Of String)

    <JsonProperty(PropertyName:="license_plate")>
    Public Property LicensePlate As String

    <JsonProperty(PropertyName:="country_code")>
    Public Property Country As String

    ''' <summary>
    ''' The property name and key disagree here: State is sent as issuing_entity, just as Country
    ''' above is sent as country_code.
    ''' </summary>
    <JsonProperty(PropertyName:="issuing_entity")>
    Public Property State As String

    <JsonProperty(PropertyName:="brand")>
    Public Property VehicleBrand As String

    <JsonProperty(PropertyName:="model")>
    Public Property VehicleModel As String

    <JsonProperty(PropertyName:="all_list")>
    Public Property AllList As String

    <JsonProperty(PropertyName:="speed")>
    Public Property VehicleSpeed As VehicleSpeedRequest

End Class

''' <summary>
''' The bounds are strings, so the caller formats the numbers itself. For example, MinValue "40" and
''' MaxValue "80" serialize as {"min":"40","max":"80"}.
''' </summary>
Public Class VehicleSpeedRequest
    <JsonProperty(PropertyName:="min")>
    Public Property MinValue As String
    <JsonProperty(PropertyName:="max")>
    Public Property MaxValue As String
End Class
#End Region
