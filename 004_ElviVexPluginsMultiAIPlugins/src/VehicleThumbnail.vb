''' <summary>
''' A vehicle result of the recording search, next to FaceThumbnail and PeopleThumbnail.
''' </summary>
Public Class VehicleThumbnail
    Inherits BaseThumbnail
    Implements IThumbnail

    ''' <summary>
    ''' obj must be a ThumbnailItemResult. Empty coordinates leave CoordinateX/Y unchanged.
    ''' </summary>
    Public Sub ConvertObjectToModel(obj As Object, base64Thumbnail As String) Implements IThumbnail.ConvertObjectToModel
        Dim thumbnailItem As ThumbnailItemResult = CType(obj, ThumbnailItemResult)
        Me.SystemType = thumbnailItem.SystemType
        Me.SourceType = thumbnailItem.SourceType
        Me.ThumbnailKey = thumbnailItem.ThumbnailKey
        Me.DegreeOfSimilarity = thumbnailItem.DegreeOfSimilarity
        If Not String.IsNullOrEmpty(thumbnailItem.CoordinateX) Then
            Me.CoordinateX = CDbl(thumbnailItem.CoordinateX)
        End If
        If Not String.IsNullOrEmpty(thumbnailItem.CoordinateY) Then
            Me.CoordinateY = CDbl(thumbnailItem.CoordinateY)
        End If
        Me.Attributes = thumbnailItem.HighScoreAttribute
        Me.ThumbnailBase64 = base64Thumbnail
        MyBase.ConvertBitmapImage()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
