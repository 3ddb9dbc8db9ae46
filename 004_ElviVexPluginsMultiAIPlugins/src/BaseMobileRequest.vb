''' <summary>
''' Abstract base that turns a derived request into JSON with Json.NET, skipping properties left as
''' Nothing, either compact or indented.
''' </summary>
Public MustInherit Class BaseMobileRequest
    Private ReadOnly jsonSetting As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings() With {
        .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
        .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
        }

    Public Sub New()
    End Sub

    Public Overridable Function ToJson() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Me.jsonSetting)
    End Function

    Public Overridable Function ToFormatedJson() As String
        ' Serializes with the same settings, reparses into a JToken and rewrites it indented, so
        ' only whitespace differs from ToJson.
        Return Newtonsoft.Json.Linq.JToken.Parse(Newtonsoft.Json.JsonConvert.SerializeObject(Me, Me.jsonSetting)).ToString(Newtonsoft.Json.Formatting.Indented)
    End Function
End Class
