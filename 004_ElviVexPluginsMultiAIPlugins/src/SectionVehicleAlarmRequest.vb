Imports System.Collections.Generic
Public Class SectionVehicleAlarmRequest
    Inherits SectionAlarmRequest
    ''' <summary>
    ''' Type of alarm specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_type")>
    Public Property AlarmType As String

    ''' <summary>
    ''' Same shape as the people section: alarm_type is one string and matching_list_id is a list.
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="matching_list_id")>
    Public Property MatchingListID As List(Of String)

End Class
