''' <summary>
''' ai sever http api parameter info
''' </summary>
Public NotInheritable Class ParameterInfo

  ''' <summary>
  ''' Routes are relative paths with no leading slash; those holding {n} placeholders are templates
  ''' for String.Format.
  ''' </summary>
  Public Const SystemInfo As String = "system/info"  '系统信息
  Public Const ServerInfo As String = "servers/info" '服务器信息 健康度

  'Thumbnail search
  Public Const RecordingThumbnailSearch As String = "thumbnail/search" ' 录像缩略图搜索
  ''' <summary>
  ''' String.Format(RecordingThumbnailSearchResult, "abc", 0, 20) gives
  ''' "thumbnail/search/abc?result-from=0&amp;result-count=20"; the second and third values fill the
  ''' paging query.
  ''' </summary>
  Public Const RecordingThumbnailSearchResult As String = "thumbnail/search/{0}?result-from={1}&result-count={2}" ' 录像缩略图搜索结果
  Public Const ThumbnailImageInfo As String = "thumbnail?thumbnail-key={0}" ' 缩略图信息

  Public Const AlarmThumbnailSearch As String = "ai-alarm/search" ' 报警缩略图搜索
  ''' <summary>
  ''' Same three-placeholder layout as the recording result route, under the ai-alarm prefix.
  ''' </summary>
  Public Const AlarmThumbnailSearchResult As String = "ai-alarm/search/{0}?result-from={1}&result-count={2}" ' 报警缩略图搜索结果 

  'Matching list 
  Public Const SetMatchingAPI As String = "matchinglist" ' 设置布控BODY中是具体信息
  ''' <summary>
  ''' Takes three values, each filling one path segment in order after "matchinglist/".
  ''' </summary>
  Public Const DeleteMatchingAPI As String = "matchinglist/{0}/{1}/{2}"
  Public Const UpdateMatchingAPI As String = "matchinglist/{0}" ' 更新布控/取消布控
  Public Const GetMatchingAPI As String = "matchinglist/list" ' 获取所有布控

  ''' <summary>
  ''' The single placeholder fills the segment before "/cancel".
  ''' </summary>
  Public Const CancelSearchAPI As String = "search/{0}/cancel" ' 取消搜索任务

  Public Const CameraInfoAPI As String = "cameras/info"

  Public Const SystemLogAPI As String = "system/log"

  Public Const GetDetectionFramInfoAPI As String = "detection_frame_info/get"

  Public Const PeopleSearchInfoAPI As String = "people/info/search"
  ''' <summary>
  ''' Single-placeholder template extending the route above it.
  ''' </summary>
  Public Const PeopleSearchResultAPI As String = "people/info/search/{0}"

  Public Const PersionInfoGet As String = "person_info/get"

  Public Const DeviceInfoList As String = "device_info/list"

  '' Mobile
  Public Const AlarmInfoMobileShared As String = "ai_alarm_info/mobile_share"
  Public Const AlarmInfoResultMobileShared As String = "ai_search_result/mobile_share"

  Public Const PushAlarmUser As String = "alarms/push_alarm_user"

  Public Const UsersMobileList As String = "users/list"
  '' V1.1 版本新增
  Public Const AlarmActionRequest As String = "alarm/check"
  ''' <summary>
  ''' Same action path as AlarmActionRequest, with a "v1.1/" prefix added.
  ''' </summary>
  Public Const AlarmCheck As String = "v1.1/alarm/check"
  ' Message server protocol
  Public Const AlarmNotificationRequest As String = "ai/v1.1/notification"
  Public Const AttributeSearchAPI As String = "v1.1/attribute"
End Class
