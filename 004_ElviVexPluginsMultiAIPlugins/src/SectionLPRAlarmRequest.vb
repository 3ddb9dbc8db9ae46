' Extends the section alarm query with two plate-specific filters, alarm_type and
' matching_list_id, written alongside the keys SectionAlarmRequest already provides; both values
' are passed through unchanged.
Imports Newtonsoft.Json

Public Class SectionLPRAlarmRequest
    Inherits SectionAlarmRequest

    Private _AlarmType As String
    ''' <summary>
    ''' 报警类型 可空
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("alarm_type")> Public Property AlarmType As String
        Get
            Return _AlarmType
        End Get
        Set(value As String)
            _AlarmType = value
        End Set
    End Property

    ''' <summary>
    ''' A list serializes as a JSON array, so one request can filter by several matching lists at
    ''' once.
    ''' </summary>
    Private _MatchingListID As List(Of String)
    ''' <summary>
    ''' 布控库id(可为空 为空时默认查询所有布控库)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("matching_list_id")> Public Property MatchingListID As List(Of String)
        Get
            Return _MatchingListID
        End Get
        Set(value As List(Of String))
            _MatchingListID = value
        End Set
    End Property

End Class
