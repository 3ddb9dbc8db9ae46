Imports Newtonsoft.Json

''' <summary>
''' Adds nothing to BaseResponse, so the reply is only status_body.
''' </summary>
Public Class DeleteMatchingResponse 'For test
    Inherits BaseResponse

End Class
