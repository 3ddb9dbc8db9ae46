''' <summary>
''' Request body for acting on one alarm. The alarm is picked out by AlarmDateTime together with
''' CameraID. Any property left as Nothing is dropped from the JSON that ToJson writes.
''' </summary>
Public Class AlarmActionRequest
    Inherits BaseRequest
    ''' <summary>
    ''' Date-time of alarm used to identify event
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>YYYYMMDDhhmmss</remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="alarm_date_time")>
    Public Property AlarmDateTime As String


    ''' <summary>
    ''' Head_office + Camera_code
    ''' All numbers shall follow the notations below
    ''' 10 digits number
    ''' - First 4 numbers represents head-office number (head_number)
    ''' - Last 6 numbers represents camera code (cam code)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="camera_id")>
    Public Property CameraID As String

    ''' <summary>
    ''' Command of action
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="command")>
    Public Property Command As String

    ''' <summary>
    ''' Mobile memo
    ''' Description of action if necessary
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="comment")>
    Public Property Comment As String

End Class
