''' <summary>
''' Adds no members of its own, so its JSON shape comes entirely from BaseResponse.
''' </summary>
Public Class AlarmActionResponse
    Inherits BaseResponse

End Class
