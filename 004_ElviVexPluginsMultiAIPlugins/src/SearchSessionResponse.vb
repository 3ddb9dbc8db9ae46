' Wraps a search session id, read from the JSON key search_session_id, in the shared response
' envelope.
Imports Newtonsoft.Json
Public Class SearchSessionResponse
    Inherits DefaultResponse(Of SearchSession)
    Public Sub New()
        Me.ResultBody = New SearchSession
    End Sub
End Class

Public Class SearchSession

    <JsonProperty(PropertyName:="search_session_id")>
    Public SessionId As String
End Class
