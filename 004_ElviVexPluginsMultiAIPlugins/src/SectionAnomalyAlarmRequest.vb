Imports System.Collections.Generic
''' <summary>
''' Accepts several alarm types at once, sent as a JSON array under alarm_type.
''' </summary>
Public Class SectionAnomalyAlarmRequest
    Inherits SectionAlarmRequest
    ''' <summary>
    ''' Type of alarm specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_type")>
    Public Property AlarmType As List(Of String)

End Class
