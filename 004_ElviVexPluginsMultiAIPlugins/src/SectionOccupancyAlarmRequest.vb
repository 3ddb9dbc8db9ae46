Public Class SectionOccupancyAlarmRequest
    Inherits SectionAlarmRequest
    ''' <summary>
    ''' Type of alarm specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_type")>
    Public Property AlarmType As String

    Public Sub New()
        ' Set in the constructor, so alarm_type "occupancy" is sent unless the caller clears it.
        Me.AlarmType = "occupancy"
    End Sub
End Class
