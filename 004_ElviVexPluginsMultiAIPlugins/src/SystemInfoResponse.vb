' Carries an AISystemVersion as the result body of the shared response envelope, with no
' constructor of its own to create that body.
Imports Newtonsoft.Json
Public Class SystemInfoResponse
    Inherits DefaultResponse(Of AISystemVersion)
End Class
