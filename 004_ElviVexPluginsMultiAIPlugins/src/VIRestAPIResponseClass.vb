' Response shapes that Newtonsoft.Json fills from the LPR and AI-metadata REST replies. Each
' wrapper deriving from DefaultResponse(Of T) creates its body in its constructor, so ResultBody
' already holds an empty object before deserialization instead of Nothing. The body classes hold
' the payload: plate lists, group lists, matching results, or lookup lists of countries, brands
' and models. The bodies with constructors start their lists empty, so missing keys read as zero
' items.
Imports Newtonsoft.Json

#Region "AI Meta data"
Public Class AIAppResponse
    Inherits DefaultResponse(Of AIAppDataResponse)
    Public Sub New()
        Me.ResultBody = New AIAppDataResponse()
    End Sub
End Class

Public Class AIAppDataResponse
    <JsonProperty(PropertyName:="data_flag")>
    Public Property DataFlag As String

    ''' <summary>
    ''' The db_data key nests the country, brand and model string lists. The all_list key is a
    ''' separate list of DataItem.
    ''' </summary>
    <JsonProperty(PropertyName:="db_data")>
    Public Property AIAppDataResponseItem As AIAppDataResponseItem

    <JsonProperty(PropertyName:="all_list")>
    Public Property AppDataItems As List(Of DataItem)


End Class

Public Class AIAppDataResponseItem
    <JsonProperty(PropertyName:="country")>
    Public Property Countries As List(Of String)

    <JsonProperty(PropertyName:="brand")>
    Public Property Brands As List(Of String)

    <JsonProperty(PropertyName:="model")>
    Public Property Models As List(Of String)


End Class
#End Region

#Region "LPR Search"
''' <summary>
''' Carries only the id under plate_list_id, the same single field that LicensePlateResultBody maps.
''' </summary>
Public Class LPRItemResult

    <JsonProperty(PropertyName:="plate_list_id")>
    Public Property PlateListID As String

End Class

Public Class GetLicensePlateResponse
    Inherits DefaultResponse(Of LicensePlateInforResponse)
    Public Sub New()
        Me.ResultBody = New LicensePlateInforResponse()
    End Sub
End Class

Public Class LicensePlateInforResponse
    <JsonProperty(PropertyName:="license_plate_list")>
    Public Property LicensePlateList As List(Of LicensePlateDetailResponse)

    ''' <summary>
    ''' A plain string under license_plate_csvfile, kept apart from the list. Nothing in this class
    ''' parses it.
    ''' </summary>
    <JsonProperty(PropertyName:="license_plate_csvfile")>
    Public Property LicensePlateCSVFile As String

End Class
Public Class LicensePlateDetailResponse
    ' "license_plate_list": [
    '      {
    '         "plate_list_id": "013789fe1d394b97bbee594f1a8f1c73",
    '         "image": "",
    '         "license_plate_number": "L2N48322",
    '         "expire_date": "2022/01/20",
    '         "delete_type": "Expire",
    '         "country": "CA",
    '         "issuing_entity": "QC",
    '         "owner_first_name": "John",
    '         "owner_last_name": "Doe",
    '         "remarks": "test, sxm, check"
    '      }
    '   ]

    <JsonProperty(PropertyName:="plate_list_id")>
    Public Property PlateListID As String

    <JsonProperty(PropertyName:="image")>
    Public Property Image As String

    <JsonProperty(PropertyName:="license_plate_number")>
    Public Property LicensePlateNumber As String

    ''' <summary>
    ''' Kept as text in whatever format the server sends; the sample above shows year/month/day with
    ''' slashes. No date parsing happens here.
    ''' </summary>
    <JsonProperty(PropertyName:="expire_date")>
    Public Property ExpireDate As String

    <JsonProperty(PropertyName:="delete_type")>
    Public Property DeleteType As String

    <JsonProperty(PropertyName:="country")>
    Public Property Country As String

    <JsonProperty(PropertyName:="issuing_entity")>
    Public Property IssuingEntity As String

    <JsonProperty(PropertyName:="owner_first_name")>
    Public Property OwnerFirstName As String

    <JsonProperty(PropertyName:="owner_last_name")>
    Public Property OwnerLastName As String

    ''' <summary>
    ''' Mapped even though the sample above lacks this key. When a reply omits it, the property
    ''' stays Nothing.
    ''' </summary>
    <JsonProperty(PropertyName:="group_name")>
    Public Property GroupName As String

    <JsonProperty(PropertyName:="remarks")>
    Public Property Remarks As String

End Class
Public Class LicensePlateResultResponse
    Inherits DefaultResponse(Of LicensePlateResultBody)
    Public Sub New()
        Me.ResultBody = New LicensePlateResultBody()
    End Sub
End Class

Public Class LicensePlateResultBody
    <JsonProperty(PropertyName:="plate_list_id")>
    Public Property PlateListID As String
End Class

Public Class LPRGroupGetResponse
    Inherits DefaultResponse(Of LPRGroupGetResponseBody)
    Public Sub New()
        Me.ResultBody = New LPRGroupGetResponseBody()
    End Sub
End Class

Public Class LPRGroupGetResponseBody
    <JsonProperty(PropertyName:="groups")>
    Public Property LPRGroups As List(Of LPRGroupGetResponseItem)
    ''' <summary>
    ''' Starting with an empty list means a reply with no groups key yields zero groups rather than
    ''' Nothing. Callers can therefore loop over LPRGroups without a null check.
    ''' </summary>
    Public Sub New()
        LPRGroups = New List(Of LPRGroupGetResponseItem)
    End Sub

End Class

Public Class LPRGroupGetResponseItem

    '{
    '    "group_id": "15073",
    '    "group_name": "Group25"
    '},
    <JsonProperty(PropertyName:="group_id")>
    Public Property GroupID As String

    <JsonProperty(PropertyName:="group_name")>
    Public Property GroupName As String
End Class
Public Class LPRGroupSetResponse
    Inherits DefaultResponse(Of LPRGroupSetResponseBody)
    Public Sub New()
        Me.ResultBody = New LPRGroupSetResponseBody()
    End Sub
End Class
Public Class LPRGroupSetResponseBody
    <JsonProperty(PropertyName:="group_id")>
    Public Property GroupID As String
End Class
Public Class SectionLPRGetResponse
    Inherits DefaultResponse(Of SectionLPRGetResponseBody)
    Public Sub New()
        Me.ResultBody = New SectionLPRGetResponseBody()
    End Sub
End Class

''' <summary>
''' Marked Serializable so the body can also go through .NET runtime serialization, not only JSON.
''' </summary>
<Serializable()>
Public Class SectionLPRGetResponseBody
    <JsonProperty(PropertyName:="result_count")>
    Public Property ResultCount As Integer

    <JsonProperty(PropertyName:="system_type")>
    Public Property SystemType As String

    <JsonProperty(PropertyName:="matching_list")>
    Public Property MatchingList As List(Of SectionLPRGetResponseItem)
    ''' <summary>
    ''' Uses the same empty-list default as LPRGroupGetResponseBody, so an absent matching_list
    ''' reads as zero items instead of Nothing.
    ''' </summary>
    Public Sub New()
        MatchingList = New List(Of SectionLPRGetResponseItem)
    End Sub

End Class
#End Region
