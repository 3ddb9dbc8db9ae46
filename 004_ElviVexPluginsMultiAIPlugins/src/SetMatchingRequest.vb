''' <summary>
''' Request to register matching entries for face, people, vehicle or licence plates. Sections left
''' as Nothing are omitted from the JSON, so one request can carry any subset of them.
''' </summary>
Public Class SetMatchingRequest
    Inherits BaseRequest
    ''' <summary>
    ''' Requested Object ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="srv_id")>
    Public Property SrvID As String

    ''' <summary>
    ''' FaceID list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_face")>
    Public Property SectionFace As SectionFaceSetRequest

    ''' <summary>
    ''' People ID list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_people")>
    Public Property SectionPeople As SectionPeopleSetRequest

    ''' <summary>
    ''' Vehicle ID list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_vehicle")>
    Public Property SectionVehicle As SectionVehicleSetRequest

    ''' <summary>
    ''' Licence-plate watchlist entry
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_lpr")>
    Public Property SectionLPR As SectionLPRSetRequest

End Class
