''' <summary>
''' Base for the request types: each subclass's JsonProperty-named properties serialize through
''' ToJson, and properties left as Nothing are dropped, so unset optional sections vanish from the
''' payload.
''' </summary>
Public MustInherit Class BaseRequest
    Private ReadOnly jsonSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings() With {
        .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
        .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
        }

    Public Overridable Function ToJson() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Me.jsonSetting)
    End Function

    Public Overridable Function ToFormatedJson() As String
        Return Newtonsoft.Json.Linq.JToken.Parse(Newtonsoft.Json.JsonConvert.SerializeObject(Me, Me.jsonSetting)).ToString(Newtonsoft.Json.Formatting.Indented)
    End Function
End Class
