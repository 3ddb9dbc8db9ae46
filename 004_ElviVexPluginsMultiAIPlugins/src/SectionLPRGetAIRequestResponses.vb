' Declares data classes that Newtonsoft.Json fills from, or writes to, the JSON of AI recognition
' replies: a licence-plate section result, detected object types with per-camera labels, ranked
' guesses with a likelihood, colour and bag attributes, and face boxes. Each property is bound to
' its JSON key by a JsonProperty attribute, so the key, not the VB name, must match the reply's
' field. The classes hold no logic and share no state; a caller deserializes a reply and reads the
' properties. Keys missing from the JSON leave a property at its default: Nothing for strings and
' lists, zero for numbers.
#Region "Imports"

Imports Newtonsoft.Json

#End Region

''' <summary>
''' 车牌识别响应接口
''' </summary>
<Serializable()>
Public Class SectionLPRGetResponseItem
  Inherits SectionGetResponse


  ''' <summary>
  ''' 车辆抓拍信息
  ''' </summary>
  <JsonProperty(PropertyName:="cameras")> _
  Public Property Cameras As List(Of CameraSectionItem)

  ''' <summary>
  ''' 布控名单名称
  ''' </summary>
  <JsonProperty(PropertyName:="matching_list_name")> _
  Public Property MatchingName As String


  ''' <summary>
  ''' 布控类型
  ''' </summary>
  <JsonProperty(PropertyName:="matching_type")> _
  Public Property MatchingType As String

  ''' <summary>
  ''' 布控组
  ''' </summary>
  <JsonProperty(PropertyName:="target_group_list")> _
  Public Property TargetGroups As List(Of String)


  ''' <summary>
  ''' 匹配规则
  ''' </summary>
  <JsonProperty(PropertyName:="matching_rule")> _
  Public Property MatchingRule As String


  ''' <summary>
  ''' 国家代码
  ''' </summary>
  <JsonProperty(PropertyName:="country_code")> _
  Public Property CountryCode As String


  ''' <summary>
  ''' 所属地区
  ''' </summary>
  <JsonProperty(PropertyName:="issuing_entity")> _
  Public Property IssuingEntity As String


  ''' <summary>
  ''' 方向
  ''' </summary>
  <JsonProperty(PropertyName:="direction")> _
  Public Property Direction As String

  ''' <summary>
  ''' 速度
  ''' </summary>
  <JsonProperty(PropertyName:="speed")> _
  Public Property Speed As Double

  ''' <summary>
  ''' 车辆类型
  ''' </summary>
  <JsonProperty(PropertyName:="vehicle_type")> _
  Public Property VehicleType As String


  ''' <summary>
  ''' 车身颜色
  ''' </summary>
  <JsonProperty(PropertyName:="vehicle_color")> _
  Public Property VehicleColor As String


  ''' <summary>
  ''' 车辆品牌
  ''' </summary>
  <JsonProperty(PropertyName:="vehicle_brand")> _
  Public Property VehicleBrand As String

  ''' <summary>
  ''' 车款
  ''' </summary>
  <JsonProperty(PropertyName:="vehicle_model")> _
  Public Property VehicleModel As String


  ''' <summary>
  ''' 白天/夜间
  ''' </summary>
  <JsonProperty(PropertyName:="day_night")> _
  Public Property DayNight As String
End Class

''' <summary>
''' Groups what an object-detection reply found: the type names in ObjectTypes and, in OtherLabels,
''' extra labels kept per camera.
''' </summary>
Public Class AIVMDObject

  ''' <summary>
  ''' 识别结果类型
  ''' </summary>
  <JsonProperty(PropertyName:="object_type")> _
  Public Property ObjectTypes As List(Of String)


  ''' <summary>
  ''' 其他标签
  ''' </summary>
  <JsonProperty(PropertyName:="others_label")> _
  Public Property OtherLabels As List(Of OtherLabel)

End Class


''' <summary>
''' One camera's extra labels; CameraID ties LabelNames to that camera, and several labels for one
''' camera share a single list.
''' </summary>
Public Class OtherLabel


  <JsonProperty(PropertyName:="camera_id")> _
  Public Property CameraID As String

  <JsonProperty(PropertyName:="label_name")> _
  Public Property LabelNames As List(Of String)
End Class

''' <summary>
''' Holds one plate reading with its Likelihood; a missing likelihood key reads as 0.0, the same as
''' a real zero score.
''' </summary>
Public Class LicensePlateNumberThumbnailResponse
  <JsonProperty(PropertyName:="plate_number")> _
  Public Property PlateNumber As String

  <JsonProperty(PropertyName:="likelihood")> _
  Public Property Likelihood As Double
End Class



Public Class LicensePlateCountryThumbnailResponse
  <JsonProperty(PropertyName:="country_code")> _
  Public Property CountryCode As String

  <JsonProperty(PropertyName:="likelihood")> _
  Public Property Likelihood As Double
End Class


Public Class StateThumbnailResponse
  ''' <summary>
  ''' The key is written with a capital I, unlike issuing_entity in SectionLPRGetResponseItem;
  ''' Json.NET falls back to a case-insensitive name match when reading, so either spelling fills
  ''' State, but serializing writes Issuing_entity.
  ''' </summary>
  <JsonProperty(PropertyName:="Issuing_entity")> _
  Public Property State As String

  <JsonProperty(PropertyName:="likelihood")> _
  Public Property Likelihood As Double
