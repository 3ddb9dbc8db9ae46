Imports ElviVex.Plugins.Common.Models
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class AlarmNotificationDesinationRequest
    Inherits BaseRequest

    <JsonProperty(PropertyName:="server_id")>
    Public Property ServerId As String

    <JsonProperty(PropertyName:="ip_address")>
    Public Property ServerIp As String

    <JsonProperty(PropertyName:="notification_port")>
    Public Property NotificationPort As String

    ''' <summary>
    ''' These three defaults are assigned when the object is constructed, so a serialized instance
    ''' carries them unless a caller overwrites them.
    ''' </summary>
    <JsonProperty(PropertyName:="device_type")>
    Public Property DeviceType As String = "asm_plugin"

    <JsonProperty(PropertyName:="notification_type")>
    Public Property NotificationType As String = "alarm"

    <JsonProperty(PropertyName:="alarm_kind")>
    Public Property AlarmKind As String = "all_alarm"

End Class

Public Class AlarmNotificationRequest
    Inherits BaseRequest

    <JsonProperty(PropertyName:="server_id")>
    Public Property ServerID As String

    <JsonProperty(PropertyName:="ip_address")>
    Public Property IPAddress As String

    <JsonProperty(PropertyName:="notification_port")>
    Public Property NotificationPort As String

    <JsonProperty(PropertyName:="device_type")>
    Public Property DeviceType As String

    ''' <summary>
    ''' Unlike the destination request, this key holds an array of strings and starts as Nothing.
    ''' </summary>
    <JsonProperty(PropertyName:="notification_type")>
    Public Property NotificationType() As String()

    <JsonProperty(PropertyName:="alarm_kind")>
    Public Property AlarmKind As String

    <JsonProperty(PropertyName:="source_camera")>
    Public Property SourceCamera As String

    <JsonProperty(PropertyName:="source_camera_value")>
    Public Property SourceCameraValue As String

    <JsonProperty(PropertyName:="face_alarm_category")>
    Public Property FaceAlarmCategory As String

End Class

Public Class AlarmNotificationResponse
    Inherits BaseResponse
End Class
