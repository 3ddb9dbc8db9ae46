''' <summary>
''' A result thumbnail filled from a server result (ThumbnailItemResult, LPREvent) and its image.
''' </summary>
Public Interface IThumbnail
    Sub ConvertObjectToModel(obj As Object, base64Thumbnail As String)
End Interface
