Imports System.Collections.Generic

''' <summary>
''' Sound alarms accept several types, which are sent as a JSON array under alarm_type.
''' </summary>
Public Class SectionSoundAlarmRequest
    Inherits SectionAlarmRequest
    ''' <summary>
    ''' Type of alarm specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_type")>
    Public Property AlarmType As List(Of String)

End Class
