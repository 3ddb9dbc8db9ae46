''' <summary>
''' Search filter for alarms. Each section property selects one alarm category. A section left as
''' Nothing is omitted from the JSON, so only the categories that are set are sent, and an unset
''' Sort is omitted in the same way. DateFrom and DateTo are plain strings and are not checked here
''' for the 14-character YYYYMMDDhhmmss form. SectionOccupancy is written under the key
''' section_peoplecount, not section_occupancy. The receiver sees only the attribute name, so that
''' key must be kept if the property is renamed.
''' </summary>
Public Class AlarmSearchRequest
    Inherits BaseRequest

    ''' <summary>
    ''' Alarm registration date_time(from)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>YYYYMMDDhhmmss</remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="date_from")>
    Public Property DateFrom As String

    ''' <summary>
    ''' Alarm registration date_time(to)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>YYYYMMDDhhmmss</remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="date_to")>
    Public Property DateTo As String


    ''' <summary>
    ''' Sorting order
    ''' </summary>
    ''' <returns>Sort Object</returns>
    ''' <remarks>Default : DESC</remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="sort")>
    Public Property Sort As SortData

    ''' <summary>
    ''' Category of Face Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_face")>
    Public Property SectionFace As SectionFaceAlarmRequest

    ''' <summary>
    ''' Category of People Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_people")>
    Public Property SectionPeople As SectionPeopleAlarmRequest


    ''' <summary>
    ''' Category of Sound Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_sound")>
    Public Property SectionSound As SectionSoundAlarmRequest


    ''' <summary>
    ''' Category of AI VMD Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_aivmd")>
    Public Property SectionAIVMD As SectionAIVmdAlarmRequest

    ''' <summary>
    ''' Category of Occupancy Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_peoplecount")>
    Public Property SectionOccupancy As SectionOccupancyAlarmRequest


    ''' <summary>
    ''' Category of Vehicle Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_vehicle")>
    Public Property SectionVehicle As SectionVehicleAlarmRequest


    ''' <summary>
    ''' Category of Custom Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_custom")>
    Public Property SectionCustom As SectionCustomAlarmRequest

    ''' <summary>
    ''' Category of Anomaly Alarm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_anomaly")>
    Public Property SectionAnomaly As SectionAnomalyAlarmRequest

End Class
