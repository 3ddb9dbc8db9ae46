' A person search result that turns a ThumbnailItemResult into the shared thumbnail fields plus an
' upper-body rectangle. ConvertObjectToModel copies the identifiers and the similarity, and
' decides whether a usable upper-body box exists. It parses the box numbers, stores the face
' values as text along with the attributes, and converts the bitmap last, after the Base64 image
' has been stored.
Imports ElviVex.Plugins.FaceMatching.Common
''' <summary>
''' 圖片結果
''' </summary>
''' <remarks></remarks>
Public Class PeopleThumbnail
    Inherits BaseThumbnail
    Implements IThumbnail

    ''' <summary>
    ''' Of the properties in this class, only IsUpperBody calls OnPropertyChanged. The four
    ''' coordinate setters do not.
    ''' </summary>
    Private _IsUpperBody As Boolean
    Public Property IsUpperBody() As Boolean
        Get
            Return _IsUpperBody
        End Get
        Set(ByVal value As Boolean)
            _IsUpperBody = value
            OnPropertyChanged("IsUpperBody")
        End Set
    End Property

    Private _UpperbodyCoordinateX As Integer
    Public Property UpperbodyCoordinateX() As Integer
        Get
            Return _UpperbodyCoordinateX
        End Get
        Set(ByVal value As Integer)
            _UpperbodyCoordinateX = value
        End Set
    End Property

    Private _UpperbodyCoordinateY As Integer
    Public Property UpperbodyCoordinateY() As Integer
        Get
            Return _UpperbodyCoordinateY
        End Get
        Set(ByVal value As Integer)
            _UpperbodyCoordinateY = value
        End Set
    End Property

    Private _UpperbodyHeight As Integer
    Public Property UpperbodyHeight() As Integer
        Get
            Return _UpperbodyHeight
        End Get
        Set(ByVal value As Integer)
            _UpperbodyHeight = value
        End Set
    End Property

    Private _UpperbodyWidth As Integer
    Public Property UpperbodyWidth() As Integer
        Get
            Return _UpperbodyWidth
        End Get
        Set(ByVal value As Integer)
            _UpperbodyWidth = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Overloads Sub ConvertObjectToModel(ByVal obj As Object, ByVal base64Thumbnail As String) Implements IThumbnail.ConvertObjectToModel
        ' CType throws if obj is not a ThumbnailItemResult, so only that type is accepted.
        Dim resultModel As ThumbnailItemResult = CType(obj, ThumbnailItemResult)
        Me.SystemType = resultModel.SystemType
        Me.SourceType = resultModel.SourceType
        Me.ThumbnailKey = resultModel.ThumbnailKey
        Me.DegreeOfSimilarity = resultModel.DegreeOfSimilarity


        ' IsUpperBody becomes True only when the upper-body width and height and the face width
        ' and height are all non-empty and above zero. An upper body of 120 by 200 with a face
        ' width of "0" stays False. AndAlso stops before CInt whenever a string is empty.
        Me.IsUpperBody = False
        If Not String.IsNullOrEmpty(resultModel.UpperBodyWidth) AndAlso
            Not String.IsNullOrEmpty(resultModel.UpperBodyHeight) AndAlso
            CInt(resultModel.UpperBodyWidth) > 0 AndAlso
            CInt(resultModel.UpperBodyHeight) > 0 AndAlso
            Not String.IsNullOrEmpty(resultModel.FaceWidth) AndAlso
            Not String.IsNullOrEmpty(resultModel.FaceHeight) AndAlso
            CInt(resultModel.FaceWidth) > 0 AndAlso
            CInt(resultModel.FaceHeight) > 0 Then
            Me.IsUpperBody = True
        End If

        Me.ThumbnailBase64 = base64Thumbnail
        ' Empty coordinate strings become 0, and other values go through CInt, which throws on
        ' text that is not numeric.
        Me.UpperbodyCoordinateX = If(String.IsNullOrEmpty(resultModel.UpperBodyCoordinateX), 0, CInt(resultModel.UpperBodyCoordinateX))
        Me.UpperbodyCoordinateY = If(String.IsNullOrEmpty(resultModel.UpperBodyCoordinateY), 0, CInt(resultModel.UpperBodyCoordinateY))
        Me.UpperbodyWidth = If(String.IsNullOrEmpty(resultModel.UpperBodyWidth), 0, CInt(resultModel.UpperBodyWidth))
        Me.UpperbodyHeight = If(String.IsNullOrEmpty(resultModel.UpperBodyHeight), 0, CInt(resultModel.UpperBodyHeight))
        ' Face values are kept as the raw strings from the result and are not parsed here.
        Me.FaceCoordinateXStr = resultModel.FaceCoordinateX
        Me.FaceCoordinateYStr = resultModel.FaceCoordinateY
        Me.FaceWidthStr = resultModel.FaceWidth
        Me.FaceHeightStr = resultModel.FaceHeight

        Me.Attributes = resultModel.HighScoreAttribute

        ' The conversion runs after ThumbnailBase64 has been assigned, so the stored image text is
        ' already in place when it starts.
        MyBase.ConvertBitmapImage()
    End Sub

    ''' <summary>
    ''' The override adds nothing and passes disposal straight to the base class.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
