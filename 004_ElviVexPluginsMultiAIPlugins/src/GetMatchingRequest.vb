Imports System.Collections.Generic

''' <summary>
''' Request to read matching entries. Each section is optional, and a section left as Nothing is
''' dropped by ToJson, so only the sections that are set are sent.
''' </summary>
Public Class GetMatchingRequest
    Inherits BaseRequest
    ''' <summary>
    ''' Requested Object ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="srv_id")>
    Public Property SrvId As String

    ''' <summary>
    ''' FaceID list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_face")>
    Public Property SectionFace As SectionFaceGetRequest

    ''' <summary>
    ''' People ID list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_people")>
    Public Property SectionPeople As SectionPeopleGetRequest

    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_vehicle")>
    Public Property SectionVehicle As SectionVehicleGetRequest

    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="section_lpr")>
    Public Property SectionLPR As SectionLPRGetRequest

End Class

''' <summary>
''' Face search options. This class does not derive from BaseRequest, so it has no ToJson. It is
''' written through the enclosing request, whose settings also drop its null fields.
''' </summary>
Public Class SectionFaceGetRequest
    ''' <summary>
    ''' Defined particular matching search option
    ''' Images matching within threshold , Images matching within threshold and leaning(pitch and yaw), 
    ''' Images matching within threshold and leaning(pitch and yaw) and same gender and  similar in hairstyle
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="search_type")>
    Public Property SearchType As String

    ''' <summary>
    ''' List of OptionSearch to which is defined at the end of document.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="cond")>
    Public Property Cond As List(Of SectionFaceItemGetRequest)

    ''' <summary>
    ''' Feature Images Base64
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="image_feature")>
    Public Property ImageFeature As String

End Class

''' <summary>
''' One search condition. Value is used with the single-operand operators, while Min and Max are
''' used with between and not_between. All of them are strings, so numeric bounds are sent as text,
''' e.g. Min "20" and Max "40" for an age range.
''' </summary>
Public Class SectionFaceItemGetRequest
    ''' <summary>
    ''' Define option of charts to search items in DB which are showed below
    ''' contain, not_contain, equal, not_equal, less_than, less_than_or_equal,
    ''' later_than, later_than_or_equal, between, not_between
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="op")>
    Public Property OptionSearch As String

    ''' <summary>
    ''' Define searched columns to search objects in DB
    ''' age, gender, hairstyle, wears_glasses, 
    ''' wears_sunglasses, faceYaw, facePitch, faceWidth, 
    ''' faceHeight, imageWidth, imageHeight, face_os, 
    ''' similarity,
    ''' OBJ_ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="column")>
    Public Property ColumnSearch As String

    ''' <summary>
    ''' Combine multiple search conditions
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="comp")>
    Public Property Comp As String

    ''' <summary>
    ''' Value searching for contain, not_contain, equal, not_equal, less_than, less_than_or_equal,
    ''' later_than, later_than_or_equal operator
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="value")>
    Public Property Value As String

    ''' <summary>
    ''' Min value for between or not_between option
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="min")>
    Public Property Min As String


    ''' <summary>
    ''' Max value for between or not_between option
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="max")>
    Public Property Max As String

End Class

Public Class SectionPeopleGetRequest
    
    ''' <summary>
    ''' The key comes from the attribute, so renaming this property keeps the JSON unchanged. The
    ''' vehicle section below behaves differently.
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="registered_date_time")>
    Public Property RegisteredDateTime As String

    ''' <summary>
    ''' This command number of images which user requested to views in each ID of objects
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="count")>
    Public Property Count As String

End Class

''' <summary>
''' No JsonProperty attributes are used here, so the property names themselves become the JSON keys.
''' Renaming registered_date_time or count changes the wire format.
''' </summary>
Public Class SectionVehicleGetRequest

    Public Property registered_date_time As String

    ''' <summary>
    ''' This command number of images which user requested to views in each ID of objects
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property count As String

End Class
