' Face section of an alarm search: inherited cameras plus one alarm type, a matching list ID and
' category names, each dropped from JSON when Nothing.
Imports System.Collections.Generic
Public Class SectionFaceAlarmRequest
    Inherits SectionAlarmRequest
    ''' <summary>
    ''' Type of alarm specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_type")>
    Public Property AlarmType As String

    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="matching_list_id")>
    Public Property MatchingListID As String

    ''' <summary>
    ''' Unlike the other fields, this is a list of categories.
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="category")>
    Public Property Category As List(Of String)

End Class
