' Models the thumbnail-get reply: the shared status body plus a result body holding a count, a
' system type and a face matching list.
Imports Newtonsoft.Json

''' <summary>
''' Response For Get Thumbnail
''' </summary>
Public Class SectionFaceGetResponse
    Inherits DefaultResponse(Of SectionFaceGetResponseBody)

    Public Sub New()
        ' Creating the body here means callers can fill it without a null check.
        ResultBody = New SectionFaceGetResponseBody
    End Sub

End Class

Public Class SectionFaceGetResponseBody

    <JsonProperty(PropertyName:="result_count")>
    Public Property ResultCount As String

    <JsonProperty(PropertyName:="system_type")>
    Public Property SystemType As String

    ''' <summary>
    ''' Starts empty, so the list serializes as [] rather than null.
    ''' </summary>
    <JsonProperty(PropertyName:="matching_list")>
    Public Property MatchingList As New List(Of SectionFaceGetResponseItem)

End Class
