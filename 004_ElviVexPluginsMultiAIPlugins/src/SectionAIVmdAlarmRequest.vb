Imports System.Collections.Generic
''' <summary>
''' AlarmType is a list here, unlike the single string in the face section.
''' </summary>
Public Class SectionAIVmdAlarmRequest
    Inherits SectionAlarmRequest
    ''' <summary>
    ''' Type of alarm specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_type")>
    Public Property AlarmType As List(Of String)

End Class
