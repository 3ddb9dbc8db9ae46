''' <summary>
''' Deserialization targets for a thumbnail search reply, read with Newtonsoft.Json.
''' ThumbnailSearchResponse and ThumbnailSearchResultResponse wrap a body in the generic
''' DefaultResponse and create that body in their constructors, so ResultBody is not Nothing right
''' after construction. ThumbnailResultResponse carries a session id, a result count and a list of
''' ThumbnailItemResult records. Each of those records holds a list of HighScoreAttribute item/value
''' pairs. Every JSON key is mapped by an explicit JsonProperty name, and every scalar is kept as a
''' string, so numbers, coordinates and timestamps must be parsed by whoever reads them.
''' </summary>
Public Class ThumbnailSearchResponse
    Inherits DefaultResponse(Of SearchSession)

    ''' <summary>
    ''' Creating the body here gives code that reads ResultBody an empty SearchSession to fill or
    ''' inspect instead of Nothing.
    ''' </summary>
    Public Sub New()
        ResultBody = New SearchSession()
    End Sub
End Class

Public Class ThumbnailSearchResultResponse
    Inherits DefaultResponse(Of ThumbnailResultResponse)

    ''' <summary>
    ''' The body starts as an empty ThumbnailResultResponse whose SearchResult list stays Nothing
    ''' until it is assigned or deserialized.
    ''' </summary>
    Public Sub New()
        Me.ResultBody = New ThumbnailResultResponse()
    End Sub
End Class

''' <summary>
''' Body of a search result reply, filled by Newtonsoft.Json through the property setters; a key
''' missing from the JSON leaves its field at Nothing.
''' </summary>
Public Class ThumbnailResultResponse
    Private _SessionId As String
    ''' <summary>
    ''' Kept as a string even though it names a count, so callers must convert it, and nothing in
    ''' this class checks it against the number of items in SearchResult.
    ''' </summary>
    Private _ResultCount As String
    Private _SearchResult As List(Of ThumbnailItemResult)
    <Newtonsoft.Json.JsonProperty(PropertyName:="search_session_id")>
    Public Property SessionId() As String
        Get
            Return Me._SessionId
        End Get
        Set(ByVal value As String)
            Me._SessionId = value
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty(PropertyName:="result_count")>
    Public Property ResultCount() As String
        Get
            Return Me._ResultCount
        End Get
        Set(ByVal value As String)
            Me._ResultCount = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the JSON has no search_result key, while an empty JSON array gives an empty
    ''' list, so code that loops over it must handle both cases.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="search_result")>
    Public Property SearchResult() As List(Of ThumbnailItemResult)
        Get
            Return Me._SearchResult
        End Get
        Set(ByVal value As List(Of ThumbnailItemResult))
            Me._SearchResult = value
        End Set
    End Property
