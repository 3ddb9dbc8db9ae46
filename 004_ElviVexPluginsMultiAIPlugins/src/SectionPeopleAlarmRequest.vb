Imports System.Collections.Generic
Public Class SectionPeopleAlarmRequest
    Inherits SectionAlarmRequest
    ''' <summary>
    ''' Type of alarm specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_type")>
    Public Property AlarmType As String

    ''' <summary>
    ''' Several matching list IDs can be sent. A Nothing list omits matching_list_id from the JSON.
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="matching_list_id")>
    Public Property MatchingListID As List(Of String)

End Class
