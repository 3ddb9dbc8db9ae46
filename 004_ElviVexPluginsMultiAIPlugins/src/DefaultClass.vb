Imports Newtonsoft.Json

#Region "=== Default Class ==="
''' <summary>
''' Every response carries status_body. It is created up front, so a response whose status is
''' never touched still serializes as {"status_body":{"status":null,"details":[]}}.
''' </summary>
Public Class BaseResponse
    <JsonProperty(PropertyName:="status_body")>
    Public Property StatusBody As New Body

    Public Overridable Function ToJson() As String
        ' Serializes the runtime type with default settings. Derived classes' result_body is
        ' included, and unset properties are written as null rather than dropped.
        Return JsonConvert.SerializeObject(Me)
    End Function

    ''' <summary>
    ''' Convert current object to formatted json string.
    ''' </summary>
    ''' <returns>Formatted json string of current object</returns>
    Public Overridable Function ToFormattedJson() As String
        ' Calls JsonConvert directly rather than ToJson, so a subclass that overrides ToJson
        ' must override this too to keep both outputs alike. The JToken round trip only
        ' re-indents; key names and order match ToJson.
        Return Linq.JToken.Parse(JsonConvert.SerializeObject(Me)).ToString(Formatting.Indented)
    End Function
End Class

''' <summary>
''' ResultBody starts as Nothing. AlarmsResultResponse and SectionFaceGetResponse assign it in
''' their constructors; a subclass that does not will emit result_body as null.
''' </summary>
Public MustInherit Class DefaultResponse(Of T)
    Inherits BaseResponse
    <JsonProperty(PropertyName:="result_body")>
    Public Property ResultBody As T
End Class


Public Class Body
    <JsonProperty(PropertyName:="status")>
    Public Property Status As String

    ''' <summary>
    ''' Created up front so details is always written as an array, [] when empty.
    ''' </summary>
    <JsonProperty(PropertyName:="details")>
    Public Property Details As New List(Of ItemDetails)

End Class

Public Class ItemDetails
    <JsonProperty(PropertyName:="srv_id")>
    Public Property SrvId As String
    <JsonProperty(PropertyName:="code")>
    Public Property Code As String
    <JsonProperty(PropertyName:="message")>
    Public Property Message As String
End Class

''' <summary>
''' Mobile clients get PascalCase keys (StatusBody, ResultBody, Status, Message) instead of the
''' snake_case keys of BaseResponse. The two hierarchies are not interchangeable, and the mobile
''' status holds a single message rather than a details list.
''' </summary>
Public Class BaseResponseMobile
    <JsonProperty(PropertyName:="StatusBody")>
    Public Property StatusBody As New BodyResponeMobile

    Public Overridable Function ToJson() As String
        Return JsonConvert.SerializeObject(Me)
    End Function

    ''' <summary>
    ''' Convert current object to formatted json string.
    ''' </summary>
    ''' <returns>Formatted json string of current object</returns>
    Public Overridable Function ToFormattedJson() As String
        Return Linq.JToken.Parse(JsonConvert.SerializeObject(Me)).ToString(Formatting.Indented)
    End Function
End Class

Public MustInherit Class DefaultResponseMobile(Of T)
    Inherits BaseResponseMobile
    <JsonProperty(PropertyName:="ResultBody")>
    Public Property ResultBody As T
End Class


Public Class BodyResponeMobile

    <JsonProperty(PropertyName:="Status")>
    Public Property Status As String

    <JsonProperty(PropertyName:="Message")>
    Public Property Message As String
End Class

#End Region

#Region "=== Image Response ==="
Public Class AnalyticImageResponse 'For test
    ''' <summary>
    ''' Version
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="version")>
    Public Property Version As String
    ''' <summary>
    ''' group || people || face || bag || car || motorbike /// "All" or ""// 如果是"All" 或者空代表所有资料都返回。
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="result")>
    Public Property Result As String
    ''' <summary>
    ''' Not initialized, so it stays Nothing unless assigned or present in the JSON. Callers
    ''' must check it before iterating.
    ''' </summary>
    <JsonProperty(PropertyName:="object")>
    Public Property AnalyticThumbnails As List(Of AnalyticImageItemResponse)

End Class
Public Class AnalyticImageItemResponse 'For test

    ''' <summary>
    ''' Lable;从0开始（face：0、body：1、bag：2、car: 3、motorBike：4）
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="label")>
    Public Property Lable As Integer
    ''' <summary>
    ''' Score
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="score")>
    Public Property Score As Double

    ''' <summary>
    ''' 原始图片坐标
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="xmax")>
    Public Property XMax As Integer
    <JsonProperty(PropertyName:="xmin")>
    Public Property XMin As Integer
    <JsonProperty(PropertyName:="ymax")>
    Public Property YMax As Integer
    <JsonProperty(PropertyName:="ymin")>
    Public Property YMin As Integer

    '截图的分数与坐标

    <JsonProperty(PropertyName:="upshot_score")>
    Public Property UpshotScore As Double
    <JsonProperty(PropertyName:="upshot_xmin")>
    Public Property UpShotXMin As Integer
    <JsonProperty(PropertyName:="upshot_ymin")>
    Public Property UpShotYMin As Integer
    <JsonProperty(PropertyName:="upshot_xmax")>
    Public Property UpShotXMax As Integer

    <JsonProperty(PropertyName:="upshot_ymax")>
    Public Property UpshotYMax As Integer

End Class
#End Region

