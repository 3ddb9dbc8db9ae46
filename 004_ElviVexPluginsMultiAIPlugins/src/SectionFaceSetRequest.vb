' Face section of a matching-registration request, holding the image IDs to register plus person
' attributes, serialized under snake_case names.
Imports System.Collections.Generic
Public Class SectionFaceSetRequest
    Inherits SectionSetRequest

    ''' <summary>
    ''' List of image IDs which has been specified for
    ''' registration. (Max 10)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="image_id_list")>
    Public Property ImageIDList As List(Of ImageIDListRequest)

    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="last_name")>
    Public Property LastName As String

    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="first_name")>
    Public Property FirstName As String

    ''' <summary>
    ''' Age travels as a string, like every other field here.
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="age")>
    Public Property Age As String

    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="gender")>
    Public Property Gender As String

    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="category")>
    Public Property Category As String

    ''' <summary>
    ''' Starting with an empty list means image_id_list is sent as an empty array rather than
    ''' omitted, and callers can Add without a null check.
    ''' </summary>
    Public Sub New()
        ImageIDList = New List(Of ImageIDListRequest)
    End Sub
End Class
