' Models the system information payload that Newtonsoft.Json fills from snake_case keys named in
' the attributes. AISystemVersion holds version strings, lists of BestShotType and AlarmType
' entries, and one OSInfo object. Property names differ from the JSON keys, so renaming a property
' leaves the mapping intact, but changing an attribute string stops that key from being read.
Imports Newtonsoft.Json
Public Class AISystemVersion

    <JsonProperty(PropertyName:="multi_ai_soft_version")>
    Public Property MultiAISoftVersion As String
    ''' <summary>
    ''' webapi_version is a list, while the soft and webtool versions are single strings.
    ''' </summary>
    <JsonProperty(PropertyName:="webapi_version")>
    Public Property WebAPIVersion As List(Of String)
    <JsonProperty(PropertyName:="webtool_version")>
    Public Property WebToolVersion As String
    <JsonProperty(PropertyName:="bestshot_type_list")>
    Public Property BestshotTypeList As List(Of BestShotType)
    <JsonProperty(PropertyName:="alarm_type_list")>
    Public Property AlarmTypeList As List(Of AlarmType)
    <JsonProperty(PropertyName:="os_info")>
    Public Property OSInfo As OSInfo
    <JsonProperty(PropertyName:="destination")>
    Public Property Destination As String
    <JsonProperty(PropertyName:="vms_operation")>
    Public Property VMSOperation As String
End Class

''' <summary>
''' One best-shot entry pairs a section and a server type with the list of search items sent for it.
''' </summary>
Public Class BestShotType
    <JsonProperty(PropertyName:="section")>
    Public Property Section As String
    <JsonProperty(PropertyName:="server_type")>
    Public Property ServerType As String
    <JsonProperty(PropertyName:="search_item")>
    Public Property SearchItem As List(Of String)

End Class

''' <summary>
''' One alarm entry pairs a section with the alarm type names listed under it.
''' </summary>
Public Class AlarmType
    <JsonProperty(PropertyName:="section")>
    Public Property Section As String
    ''' <summary>
    ''' The JSON key alarm_type lands in AlarmTypeNames through the attribute.
    ''' </summary>
    <JsonProperty(PropertyName:="alarm_type")>
    Public Property AlarmTypeNames As List(Of String)
End Class

''' <summary>
''' The time zone and the daylight-saving value stay as strings, exactly as received.
''' </summary>
Public Class OSInfo
    <JsonProperty(PropertyName:="timezone")>
    Public Property TimeZone As String
    <JsonProperty(PropertyName:="dst")>
    Public Property DayLightSavingTime As String
End Class
