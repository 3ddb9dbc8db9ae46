''' <summary>
''' Adds plate text, region, confidence and owner to the thumbnail response.
''' </summary>
Public Class LPRThumbnailDetail
    Inherits ThumbnailResponse

    Public Property LicensePlate As String
    Public Property CountryState As String
    Public Property ConfidenceLevel As String
    Public Property Owner As String
End Class