#Region "Alarm Result"
Public Class AlarmsResultResponse
    Inherits DefaultResponse(Of AlarmResultBody)
    ''' <summary>
    ''' Ensures result_body is present even when no alarm is found. SearchResult inside it still
    ''' starts as Nothing.
    ''' </summary>
    Public Sub New()
        ResultBody = New AlarmResultBody
    End Sub
End Class

Public Class AlarmResultBody
    <JsonProperty(PropertyName:="search_session_id")>
    Public Property SessionID As String
    ''' <summary>
    ''' This is a string and is not derived from SearchResult, so whoever fills the body keeps
    ''' the two consistent.
    ''' </summary>
    <JsonProperty(PropertyName:="result_count")>
    Public Property ResultCount As String
    <JsonProperty(PropertyName:="search_result")>
    Public Property SearchResult As List(Of AlarmItemResult)
End Class


''' <summary>
''' Every field is a string, including numeric ones like degree_of_similarity and the
''' coordinates, so values pass through unparsed. The sound, aivmd, anomaly and occupancy
''' objects are not created here; any not assigned for an alarm serialize as null.
''' </summary>
Public Class AlarmItemResult
    ''' <summary>
    ''' アラームが発生した時刻（Timestamp）
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="alarm_date_time")>
    Public Property AlarmDatetime As String

    ''' <summary>
    ''' システム種類("config" or "face_matching")
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="system_type")>
    Public Property SystemType As String
    ''' <summary>
    ''' serv ID
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="srv_id")>
    Public Property SrvId As String
    ''' <summary>
    ''' カメラID
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="camera_id")>
    Public Property CameraID As String

    ''' <summary>
    ''' "matching_list_face" or "matching_list_body" or "sound" or "aivmd" or "anomaly" or "occupancy"
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="alarm_type")>
    Public Property AlarmType As String
    <JsonProperty(PropertyName:="alarm_name")>
    Public Property AlarmName As String
    ''' <summary>
    ''' group_id
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="matching_list_id")>
    Public Property MatchingListID As String
    ''' <summary>
    ''' 01-100
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="degree_of_similarity")>
    Public Property DegreeOfSimilarity As String
    ''' <summary>
    ''' face or body JPEG (base64エンコード形式）
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="detected_thumbnail")>
    Public Property DetectedThumbnail As String
    ''' <summary>
    ''' face or body x座標
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="coordinate_x")>
    Public Property CoordinateX As String
    ''' <summary>
    ''' face or body y座標
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="coordinate_y")>
    Public Property CoordinateY As String
    ''' <summary>
    ''' 登録データから取り出したface or body JPEG (base64エンコード形式）
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="registered_thumbnail")>
    Public Property RegisteredThumbnail As String
    ''' <summary>
    ''' matching_listにアラームが設定されている場合　:　"matching_list"
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="category")>
    Public Property Category As String
    ''' <summary>
    ''' areaID
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="area_id")>
    Public Property AreaID As String

    ''' <summary>
    ''' areaName
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="area_name")>
    Public Property AreaName As String
    ''' <summary>
    ''' audio detection
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="sound")>
    Public Property AudioDetect As AudioDetectItemResult
    ''' <summary>
    ''' aivmd
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="aivmd")>
    Public Property AIVMD As AIVMDItemResult
    ''' <summary>
    ''' anomaly
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="anomaly")>
    Public Property Anomaly As AnomalyItemResult
    ''' <summary>
    ''' occupancy
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="occupancy")>
    Public Property Occupancy As OccupancytItemResult
    ''' <summary>
    ''' lpr: the registered plate that matched
    ''' </summary>
    <JsonProperty(PropertyName:="lpr")>
    Public Property LPR As LPRItemResult
    ''' <summary>
    ''' Name of the AI server the alarm was read from; not part of the reply.
    ''' </summary>
    <JsonIgnore>
    Public Property MultiAIServerName As String
    ''' <summary>
    ''' 通知の確認フラグ
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="notification_confirmed_flag")>
    Public Property NotificationConfirmedFlag As String
    ''' <summary>
    ''' コメントデータ
    ''' </summary>
    ''' <returns></returns>
    <JsonProperty(PropertyName:="comment")>
    Public Property Comment As String
    ''' <summary>
    ''' Door or device and detail of a VI access-control event (AccessControlEventViewModel).
    ''' </summary>
    Public Property AccessControlDoor As String
    Public Property AccessControlDetail As String
End Class
''' <summary>
''' Audio Detect
''' </summary>
Public Class AudioDetectItemResult
    <JsonProperty(PropertyName:="level")>
    Public Property Level As String
    <JsonProperty(PropertyName:="threshold")>
    Public Property Threshold As String
End Class
''' <summary>
''' AIVMD
''' </summary>
Public Class AIVMDItemResult
    <JsonProperty(PropertyName:="detect_object")>
    Public Property DetectObject As String
    <JsonProperty(PropertyName:="likelihood")>
    Public Property Likelihood As String
End Class

''' <summary>
''' occupancy 
''' </summary>
Public Class OccupancytItemResult
    <JsonProperty(PropertyName:="count")>
    Public Property Count As String
    <JsonProperty(PropertyName:="threshold")>
    Public Property Threshold As String
End Class
''' <summary>
''' anomaly
''' </summary>
Public Class AnomalyItemResult
    <JsonProperty(PropertyName:="alarm_area_ratio")>
    Public Property AlarmAreaRatio As String
End Class
#End Region
