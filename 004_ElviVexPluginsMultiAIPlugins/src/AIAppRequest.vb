Imports Newtonsoft.Json

Public Class AIAppRequest
    Inherits BaseRequest

    ''' <summary>
    ''' This is nested under the JSON key "section_lpr". The public fields of AIAppSectionLPR,
    ''' not properties, are written using their JsonProperty names.
    ''' </summary>
    <JsonProperty("section_lpr")>
    Public SectionLPR As AIAppSectionLPR

End Class

''' <summary>
''' Renaming a field here is harmless, but changing a JsonProperty string changes the request
''' body.
''' </summary>
Public Class AIAppSectionLPR
    ''' <summary>
    ''' 国家，多个通过','隔开 M
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("country")> Public Country As String

    ''' <summary>
    ''' 车辆品牌 M
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("brand")> Public Brand As String

    ''' <summary>
    ''' 车辆型号 M
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("model")> Public Model As String

    ''' <summary>
    ''' 指定布控库 M
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("all_list")> Public AllList As String
End Class