End Class



Public Class VehicleBrandThumbnailResponse

  <JsonProperty(PropertyName:="brand")> _
  Public Property Brand As String

  <JsonProperty(PropertyName:="likelihood")> _
  Public Property Likelihood As Double

End Class

Public Class VehicleModelThumbnailResponse

  <JsonProperty(PropertyName:="model")> _
  Public Property Model As String

  <JsonProperty(PropertyName:="likelihood")> _
  Public Property Likelihood As Double

End Class

''' <summary>
''' Both answers arrive as strings rather than numbers, so any comparison of None against Yes needs
''' parsing first.
''' </summary>
Public Class BagThumbnailResponse

  <JsonProperty(PropertyName:="none")> _
  Public Property None As String

  <JsonProperty(PropertyName:="yes")> _
  Public Property Yes As String
End Class



''' <summary>
''' One string per colour key; a colour the reply leaves out stays Nothing, so check each before
''' use.
''' </summary>
Public Class BagColorThumbnailResponse
  <JsonProperty(PropertyName:="black")> _
  Public Property Black As String
  <JsonProperty(PropertyName:="brown")> _
  Public Property Brown As String
  <JsonProperty(PropertyName:="white")> _
  Public Property White As String
  <JsonProperty(PropertyName:="green")> _
  Public Property Green As String
  <JsonProperty(PropertyName:="red")> _
  Public Property Red As String
  <JsonProperty(PropertyName:="blue")> _
  Public Property Blue As String
  <JsonProperty(PropertyName:="yellow")> _
  Public Property Yellow As String
  <JsonProperty(PropertyName:="orange")> _
  Public Property Orange As String
  <JsonProperty(PropertyName:="purple")> _
  Public Property Purple As String
  <JsonProperty(PropertyName:="pink")> _
  Public Property Pink As String


End Class

''' <summary>
''' Same layout as BagColorThumbnailResponse but with seven colours; orange, purple and pink have no
''' field here, and Json.NET ignores such keys when reading by default.
''' </summary>
Public Class ShoesColorThumbnailResponse
  <JsonProperty(PropertyName:="black")> _
  Public Property Black As String
  <JsonProperty(PropertyName:="white")> _
  Public Property White As String
  <JsonProperty(PropertyName:="brown")> _
  Public Property Brown As String
  <JsonProperty(PropertyName:="yellow")> _
  Public Property Yellow As String
  <JsonProperty(PropertyName:="green")> _
  Public Property Green As String
  <JsonProperty(PropertyName:="blue")> _
  Public Property Blue As String
  <JsonProperty(PropertyName:="red")> _
  Public Property Red As String
End Class

Public Class FaceThumbnailResponse

  <JsonProperty(PropertyName:="version")> _
  Public Property Version As String

  <JsonProperty(PropertyName:="result")> _
  Public Property Result As String


  ''' <summary>
  ''' The JSON array under the key object fills this list; if the key is absent it stays Nothing, so
  ''' check before looping.
  ''' </summary>
  <JsonProperty(PropertyName:="object")> _
  Public Property FaceListThumbnail As List(Of FaceItemThumbnailResponse)

End Class


Public Class FaceItemThumbnailResponse
  ''' <summary>
  ''' Lable is bound to the key label, so renaming the property does not change the JSON key it
  ''' reads.
  ''' </summary>
  <JsonProperty(PropertyName:="label")> _
  Public Property Lable As Integer

  <JsonProperty(PropertyName:="score")> _
  Public Property Score As Double

  ''' <summary>
  ''' XMin, YMin, XMax and YMax are the box corners; its width is XMax minus XMin, e.g. XMin 40 and
  ''' XMax 120 give 80.
  ''' </summary>
  <JsonProperty(PropertyName:="xmin")> _
  Public Property XMin As Integer

  <JsonProperty(PropertyName:="ymin")> _
  Public Property YMin As Integer

  <JsonProperty(PropertyName:="xmax")> _
  Public Property XMax As Integer


  <JsonProperty(PropertyName:="ymax")> _
  Public Property YMax As Integer

  ''' <summary>
  ''' Filled from the JSON key "upshot_score", the score of the second box.
  ''' </summary>
  <JsonProperty(PropertyName:="upshot_score")> _
  Public Property UpshotScore As Double
  ''' <summary>
  ''' The upshot corners use the same layout, so that box's height is UpshotYMax minus UpShotYMin;
  ''' if the reply omits them all four stay 0.
  ''' </summary>
  <JsonProperty(PropertyName:="upshot_xmin")> _
  Public Property UpShotXMin As Integer

  <JsonProperty(PropertyName:="upshot_ymin")> _
  Public Property UpShotYMin As Integer

  <JsonProperty(PropertyName:="upshot_xmax")> _
  Public Property UpShotXMax As Integer

  <JsonProperty(PropertyName:="upshot_ymax")> _
  Public Property UpshotYMax As Integer

End Class
