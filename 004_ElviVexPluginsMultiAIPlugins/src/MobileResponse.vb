' Defines the JSON shapes for a mobile-facing service, read and written through Json.NET attribute
' mappings. Each JsonProperty name fixes the key on the wire, so a VB member can be renamed freely
' but its key must stay as it is. Each response class wraps a body type through a generic base and
' creates that body in its constructor. Camera and server data nest by system type, then server,
' then cameras or server details. Nearly every scalar, ports and coordinates included, travels as
' a string, so callers parse numbers themselves.
Imports Newtonsoft.Json

''' <summary>
''' One image's vehicle position and size. All four values are strings, so any arithmetic needs
''' parsing first, and a key missing from the JSON leaves its property Nothing.
''' </summary>
Public Class VehicleImageItemResponse
    Public Sub New()
    End Sub

    <JsonProperty(PropertyName:="image_id")>
    Public Property ImageId As String

    <JsonProperty(PropertyName:="thumbnail_key")>
    Public Property ThumbnailKey As String

    <JsonProperty(PropertyName:="vehicle_coordinate_x")>
    Public Property VehicleCoordinateX As String

    <JsonProperty(PropertyName:="vehicle_coordinate_y")>
    Public Property VehicleCoordinateY As String

    <JsonProperty(PropertyName:="vehicle_width")>
    Public Property VehicleWidth As String

    <JsonProperty(PropertyName:="vehicle_height")>
    Public Property VehicleHeight As String


End Class

Public Class SetMatchingResponse
    Inherits DefaultResponse(Of SetMatchingResponseBody)
    ''' <summary>
    ''' Creating the body here gives a new response a non-null ResultBody, so callers can set
    ''' MatchingListID without allocating the body first.
    ''' </summary>
    Public Sub New()
        ResultBody = New SetMatchingResponseBody()
    End Sub
End Class

Public Class SetMatchingResponseBody
    Public Sub New()
    End Sub

    ''' <summary>
    ''' This is a public field rather than a property; Json.NET maps public fields as well, so the
    ''' key still applies.
    ''' </summary>
    <JsonProperty(PropertyName:="matching_list_id")>
    Public MatchingListID As String
End Class

''' <summary>
''' Its keys repeat the property names exactly, in PascalCase, unlike the snake_case keys of the
''' response types. Any other members come from BaseRequest.
''' </summary>
Public Class AlarmUserRequest
    Inherits BaseRequest

    <JsonProperty(PropertyName:="EventTime")>
    Public Property EventTime As String

    <JsonProperty(PropertyName:="CameraID")>
    Public Property CameraID As String

    <JsonProperty(PropertyName:="AlertName")>
    Public Property AlertName As String

    <JsonProperty(PropertyName:="Image1Name")>
    Public Property Image1Name As String

    <JsonProperty(PropertyName:="Image1URL")>
    Public Property Image1URL As String

    <JsonProperty(PropertyName:="Image2Name")>
    Public Property Image2Name As String

    <JsonProperty(PropertyName:="Image2URL")>
    Public Property Image2URL As String

    <JsonProperty(PropertyName:="Area")>
    Public Property Area As String

    <JsonProperty(PropertyName:="Category")>
    Public Property Category As String

    ''' <summary>
    ''' If it is never set, this list stays Nothing, and Json.NET's default settings write it as
    ''' null rather than as an empty array.
    ''' </summary>
    <JsonProperty(PropertyName:="UserIDList")>
    Public Property UserIDList As List(Of String)

    <JsonProperty(PropertyName:="Other1")>
    Public Property Other1 As String

    <JsonProperty(PropertyName:="Other2")>
    Public Property Other2 As String

End Class

''' <summary>
''' This response uses the mobile variant of the response base, while the matching, camera and
''' server responses use DefaultResponse.
''' </summary>
Public Class UserResultResponse
    Inherits DefaultResponseMobile(Of UserResultBody)
    Public Sub New()
        ResultBody = New UserResultBody()
    End Sub
End Class

Public Class UserResultBody
    ''' <summary>
    ''' The list is not initialized, so it is Nothing until it is assigned or filled by
    ''' deserialization.
    ''' </summary>
    <JsonProperty(PropertyName:="ListUser")>
    Public Property ListUser As List(Of UserItemResult)
End Class
Public Class UserItemResult
    <JsonProperty(PropertyName:="UserID")>
    Public Property UserID As String

    <JsonProperty(PropertyName:="UserName")>
    Public Property UserName As String


End Class

Public Class CameraInfoResponse
    Inherits DefaultResponse(Of CameraGetResponse)
    ''' <summary>
    ''' As with the other responses, the constructor ensures ResultBody is never Nothing on a new
    ''' instance.
    ''' </summary>
    Public Sub New()
        ResultBody = New CameraGetResponse()
    End Sub
End Class

Public Class CameraGetResponse
    ''' <summary>
    ''' The list starts empty, so a fresh response serializes as an empty array. On read, Json.NET's
    ''' default handling adds incoming items to this existing list.
    ''' </summary>
    <JsonProperty(PropertyName:="system_type_list")>
    Public Property SystemTypeList As List(Of CameraSystemType) = New List(Of CameraSystemType)()

End Class

''' <summary>
''' This is the first level of the camera tree: one system type holding its servers, each of which
''' holds its cameras.
''' </summary>
Public Class CameraSystemType

    <JsonProperty(PropertyName:="system_type")>
    Public Property SystemType As String


    <JsonProperty(PropertyName:="srv_id_list")>
    Public Property SrvIdList As List(Of SrvIdItem)
