''' <summary>
''' Holds the plug-in's shared literals as compile-time constants plus one Shared ReadOnly array, so
''' nothing here keeps state or runs by itself. The largest groups are .NET regular-expression
''' patterns that each pull one field out of a space-separated KEY=value event line, lower-case
''' tokens and column names for search criteria, date and time format strings, ffmpeg argument
''' templates with String.Format placeholders, and names under which settings are stored. Callers
''' match on these exact texts, so changing a value changes what is parsed, sent or looked up.
''' Several constants share one value, so edit the one whose name fits the use.
''' </summary>
Public Class AppConstant
    ''' <summary>
    ''' Each "KEY=(.*?) " pattern captures the shortest run after KEY= up to the next space. For
    ''' example, EventCameraID on "GUID=cam7 CH=2" captures "cam7". A value that contains a space is
    ''' cut at that space. A key whose value is not followed by a space does not match at all. The
    ''' patterns are not anchored, so they match the first occurrence of the key text anywhere in
    ''' the line.
    ''' </summary>
    Public Const EventTime = "EVENTTIME=(.*?) "
    Public Const EventCameraID = "GUID=(.*?) "
    Public Const EventAlertName = "ALERTNAME=(.*?) "
    Public Const EventImage1Name = "IMG1NAME=(.*?) "
    ''' <summary>
    ''' Shares the DCTPATH key with AnomalyImageData. This pattern needs a following space, while
    ''' that one runs to the end of the line.
    ''' </summary>
    Public Const EventImage1Data = "DCTPATH=(.*?) "
    Public Const EventImage2Name = "IMG2NAME=(.*?) "
    Public Const EventImage2Data = "REGPATH=(.*?) "
    Public Const EventConfirmedFlag = "FLAG=(.*?) "
    Public Const EventDeviceIp = "IP=(.*?) "
    Public Const EventDeviceMAC = "MAC=(.*?) "
    ''' <summary>
    ''' Ends in $ instead of a space, so it matches CH when it is the last field: "GUID=cam7 CH=2"
    ''' gives "2", where EventChNumber1 finds no space after "2" and fails. If CH sits mid-line,
    ''' this pattern captures the rest of the line, such as "2 IP=x".
    ''' </summary>
    Public Const EventChNumber = "CH=(.*?)$"
    Public Const EventChNumber1 = "CH=(.*?) "
    Public Const EventCameraRegisteredRecorder = "VIA_DEVICE=(.*?) "

    Public Const FaceEventCategory = "CATEGORY=(.*?) "
    Public Const EventMatchingId = "REGID=(.*?) "
    Public Const FaceOther1 = "SCORE=(.*?) "

    Public Const AiVmdOther1 = "OBJECT=(.*?) "
    ''' <summary>
    ''' Has the same text as OccupancyArea and AnomalyArea. "AREA=" does not occur inside
    ''' "AREANAME=" or "ALMAREARATIO=", so those keys are not picked up by it.
    ''' </summary>
    Public Const AiVmdArea = "AREA=(.*?) "
    ''' <summary>
    ''' Runs to the end of the line, so it only fits when LIKELIHOOD is the final field.
    ''' </summary>
    Public Const AiVmdLikelihood = "LIKELIHOOD=(.*?)$"

    Public Const SoundOther1 = "LEVEL=(.*?) "
    ''' <summary>
    ''' Identical to OccupancyOther2. Both capture the first THRESHOLD value in the line.
    ''' </summary>
    Public Const SoundOther2 = "THRESHOLD=(.*?) "

    Public Const FailureType = "TYPE=(.*?) "
    Public Const EventServerID = "SRVID=(.*?) "
    ''' <summary>
    ''' The "&lt;" after "MESSAGE=" must be present and stays outside the group.
    ''' "MESSAGE=&lt;timeout X=1" captures "timeout", and any later words of the message are lost at
    ''' the first space.
    ''' </summary>
    Public Const FailureMessage = "MESSAGE=<(.*?) "
    Public Const AlertCode = "ALERTCODE=(.*?) "

    Public Const OccupancyOther1 = "COUNT=(.*?) "
    Public Const OccupancyOther2 = "THRESHOLD=(.*?) "
    Public Const OccupancyArea = "AREA=(.*?) "

    Public Const AnomalyArea = "AREA=(.*?) "
    Public Const AnomalyAreaName = "AREANAME=(.*?) "
    Public Const AnomalyAlmAreaRatio = "ALMAREARATIO=(.*?) "
    Public Const AnomalyImageData = "DCTPATH=(.*?)$"

    Public Const PlayButtonIconName = "PlayIcon"
    Public Const FaceDetectFileName = "detect_face.bmp"
    Public Const FaceSelectFileName = "detect_face_select.bmp"
    Public Const FaceCheckAreaFileName = "detect_face_area.bmp"
    Public Const TempImageFileName = "temp_image"
    Public Const PeopleSelectFileName = "detect_people_select.bmp"

    ''' <summary>
    ''' The eight direction values cover the border positions around a centre; none of them names
    ''' the centre itself.
    ''' </summary>
    Public Const LeftUpDirectionRequestValue = "upper-left-corner"
    Public Const LeftDirectionRequestValue = "middle-left"
    Public Const LeftDownDirectionRequestValue = "lower-left-corner"
    Public Const UpDirectionRequestValue = "top-middle"
    Public Const DownDirectionRequestValue = "bottom-middle"
    Public Const RightUpDirectionRequestValue = "upper-right-corner"
    Public Const RightDirectionRequestValue = "middle-right"
    Public Const RightDownDirectionRequestValue = "lower-right-corner"

    ''' <summary>
    ''' Numeric constants without "As" take their type from the literal: 3 here is Integer, while
    ''' 1.0 at SimilarityFeatureDefaultValue is Double. SearchRetryTime and RetryRequest are
    ''' separate constants that happen to share the value 3.
    ''' </summary>
    Public Const SearchRetryTime = 3
    Public Const MaxAlarmItem = 100
    Public Const MaxAIServer = 100
    Public Const SimilarityFaceSearchDefaultValue = 10
    Public Const SimilarityFeatureDefaultValue = 1.0
    ''' <summary>
    ''' OnValue is lower-case "on" and MatchingStatusOn is "On". An ordinal string comparison treats
    ''' them as different.
    ''' </summary>
    Public Const OnValue = "on"
    Public Const MatchingStatusOn = "On"
    Public Const MatchingStatusOff = "Off"
    Public Const IconDisableText = "disable"

    Public Const GenderMale = "male"
    Public Const GenderFemale = "female"

    ''' <summary>
    ''' The age labels are contiguous and inclusive. An age of 60 belongs under "21-60" and 61 under
    ''' "61+".
    ''' </summary>
    Public Const DisplayText10Age = "0-10"
    Public Const DisplayText1120Age = "11-20"
    Public Const DisplayText2160Age = "21-60"
    Public Const DisplayText60PlusAge = "61+"

    Public Const LongHairValueText = "long-hair"
    Public Const ShortHairValueText = "short-hair"
    Public Const NoHairValueText = "hat"
    Public Const LongShirtValueText = "long-sleeves"
    Public Const ShortShirtValueText = "short-sleeves"
    Public Const LongPantsValueText = "long"
    Public Const ShortPantsValueText = "short"
    Public Const MasKValueText = "have-mask"
    Public Const NoMaskValueText = "no-mask"

    Public Const SendanVehicleType = "sedan"
    Public Const VanVehicleType = "van"
    Public Const SUVVehicleType = "suv"
    Public Const TruckVehicleType = "truck"
    Public Const BusVehicleType = "bus"
    Public Const PickupTruckVehicleType = "pickup"
    Public Const TwoWheelsVehicleType = "two-wheels"

    Public Const BagValueRequest = "bag"
    Public Const BackpacksValueRequest = "backpack"
    ''' <summary>
    ''' "none" is also the value of NoGlassesValueRequest, NoHatValueRequest, NoBeardValueRequest,
    ''' NoMaskValueRequest and NoneValue.
    ''' </summary>
    Public Const NoBagValueRequest = "none"

    Public Const SkinLightValueRequest = "light"
    Public Const SkinMiddleValueRequest = "mid"
    Public Const SkinDarkValueRequest = "dark"

    ''' <summary>
    ''' "yes" equals BeardValueRequest and YesValue.
    ''' </summary>
    Public Const SunglassesValueRequest = "yes"
    Public Const NoGlassesValueRequest = "none"

    Public Const CapHatValueRequest = "cap_hat"
    Public Const KnitHatValueRequest = "knit-hat"
    Public Const NoHatValueRequest = "none"

    Public Const BeardValueRequest = "yes"
    Public Const NoBeardValueRequest = "none"

    Public Const MaskWhiteValueRequest = "white"
    Public Const MaskBlackValueRequest = "black"
    Public Const NoMaskValueRequest = "none"

    ''' <summary>
    ''' These are spelled as the member names of the WPF Visibility enumeration, so [Enum].Parse can
    ''' turn them into Visibility values.
    ''' </summary>
    Public Const CollapsedValue = "Collapsed"
    Public Const VisibleValue = "Visible"
    Public Const LowValue = "low"
    Public Const MiddleValue = "middle"
    Public Const HighValue = "high"
    Public Const NoneValue = "none"
    Public Const YesValue = "yes"
    Public Const NoValue = "no"
    Public Const PhysicalValue = "physical"
    Public Const StopMatchingValue = "stop-matching"
    Public Const EnableValue = "enable"
    Public Const DisableValue = "disable"

    ''' <summary>
    ''' Has no seconds, unlike the other response formats. A parse that uses it fails on text that
    ''' contains seconds.
    ''' </summary>
    Public Const ExpiredDateFormatResponse = "yyyy-MM-dd HH:mm"
    Public Const RecordingSearchName = "RecordingSearchControl"
    Public Const RetryRequest = 3

    Public Const FaceAlarmDetected = "Detected face"
    Public Const ResponseAlarmDateFormat = "yyyy-MM-dd HH:mm:ss.fff"
    ''' <summary>
    ''' In a custom format, ":" is replaced by the culture's time separator and "/" by its date
    ''' separator. Formatting with this culture keeps those characters fixed whatever the user's
    ''' regional settings are.
    ''' </summary>
    Public Const FormatEnUs = "en-US"
    Public Const DateFormatValueRequest = "yyyy-MM-dd HH:mm:ss"
    Public Const DateFormatResponseRecording = "yyyy-MM-dd HH:mm:ss.fff"
    ''' <summary>
    ''' "00" is not a .NET date specifier, so it is printed literally. A time of 14:37 comes out as
    ''' "14:00".
    ''' </summary>
    Public Const DateAndHoursFormatResponse = "yyyy-MM-dd HH:00"
    Public Const DateFormatAlarmAction = "yyyy-MM-dd HH:mm:ss.fff"
    Public Const DateFormatDay = "yyyy-MM-dd"

    ''' <summary>
    ''' Response codes are five-character text compared as strings, not numbers. "00000" is also
    ''' ResponseCodeSusscess.
    ''' </summary>
    Public Const ResponseCode00000 = "00000"
    Public Const ResponseCode00001 = "00001"
    Public Const ResponseCode00002 = "00002"
    Public Const ResponseCode00003 = "00003"
    Public Const ResponseCodeS0001 = "S0001"
    Public Const ResponseCodeS0002 = "S0002"
    Public Const ResponseCodeS0003 = "S0003"
    Public Const ResponseCodeS0009 = "S0009"
    Public Const ResponseCodeS0011 = "S0011"
    Public Const ResponseCodeC0001 = "C0001"
    Public Const ResponseCodeC0002 = "C0002"
    Public Const ResponseCodeC0003 = "C0003"
    Public Const ResponseCodeC0004 = "C0004"
    Public Const ResponseCodeC0005 = "C0005"
    Public Const ResponseCodeC0006 = "C0006"
    Public Const ResponseCodeC0007 = "C0007"
    Public Const ResponseCodeC0008 = "C0008"
    Public Const ResponseCodeX0001 = "X0001"
    Public Const ResponseCodeX0002 = "X0002"

    ''' <summary>
    ''' Both are subkey paths under a class root, and neither includes a root key. The X64 path goes
    ''' through WOW6432Node, the view in which 32-bit class registrations appear on 64-bit Windows.
    ''' </summary>
    Public Const CodecPathX64 = "WOW6432Node\CLSID\{9041359C-0701-4697-A076-B9E9F5CC333D}"
    Public Const CodecPathX86 = "CLSID\{9041359C-0701-4697-A076-B9E9F5CC333D}"
    Public Const ArbitraryValue = "Arbitrary"

    ''' <summary>
    ''' Differs in case from MatchingStatusColumn ("matching_status"), so the two are not
    ''' interchangeable in case-sensitive lookups.
    ''' </summary>
    Public Const MatchingStatusAttributeValue = "Matching_Status"
    Public Const GenderAttributeValue = "gender"
    Public Const AgeAttributeValue = "age"

    'People
    Public Const BagAttributeValue = "bag"
    Public Const BagColorAttributeValue = "bag_color"
    Public Const HairStyleAttributeValue = "hair_style"
    Public Const HairColorAttributeValue = "hair_color"
    Public Const UpperGarmentAttributeValue = "upper_garment"
    Public Const UpperColorAttributeValue = "upper_color"
    Public Const LowerGarmentAttributeValue = "lower_garment"
    Public Const LowerColorAttributeValue = "lower_color"
    Public Const BelongingsAttributeValue = "belongings"
    Public Const SunglassesAttributeValue = "sunglasses"
    Public Const FaceMaskAttributeValue = "face_mask"
    Public Const SkinColorAttributeValue = "skin_color"
    Public Const BeardAttributeValue = "beard"
    Public Const ShoesAttributeValue = "shoes"
    Public Const ShoesColorAttributeValue = "shoes_color"
    ''' <summary>
    ''' Each exclude_ name pairs with the colour attribute of the same part: hair_color, upper_color
    ''' and lower_color.
    ''' </summary>
    Public Const ExcludeHairColorAttributeValue = "exclude_hair_color"
    Public Const ExcludeUpperColorAttributeValue = "exclude_upper_color"
    Public Const ExcludeLowerColorAttributeValue = "exclude_lower_color"
    Public Const DayNightAttributeValue = "day_night"
    Public Const HairAttributeValue = "hair"
    Public Const UpperAttributeValue = "upper"
    Public Const LowerAttributeValue = "lower"

    'Vehicle
    Public Const VehicleTypeAttributeValue = "vehicle_type"
    Public Const VehicleColorAttributeValue = "vehicle_color"
    Public Const ExcludeVehicleColorAttributeValue = "exclude_vehicle_color"

    'Alarm XML
    Public Const XMLRootNode = "/Alarm"
    ''' <summary>
    ''' XMLRootNode starts with "/", so it is an absolute XPath to the document's root element.
    ''' These node names have no slash and are element names below it.
    ''' </summary>
    Public Const EventTimeNode = "EventTime"
    Public Const CameraIDNode = "CameraID"
    Public Const AlertNameNode = "AlertName"
    Public Const Image1NameNode = "Image1Name"
    Public Const Image1URLNode = "Image1URL"
    Public Const Image1DataNode = "Image1Data"
    Public Const Image2NameNode = "Image2Name"
    Public Const Image2URLNode = "Image2URL"
    Public Const Image2DataNode = "Image2Data"
    Public Const CategoryNode = "Category"
    Public Const AreaNode = "Area"
    Public Const Other1Node = "Other1"
    Public Const Other2Node = "Other2"

    ''' <summary>
    ''' "T" and "Z" are not .NET custom format specifiers, so both are copied literally and "Z" is
    ''' never turned into an offset. The variants differ only in fraction digits (ff two, f one, fff
    ''' three, none in DateFormat3) and in whether the Z is present.
    ''' </summary>
    Public Const DateFormat = "yyyy-MM-ddTHH:mm:ss.ffZ"
    Public Const DateFormat2 = "yyyy-MM-ddTHH:mm:ss.fZ"
    Public Const DateFormat3 = "yyyy-MM-ddTHH:mm:ssZ"
    Public Const DateFormat4 = "yyyy-MM-ddTHH:mm:ss.f"
    Public Const DateFormat5 = "yyyy-MM-ddTHH:mm:ss.ff"
    Public Const DateFormat6 = "yyyy-MM-ddTHH:mm:ss.fffZ"
    ''' <summary>
    ''' Uses "/", which is the culture date separator in a custom format. It yields slashes only
    ''' under a culture such as en-US.
    ''' </summary>
    Public Const DateFormat7 = "yyyy/MM/dd HH:mm:ss"

    ''' <summary>
    ''' Has no separators at all. FileFormatDate, ExportFileFormatDate and SaveThumbnailDateFormat
    ''' use underscores, so none of these contains the colon that Windows file names cannot hold.
    ''' </summary>
    Public Const ExportResultsDateFormat = "yyyyMMddHHmmss"

    Public Const AlarmUserTypeAdmin = "Admin message"
    Public Const AlarmUserCategory = "1"

    Public Const EqualValue = "equal"
    Public Const LikeValue = "like"
    Public Const RangeValue = "range"
    Public Const IncludeValue = "include"
    Public Const AndValue = "and"

    Public Const MatchingListIdColumn = "matching_list_id"
    Public Const LastNameColumn = "last_name"
    Public Const FirstNameColumn = "first_name"
    Public Const RemarksColumn = "remarks"
    Public Const AgeColumn = "age"
    Public Const GenderColumn = "gender"
    Public Const MatchingStatusColumn = "matching_status"
    Public Const SimilarityColumn = "similarity"
    Public Const AreaIdColumn = "area_id"
    Public Const CategoryColumn = "category"

    Public Const FaceMatchingSearchByList = "list"
    Public Const FaceMatchingSearchByDataCount = "data-count"
    Public Const FaceMatchingSearchByPeopleCount = "people-count"
    Public Const ShotDateValue = "shot-date-time"
    Public Const SortDescendingValue = "desc"
    Public Const SortAscendingValue = "asc"
    Public Const SortRelevanceValue = "similarity"
    ''' <summary>
    ''' ResultFromValue and ResultCountValue are text, while MaxResult is an Integer.
    ''' </summary>
    Public Const ResultFromValue = "1"
    Public Const ResultCountValue = "100"

    Public Const LogFileTitle = "logs_"
    Public Const LogFileDirectory = "C:\Temp\Logs\AIPlugins"
    ''' <summary>
    ''' Puts the month first, unlike the year-first formats used elsewhere.
    ''' </summary>
    Public Const LogTimeFormat = "MM-dd-yyyy"
    Public Const LogFileExtendsion = ".log"
    Public Const LogFileExtendsionText = ".txt"
    Public Const ThumbnailString = "Thumbnail_"
    Public Const SaveThumbnailDateFormat = "yyyyMMdd_HH_mm_ss"
    Public Const BitmapFileExtendsion = ".bmp"

    ''' <summary>
    ''' Lower-case text, whereas Boolean.ToString() gives "False" and "True", so a direct string
    ''' comparison with a Boolean's text fails.
    ''' </summary>
    Public Const ResponseStatusFalse = "false"
    Public Const ResponseStatusTrue = "true"
    Public Const ResponseCodeSusscess = "00000"

    Public Const ZeroValue = "0"
    Public Const PeopleMatchingAISystemRequest = "people"
    Public Const VehicleMatchingAISystemRequest = "vehicle"

    Public Const UrlMobileServer = "URLMobile"
    Public Const DirectoryTempLog = "C:\Temp\"
    Public Const VersionName = "version"
    Public Const UrlListUser = "users/list"
    Public Const UrlAlarmPushUser = "alarms/push_alarm_user"
    Public Const UseXML = "UseXML"
    Public Const AdminMessage = "Admin message"
    Public Const LogTypeConfig = "LogTypeConfig"
    Public Const ExpiredLogConfig = "ExpiredLogConfig"
    Public Const TitleFileName = "Get As File Image"
    ''' <summary>
    ''' A file-dialog filter with one description|patterns pair; the patterns inside the pair are
    ''' separated by semicolons.
    ''' </summary>
    Public Const ImageFileName = "Image Files|*.jpg;*.gif;*.png;*.bmp"
    Public Const SeparateFaceMatchingConfig = "SeparateFaceMatchingConfig"

    Public Const ProjectMultiAIPluginName = "garsaVik Multi-AI Plugin"
    Public Const MaxDegreeOfParallelism = "MaxDegreeOfParallelism"
    Public Const ResultCountConfig = "ResultCountConfig"
    Public Const PrePlaybackTime = "PrePlaybackTime"
    Public Const PlaybackMode = "PlaybackMode"
    Public Const RepeatPlaybackDuration = "RepeatPlaybackDuration"
    Public Const PostPlaybackTime = "PostPlaybackTime"

    Public Const ShowLastestAlarmItem = "ShowLastestAlarm"
    Public Const CheckUpdateVersion = "CheckUpdateVersion"
    ''' <summary>Registry value: the address of the latest-version XML, when not the vendor's.</summary>
    Public Const LatestVersionUrl = "LatestVersionUrl"
    ''' <summary>Registry value: the folder that holds PluginData, when not the host program's.</summary>
    Public Const PluginDataFolder = "PluginDataFolder"

    ''' <summary>
    ''' These are the names under which connection settings are stored, not the addresses, ports or
    ''' credentials themselves.
    ''' </summary>
    Public Const IpAddressAIServer = "AiIpAddress"
    Public Const IpAddressMobileServer = "MobileIpAddress"
    Public Const HttpPortAIServer = "AiPortHttp"
    Public Const HttpsPortAIServer = "AiPortHttps"
    Public Const HttpPortMobileServer = "MobilePortHttp"
    Public Const HttpsPortMobileServer = "MobilePortHttps"
    Public Const UsernameAIServer = "AIUserName"
    Public Const PasswordAIServer = "AIPassword"
    Public Const AISalt = "AISalt"
    Public Const StatusMobileServerConnection = "MobileStatus"
    Public Const VersionMobileServer = "MobileVersion"
    Public Const StatusAIServerConnection = "AIStatus"
    Public Const WebAccessAIServer = "AIWebAccess"
    Public Const VersionAIServer = "AIVersion"
    Public Const MultiAISoftVersion = "MultiAISoftVersion"

    Public Const HttpCheckMobileServer = "MobileHttpCheck"
    Public Const HttpsCheckMobileServer = "MobileHttpsCheck"
    Public Const HttpsCheckAIServer = "AIHttpsCheck"
    Public Const HttpCheckAIServer = "AIHttpCheck"
    Public Const MaxSearchResult = "MaxSearchResult"
    Public Const MaxRowsCanSelectToUpdate = "MaxRowsCanSelectToUpdate"

    Public Const IpAddresRecorder = "RecorderIpAddress"
    Public Const HttpPortRecorder = "RecorderPortHttp"
    Public Const HttpsPortRecorder = "RecorderPortHttps"
    Public Const UsernameRecorder = "RecorderUserName"
    Public Const PasswordRecorder = "RecorderPassword"
    Public Const RecorderSalt = "RecorderSalt"
    Public Const StatusRecorderConnection = "RecorderStatus"
    Public Const WebAccessRecorder = "RecorderWebAccess"

    Public Const HttpsCheckRecorder = "RecorderHttpsCheck"
    Public Const HttpCheckRecorder = "RecorderHttpCheck"

    Public Const SettingIdPluginConnection = "9dbf5693-a21d-4a67-bd88-69cd3f579a01"
    Public Const SettingIdRecorderConnection = "8d8ef7eb-1945-4717-8ca3-e2a72e03d1cd"
    Public Const SettingIdUserLevel = "49a29844-4528-4328-ae54-bda34f953f4a"
    Public Const SettingIdUserServer = "48a1579d-a3e3-438f-a92f-f58c2dfd1478"

    ''' <summary>
    ''' PastEventSettingPresetUser differs from this identifier only in its last digits, so the two
    ''' name different entries.
    ''' </summary>
    Public Const SettingPresetUser = "b7d27780-6e25-4048-ab7a-61bdd1da0598"

    'For Past Event
    Public Const PastEventSettingPresetUser = "b7d27780-6e25-4048-ab7a-61bdd1da0500"

    Public Const StatusConnected = "Connected"
    Public Const StatusFailured = "Connection fail"

    Public Const LoginNameLastTime = "LastLoginName"
    Public Const UsernameSetting = "UserNameSetting"
    Public Const PasswordSetting = "PasswordSetting"

    Public Const BlackColorValue = "#000000"

    Public Const DirectoryDesktop = "\Desktop\"
    Public Const OpenImageFile = "Open Image"
    Public Const ImageFileAccess = "Image File|*.bmp; *.gif; *.jpg; *.jpeg; *.png;"
    ''' <summary>
    ''' The slash is part of the value, so appending it to a count gives text such as "25/1000".
    ''' </summary>
    Public Const FaceRegistreredMaxiumn = "/1000"
    Public Const NumberOneValue = "1"
    Public Const UnderlineCharacter = "_"
    Public Const MaskCharacter = "!"
    Public Const SpaceCharacter = " "
    Public Const SperatorCharacter = "-"
    Public Const DoubleDotCharacter = ":"
    Public Const DoubleSlashCharacter = "//"
    Public Const HttpString = "http"
    Public Const HttpsString = "https"
    Public Const MultiAIName = "multi-AI"
    Public Const TimeOutPluginSetup = 30000

    'Recording Search
    Public Const SoundGunshotValueRequest = "gunshot"
    Public Const SoundGlassbreakValueRequest = "glass-break"
    Public Const SoundVehicleHornValueRequest = "vehicle-horn"
    Public Const SoundYellValueRequest = "yell"
    Public Const SoundAudioAlarmValueRequest = "audio-alarm"

    ''' <summary>
    ''' "Intruder" is capitalised, unlike the other request tokens. Case-sensitive matching sees it
    ''' as a different word from "intruder".
    ''' </summary>
    Public Const AIVMDIntruderValueRequest = "Intruder"
    Public Const AIVMDLoiteringValueRequest = "loitering"
    Public Const AIVMDCrossLineValueRequest = "cross-line"
    Public Const AIVMDDirectionValueRequest = "direction"

    Public Const OccupancyValueRequest = "occupancy"

    Public Const AnomalyValueRequest = "anomaly"

    Public Const AIServerID = "9999"
    ''' <summary>
    ''' "-" is also SperatorCharacter and CharHorizontal.
    ''' </summary>
    Public Const BarSeparator = "-"
    Public Const EqualSeparator = "="
    Public Const DefaultPortHttp = "8090"
    Public Const DefaultPortHttps = "8091"
    Public Const DefaultRecorderPortHttp = "80"
    Public Const DefaultRecorderPortHttps = "443"

    'Thumbnail
    Public Const ThumbnailSelectedBorderColor = "#a4a3a1"
    Public Const SelectedBorderColor = "#4DA69A"

    'EXPORT FILE
    Public Const ROIRegion = "crop={0}:{1}:{2}:{3}"
    ''' <summary>
    ''' Has no placeholders, so it can be passed as it stands. The two timestamp filters below go
    ''' through String.Format and therefore double their braces.
    ''' </summary>
    Public Const IncludeWatermark = "drawtext=fontsize=w*0.02:fontcolor=yellow:text=ElviVex:x=(w-text_w):y=10"
    ''' <summary>
    ''' String.Format turns "{{" and "}}" into single braces, so an argument of 0 gives
    ''' text='%{pts\:gmtime\:0}', which ffmpeg's drawtext expands to the frame timestamp as UTC time
    ''' plus that number of seconds. The backslashes are literal in Visual Basic strings and act as
    ''' ffmpeg filter escapes for the colons in the font path and the expansion.
    ''' </summary>
    Public Const ShowTimestamp = "drawtext=fontfile='C\:\\Windows\\Fonts\\arialbd.ttf':fontsize=w*0.02:fontcolor=white:x=(w-text_w):y=(h-text_h*1.5):text='%{{pts\:gmtime\:{0}}}'"
    ''' <summary>
    ''' Joins a timestamp filter and a watermark filter with a comma into one chain. Both use
    ''' fontsize w*0.03 and white text, whereas the separate filters use w*0.02 and a yellow
    ''' watermark.
    ''' </summary>
    Public Const IncludeWatermarkAndShowTimestamp = "drawtext=fontfile='C\:\\Windows\\Fonts\\arialbd.ttf':fontsize=w*0.03:fontcolor=white:x=(w-text_w):y=(h-text_h*1.5):text='%{{pts\:gmtime\:{0}}}',drawtext=fontsize=w*0.03:fontcolor=white:text=ElviVex:x=(w-text_w):y=10"
    ''' <summary>
    ''' {0} is the input, {1} the output frame rate, {2} a slot for extra options such as a filled
    ''' Filter string, and {3} the output path; -y overwrites an existing output. A path containing
    ''' spaces splits into several arguments unless it is quoted before formatting.
    ''' </summary>
    Public Const IsHEVCFormat = "-i {0} -r {1} -hide_banner {2} -c:v libx265 -preset superfast -x265-params lossless=1 -y {3}"
    ''' <summary>
    ''' -crf 0 with libx264, like lossless=1 with libx265 above, asks for lossless output. The
    ''' superfast preset trades file size for speed.
    ''' </summary>
    Public Const IsH264Format = "-i {0} -r {1} -hide_banner {2} -c:v libx264 -preset superfast -crf 0 -y {3}"
    ''' <summary>
    ''' Begins with a space and has no placeholders, so it suits appending to another argument
    ''' string rather than formatting.
    ''' </summary>
    Public Const IsMJPEGFormat = " -c:v mjpeg"
    ''' <summary>
    ''' -q:v 0 requests the best quality on encoders that use a quality scale. CommonConvert sets no
    ''' codec, so ffmpeg chooses one from the output file's extension.
    ''' </summary>
    Public Const IsOtherFormat = "-i {0} -r {1} -hide_banner {2} -q:v 0 -y {3}"
    Public Const CommonConvert = "-i {0} -r {1} -hide_banner {2} -y {3}"
    Public Const Filter = "-vf {0}"

    'EXPORT IMAGE
    Public Const FileFilter = "Jpg files (*.jpg)|*.jpg|Bitmap files (*.bmp)|*.bmp|Gif Image (*.gif)|*.gif| Portable Network Graphic (PNG) files (*.png)| *.png"
    ''' <summary>
    ''' Dialog filters alternate description|pattern, and the 1-based FilterIndex picks a pair. Here
    ''' index 3 selects the JPG pattern.
    ''' </summary>
    Public Const FileBitmapSave = "Bitmap Image (.bmp)|*.bmp|Gif Image (.gif)|*.gif |JPG Image (.jpg)|*.jpg |Png Image (.png)|*.png"

    Public Const FileAvi = ".avi"
    Public Const FileMp4 = ".mp4"
    Public Const FileG64x = ".g64x"
    Public Const FileN3R = ".n3r"
    ''' <summary>
    ''' These read ffmpeg's status output. "time=00:00:05.00 bitrate=" gives "00:00:05.00",
    ''' FileDuration gives the same kind of text from "Duration: 00:00:10.00, ", and [^,]* stops
    ''' each capture at a comma. FileFinished captures the video, audio and subtitle sizes of the
    ''' final summary line in three groups.
    ''' </summary>
    Public Const FileProgressTime = "time=([^,]*) bitrate="
    Public Const FileDuration = "Duration: ([^,]*), "
    Public Const FileFinished = "video:([^,]*) audio:([^,]*) subtitle:([^,]*)"
    ''' <summary>
    ''' {0} takes the folder that contains Resources. Backslashes are not escape characters in
    ''' Visual Basic, so they stay exactly as written.
    ''' </summary>
    Public Const MpegPath = "{0}\\Resources\\Converter\\ffmpeg.exe"

    'FORMAT VIDEO
    Public Const VideoHEVC = "HEVC"
    ''' <summary>
    ''' The value contains a dot, unlike VideoHEVC.
    ''' </summary>
    Public Const VideoH264 = "H.264"
    Public Const StreamUsage = "StreamUsage"
    Public Const Recording = "Recording"
    Public Const VideoFormat = "VideoFormat"
    Public Const FrameRate = "FrameRate"
    Public Const BitRate = "BitRate"
    Public Const Resolution = "Resolution"
    Public Const CharDot = "."
    Public Const CharHorizontal = "-"

    Public Const ExportFilterAVI = "Audio Video Interleave File|*.avi"
    Public Const ExportFilterG64X = "Genetec video files|*.g64;*g64x"
    Public Const ExportFilterN3R = "Lorvolin Proprietary Video File|*.n3r"
    Public Const ExportDestinationAVI = "AVI (Audio Video Interleave)"
    Public Const ExportDestinationG64X = "G64 (Genetec Original Format)"
    Public Const FileFormatDate = "yyyyMMdd_HH_mm_ss"
    Public Const ExportFileFormatDate = "yyyyMMdd_HH_mm_ss"
    ''' <summary>
    ''' The percentage text orders Top, Left, Width, Height, while the ffmpeg crop filter in
    ''' ROIRegion takes width:height:x:y. The same four numbers therefore go into different
    ''' positions in each.
    ''' </summary>
    Public Const ROIRegionFormat = "Top {0}%, Left {1}%, Width {2}%, Height {3}%"

    Public Const CameraVisualLayerBuilder = "Camera Visual Layer Builder"
    Public Const CameraVisualLayerBuilderID = "380DECB3-1465-4810-8785-C89E7436D034"

    Public Const CameraVisualBuilderID = "BF82E3EE-4EBD-4289-B6D9-D16745734D46"

    Public Const CameraVisualLayerID = "F5C33510-818D-4C7F-ACF7-46609E222342"
    Public Const CameraVisualLayerName = "Camera Visual Layer"

    ''' <summary>
    ''' A WPF pack URI in which ",,," stands for the escaped "///" authority. The part before
    ''' ";component" must match the assembly's name, or the image is not found.
    ''' </summary>
    Public Const GenetecCameraIconPath = "pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/camera.png"

    Public Const GenetecMapPointerIconPath = "pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/map_pointer.png"

    ''' <summary>
    ''' An Integer limit, distinct from MaxSearchResult, which is only the name of a setting.
    ''' </summary>
    Public Const MaxResult = 5000
    ''' <summary>
    ''' Lower-case codes of the countries whose states the plug-in lists (Utilities.GetStates).
    ''' </summary>
    Public Shared ReadOnly CountryCodeSupport As String() = {"us"}
    Public Const SessionExceedLimit = "Session upper limit"

    Public Const FaceRegistrationControlWindowName = "FaceRegistrationControl"
    Public Const InformationRegistrationControlWindowName = "InformationRegistrationControl"
    'preference restore
    Public Const WatchlistSetupWindowName = "WatchlistSetupWindow"
    'Other
    Public Const AllowActionAlarm = "alarmReset"
    Public Const AllowSnapshot = "print"
    Public Const AllowExport = "download"
    Public Const AllowPlayAudio = "audio"
    Public Const AllowEventMonitor = "alarmLog"
    Public Const AllowRecorderControl = "play"
    Public Const Administrator = "admin"

    Public Const PluginEventMonitor = "EventMonitorPlugin"
    Public Const PluginRecordingSearch = "RecordingSearchPlugin"
    Public Const PluginMultiAI = "MultiAIPlugin"
    Public Const PluginMultiAISetting = "PluginMultiAISetting"
    ''' <summary>
    ''' These paths begin with a backslash so they can be appended to a base folder by
    ''' concatenation. Path.Combine would treat the leading backslash as rooted and drop the base
    ''' folder.
    ''' </summary>
    Public Const PluginEventMonitorPath = "\SubPlugins\EventMonitorPlugin"
    Public Const PluginRecordingSearchPath = "\SubPlugins\RecordingSearchPlugin"
    Public Const PluginSettingDataPath = "\PluginData\PluginSetting.xml"
    Public Const PluginPresetSettingDataPath = "\PluginData\PresetSetting.xml"

    Public Const PluginProductNameG = "garsaVik Active Guard plug-in"
    Public Const PluginProductNameJ = "WV-ASE335WUX"
    Public Const PluginNameG = "ActiveGuard"
    Public Const PluginNameJ = "ASE335WUX"
    Public Const PluginVendorName = "VNDR"
    ''' <summary>
    ''' These codes are text, not numbers. SubPluginCodeJ is PluginCodeJ followed by ":" and a
    ''' second code.
    ''' </summary>
    Public Const PluginCodeJ = "0x945"
    Public Const PluginCodeG = "0x936"
    Public Const SubPluginCodeJ = "0x945:0x935"
    Public Const ProductAreaJ = "j"
    Public Const ProductAreaG = "g"
    Public Const NotificationCheckedFlag = "checked"
    Public Const NotificationUnCheckedFlag = "unchecked"
    Public Const AlarmStatusViewed = "viewed"
    Public Const MaxImageExport = "MaxImageExport"
    Public Const MaxVideoClipExport = "MaxVideoClipExport"

    Public Const StartIndex = "StartIndex"
    Public Const EndIndex = "EndIndex"

    'Preference
    Public Const AlarmReceivePort = "AlarmReceivePort"
    Public Const PopupDisplayReceiveAlarm = "PopupDisplayReceiveAlarm"
    Public Const OpenLiveMonitorReceiveAlarm = "OpenLiveMonitorReceiveAlarm"
    Public Const MultiServerLiveAlarm = "MultiServerLiveAlarm"
    Public Const ActionAlarmChangeStatus = "ActionAlarmChangeStatus"
    Public Const ActionAlarmSendCGIClose = "ActionAlarmSendCGIClose"
    Public Const ActionAlarmSendCGIOpen = "ActionAlarmSendCGIOpen"
    Public Const ActionAlarmSendCGISuspend = "ActionAlarmSendCGISuspend"
    ''' <summary>
    ''' Has the same value as NotificationCheckedFlag.
    ''' </summary>
    Public Const CommandAlarmStatus = "checked"
    Public Const CommandAlarmCGIClose = "aux-close"
    Public Const CommandAlarmCGIOpen = "aux-open"
    Public Const CommandAlarmCGISuspend = "alarm-rst"
    Public Const HttpSendRequestError = "Failed to HttpSendRequest"
    Public Const NetworkInterrupted = "Process was interrupted for netowork"

    Public Const LocalhostDomain = "localhost"
    Public Const LocalhostIPAddress = "127.0.0.1"
    Public Const TransferVersion = "1.5.1.0"
    Public Const IncreaseMaxResultSearchVersion = "1.6.0.1"

    'Keep Analysis TabIndex
    Public Const KeepAnalysisTabIndex = "KeepAnalysisTabIndex"

    'COD server
    Public Const CODPipeName = "activeguardcod1"
    Public Const CODPipeConnectTimeOut = 10000
    Public Const CODProccessName = "cod"
    Public Const CODServerPath = "Libs\COD\"
    Public Const CODRequestApplication = "active guard plugin"
    Public Const CODRequestVersion = "1.0.0"
    Public Const CODRequestDetect = "detect"
    Public Const CODRequestAttach = "attach"
    Public Const CODRequestTerminate = "terminate"

    'Notification type
    Public Const AIVMDIntruderDetection = "intruder detection"
    ''' <summary>
    ''' Notification texts use spaces ("cross line detection"), while the request tokens use hyphens
    ''' ("cross-line"), so one set cannot be matched against the other directly.
    ''' </summary>
    Public Const AIVMDLoiteringDetecion = "loitering detection"
    Public Const AIVMDCrossLineDetection = "cross line detection"
    Public Const AIVMDDirectionDetection = "direction detection"

    Public Const SoundGunshot = "gunshot"
    ''' <summary>
    ''' "glass break" differs from the request token "glass-break", although "gunshot" and "yell"
    ''' are identical in both sets.
    ''' </summary>
    Public Const SoundGlassBreak = "glass break"
    Public Const SoundVehicleHorn = "vehicle horn"
    Public Const SoundYell = "yell"
    Public Const SoundAudioDetection = "audio detection"

    Public Const NotifyTypeAlarm = "alarm"
    Public Const NotifyTypeSystemError = "system_err"
    Public Const NotifyTypeLimit = "receive_limit"
    Public Const NotifyTypeMaxDisk = "max_disk"

    'Notificaton
    Public Const DeviceType = "ASMPlugin"
    Public Const AlarmKind = "0"
    Public Const AllCamera = "All Camera"
    Public Const HasNotificationNewerVersion = "HasNotificationNewerVersion"

    'Lastest version
    Public Const LastestVersionURL = "https://www.vendor.example/tools/ActiveGuard/LatestVersion.xml"
    ''' <summary>
    ''' Like XMLRootNode, an absolute XPath to the root element. The node names that follow are read
    ''' relative to it.
    ''' </summary>
    Public Const XMLRootNodeLastestVersion = "/xml_data"
    Public Const LastUpdatedNode = "LastUpdated"
    Public Const ActiveGuardserver_VMSNode = "ActiveGuardserver_VMS"
    Public Const ActiveGuardserver_ASM300Node = "ActiveGuardserver_ASM300"
    Public Const VIpluginNode = "VIplugin"
    Public Const GenetecpluginNode = "Genetecplugin"
    Public Const ASM300plugin_globalNode = "ASM300plugin_global"
    Public Const ASA100UXNode = "ASA100UX"
    Public Const ASE335WUXNode = "ASE335WUX"

    'Upgrade software
    Public Const UpgrageSofwareURLForGlobal = "https://www.vendor.example/global/en/surveillance/products/multi-ai-system-for-asm300"
    Public Const UpgrageSofwareURLForJapan = "https://support.vendor.example/collections/ソフトウェア"

    ''' <summary>
    ''' Shares the value 10000 with CODPipeConnectTimeOut, but the two are independent constants.
    ''' </summary>
    Public Const RequestTimeOut = 10000

End Class