End Class
''' <summary>
''' One search hit whose values, including similarity, coordinates and sizes, all arrive as strings,
''' so they must be parsed before any numeric comparison: sorted as text, an upperbody_width of "10"
''' comes before "9".
''' </summary>
Public Class ThumbnailItemResult
    Private _ShotDatetime As String
    Private _PointID As String
    Private _CameraID As String
    Private _SystemType As String
    Private _SrvId As String
    Private _SourceType As String
    Private _DegreeOfSimilarity As String
    Private _ThumbnailKey As String
    Private _UpperBodyCoordinateX As String
    Private _UpperBodyCoordinateY As String
    Private _UpperBodyWidth As String
    Private _UpperBodyHeight As String
    Private _FaceCoordinateX As String
    Private _FaceCoordinateY As String
    Private _FaceWidth As String
    Private _FaceHeight As String
    Private _CoordinateX As String
    Private _CoordinateY As String
    Private _HighScoreAttribute As List(Of HighScoreAttribute)
    ''' <summary>
    ''' Timestamp text passed through unparsed; its format is whatever the reply contains.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="shot_date_time")>
    Public Property ShotDatetime() As String
        Get
            Return Me._ShotDatetime
        End Get
        Set(ByVal value As String)
            Me._ShotDatetime = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="point_id")>
    Public Property PointID() As String
        Get
            Return Me._PointID
        End Get
        Set(ByVal value As String)
            Me._PointID = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="camera_id")>
    Public Property CameraID() As String
        Get
            Return Me._CameraID
        End Get
        Set(ByVal value As String)
            Me._CameraID = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="system_type")>
    Public Property SystemType() As String
        Get
            Return Me._SystemType
        End Get
        Set(ByVal value As String)
            Me._SystemType = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="srv_id")>
    Public Property SrvId() As String
        Get
            Return Me._SrvId
        End Get
        Set(ByVal value As String)
            Me._SrvId = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="source_type")>
    Public Property SourceType() As String
        Get
            Return Me._SourceType
        End Get
        Set(ByVal value As String)
            Me._SourceType = value
        End Set
    End Property
    ''' <summary>
    ''' Similarity stays text; convert it to a number before ranking or thresholding hits.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="degree_of_similarity")>
    Public Property DegreeOfSimilarity() As String
        Get
            Return Me._DegreeOfSimilarity
        End Get
        Set(ByVal value As String)
            Me._DegreeOfSimilarity = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="thumbnail_key")>
    Public Property ThumbnailKey() As String
        Get
            Return Me._ThumbnailKey
        End Get
        Set(ByVal value As String)
            Me._ThumbnailKey = value
        End Set
    End Property
    ''' <summary>
    ''' Upper-body region given as a coordinate pair plus width and height, the same layout the face
    ''' fields below use.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="upperbody_coordinate_x")>
    Public Property UpperBodyCoordinateX() As String
        Get
            Return Me._UpperBodyCoordinateX
        End Get
        Set(ByVal value As String)
            Me._UpperBodyCoordinateX = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="upperbody_coordinate_y")>
    Public Property UpperBodyCoordinateY() As String
        Get
            Return Me._UpperBodyCoordinateY
        End Get
        Set(ByVal value As String)
            Me._UpperBodyCoordinateY = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="upperbody_width")>
    Public Property UpperBodyWidth() As String
        Get
            Return Me._UpperBodyWidth
        End Get
        Set(ByVal value As String)
            Me._UpperBodyWidth = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="upperbody_height")>
    Public Property UpperBodyHeight() As String
        Get
            Return Me._UpperBodyHeight
        End Get
        Set(ByVal value As String)
            Me._UpperBodyHeight = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="face_coordinate_x")>
    Public Property FaceCoordinateX() As String
        Get
            Return Me._FaceCoordinateX
        End Get
        Set(ByVal value As String)
            Me._FaceCoordinateX = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="face_coordinate_y")>
    Public Property FaceCoordinateY() As String
        Get
            Return Me._FaceCoordinateY
        End Get
        Set(ByVal value As String)
            Me._FaceCoordinateY = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="face_width")>
    Public Property FaceWidth() As String
        Get
            Return Me._FaceWidth
        End Get
        Set(ByVal value As String)
            Me._FaceWidth = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="face_height")>
    Public Property FaceHeight() As String
        Get
            Return Me._FaceHeight
        End Get
        Set(ByVal value As String)
            Me._FaceHeight = value
        End Set
    End Property
    ''' <summary>
    ''' A third coordinate pair with no width or height attached, separate from the upper-body and
    ''' face regions.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="coordinate_x")>
    Public Property CoordinateX() As String
        Get
            Return Me._CoordinateX
        End Get
        Set(ByVal value As String)
            Me._CoordinateX = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="coordinate_y")>
    Public Property CoordinateY() As String
        Get
            Return Me._CoordinateY
        End Get
        Set(ByVal value As String)
            Me._CoordinateY = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing when the key is absent from the hit, so check it before looping.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="high_score_attribute")>
    Public Property HighScoreAttribute() As List(Of HighScoreAttribute)
        Get
            Return Me._HighScoreAttribute
        End Get
        Set(ByVal value As List(Of HighScoreAttribute))
            Me._HighScoreAttribute = value
        End Set
    End Property

End Class
''' <summary>
''' One attribute entry of a hit; the JSON keys item and value are renamed to AttributeItem and
''' AttributeValue, and both stay strings.
''' </summary>
Public Class HighScoreAttribute
    Private _AttributeItem As String
    Private _AttributeValue As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="item")>
    Public Property AttributeItem() As String
        Get
            Return Me._AttributeItem
        End Get
        Set(ByVal value As String)
            Me._AttributeItem = value
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty(PropertyName:="value")>
    Public Property AttributeValue() As String
        Get
            Return Me._AttributeValue
        End Get
        Set(ByVal value As String)
            Me._AttributeValue = value
        End Set
    End Property
End Class