End Class


Public Class SrvIdItem
    <JsonProperty(PropertyName:="srv_id")>
    Public Property SrvId As String

    <JsonProperty(PropertyName:="hostname")>
    Public Property Hostname As String

    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CamerasInfoItem)

End Class

Public Class CamerasInfoItem

    <JsonProperty(PropertyName:="camera_id")>
    Public Property CameraId As String

    <JsonProperty(PropertyName:="camera_ip")>
    Public Property CameraIP As String

    <JsonProperty(PropertyName:="camera_model")>
    Public Property CameraModel As String

    <JsonProperty(PropertyName:="camera_name")>
    Public Property CameraName As String

    <JsonProperty(PropertyName:="http_port")>
    Public Property HTTPPort As String

    <JsonProperty(PropertyName:="https_port")>
    Public Property HTTPSPort As String

    <JsonProperty(PropertyName:="communication_mode")>
    Public Property CommunicationMode As String

    <JsonProperty(PropertyName:="meta_protocol")>
    Public Property MetaProtocol As String

    <JsonProperty(PropertyName:="user_name")>
    Public Property Username As String

    ''' <summary>
    ''' Each camera can list several capabilities as separate strings.
    ''' </summary>
    <JsonProperty(PropertyName:="ai_capability")>
    Public Property AICapability As List(Of String)

    <JsonProperty(PropertyName:="is_enabled")>
    Public Property IsEnabled As String

    ''' <summary>
    ''' Some member names differ from their keys: NXRChannel reads nxr_regist_ch and NXRPort reads
    ''' nxr_https_port, so search by key when matching payloads.
    ''' </summary>
    <JsonProperty(PropertyName:="nxr_regist_ch")>
    Public Property NXRChannel As String

    <JsonProperty(PropertyName:="nxr_ip_address")>
    Public Property NXRIPAddr As String

    <JsonProperty(PropertyName:="nxr_https_port")>
    Public Property NXRPort As String

    <JsonProperty(PropertyName:="nxr_enc_user_name")>
    Public Property NXRUsername As String

    <JsonProperty(PropertyName:="nxr_enc_password")>
    Public Property NXRPassword As String

    <JsonProperty(PropertyName:="rcv_notification_port")>
    Public Property NotificationPort As String

End Class


''' <summary>
''' A per-camera status snapshot. The timestamps are kept as raw strings, with no parsing or format
''' check here.
''' </summary>
Public Class CameraStatus

    <JsonProperty(PropertyName:="connection")>
    Public Property Connection As String

    <JsonProperty(PropertyName:="last_recieved_time")>
    Public Property LastRecievedTime As String

    <JsonProperty(PropertyName:="last_diag_time")>
    Public Property LastDiagTime As String

    <JsonProperty(PropertyName:="last_diag_result")>
    Public Property LastDiagResult As String


End Class


Public Class ServerInfoResponse
    Inherits DefaultResponse(Of ServerResponse)
    ''' <summary>
    ''' The body is created up front, as in the camera response.
    ''' </summary>
    Public Sub New()
        ResultBody = New ServerResponse()
    End Sub
End Class
Public Class ServerResponse
    <JsonProperty(PropertyName:="system_type_list")>
    Public Property SystemTypeList As List(Of ServerInfoResult) = New List(Of ServerInfoResult)()

End Class
Public Class ServerInfoResult
    <JsonProperty(PropertyName:="system_type")>
    Public Property SystemType As String

    <JsonProperty(PropertyName:="srv_id_list")>
    Public Property SrvIdList As List(Of ServerItemResult)
End Class
Public Class ServerItemResult
    ''' <summary>
    ''' This uses the same srv_id and hostname keys as SrvIdItem, but the member is named ServerId
    ''' here.
    ''' </summary>
    <JsonProperty(PropertyName:="srv_id")>
    Public Property ServerId As String

    <JsonProperty(PropertyName:="hostname")>
    Public Property Hostname As String

    <JsonProperty(PropertyName:="ip_address")>
    Public Property IPAddress As String

    <JsonProperty(PropertyName:="communication_mode")>
    Public Property CommunicationMode As String

    <JsonProperty(PropertyName:="http_port_client")>
    Public Property HttpPortClient As String

    <JsonProperty(PropertyName:="https_port_client")>
    Public Property HttpsPortClient As String

    <JsonProperty(PropertyName:="user_name")>
    Public Property Username As String

    <JsonProperty(PropertyName:="notification_port")>
    Public Property NotificationPort As String

    ''' <summary>
    ''' This can hold several notification types, while the notification port above is a single
    ''' value.
    ''' </summary>
    <JsonProperty(PropertyName:="notification_type")>
    Public Property NotificationType As List(Of String)

    <JsonProperty(PropertyName:="vms_type")>
    Public Property VMSType As String

    <JsonProperty(PropertyName:="https_port_tool")>
    Public Property HttpsPortTool As String

    ''' <summary>
    ''' Version values stay as text, so comparing them needs explicit parsing.
    ''' </summary>
    <JsonProperty(PropertyName:="reg_api_version")>
    Public Property RegAPIVersion As String

    <JsonProperty(PropertyName:="get_api_version")>
    Public Property GetAPIVersion As String

    <JsonProperty(PropertyName:="soft_version")>
    Public Property SoftVersion As String


End Class
