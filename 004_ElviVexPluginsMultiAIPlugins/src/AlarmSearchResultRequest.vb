''' <summary>
''' Paging request. Unless the caller changes them, result_from "1" and result_count "100" are sent.
''' Setting either one to Nothing leaves it out of the JSON.
''' </summary>
Public Class AlarmSearchResultRequest
    Inherits BaseRequest


    ''' <summary>
    ''' Start index for searching
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="result_from")>
    Public Property ResultFrom As String = "1"

    ''' <summary>
    ''' Number of records to be listed.
    ''' If it is omitted, default value will be listed
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="result_count")>
    Public Property ResultCount As String = "100"


End Class
