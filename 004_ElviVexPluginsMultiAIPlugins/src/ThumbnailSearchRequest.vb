Imports Newtonsoft.Json

''' <summary>
''' The sections are public fields, not properties. Newtonsoft still serializes them under
''' their JsonProperty names, and an unset section is written as null.
''' </summary>
Public Class ThumbnailSearchRequest
    Inherits BaseRequest

    <JsonProperty(PropertyName:="date_from")>
    Public Property DateFrom As String
    <JsonProperty(PropertyName:="date_to")>
    Public Property DateTo As String
    <JsonProperty(PropertyName:="sort")>
    Public Property Sort As SortData

    <JsonProperty(PropertyName:="section_face")>
    Public SectionFace As Section_Face

    <JsonProperty(PropertyName:="section_people")>
    Public SectionPeople As Section_People

    <JsonProperty(PropertyName:="section_vehicle")>
    Public SectionVehicle As Section_Vehicle

    <JsonProperty(PropertyName:="section_lpr")>
    Public SectionLPR As SectionLPR

End Class
