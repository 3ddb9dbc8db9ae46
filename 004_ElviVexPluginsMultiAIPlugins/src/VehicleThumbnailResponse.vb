''' <summary>
''' Deserialization target for a vehicle detection reply: version and result strings plus, under the
''' JSON key object, a list of VehicleItemThumbnailResponse entries. Each entry holds an integer
''' label, a double score and a box given by xmin, ymin, xmax and ymax, followed by a second score
''' and box under upshot names. Unlike the thumbnail search types, these numeric fields are typed
''' Integer and Double, so Newtonsoft.Json converts them while reading and a key missing from the
''' reply leaves 0.
''' </summary>
Public Class VehicleThumbnailResponse

    ''' <summary>
    ''' Empty parameterless constructor; the strings and the list stay Nothing until they are set or
    ''' deserialized.
    ''' </summary>
    Sub New()

    End Sub
    Private _Version As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="version")>
    Public Property Version() As String
        Get
            Return Me._Version
        End Get
        Set(ByVal value As String)
            Me._Version = value
        End Set
    End Property

    Private _Result As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="result")>
    Public Property Result() As String
        Get
            Return Me._Result
        End Get
        Set(ByVal value As String)
            Me._Result = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing when the reply has no object key, while an empty JSON array yields an empty list.
    ''' </summary>
    Private _VehicleListThumbnail As List(Of VehicleItemThumbnailResponse)

    <Newtonsoft.Json.JsonProperty(PropertyName:="object")>
    Public Property VehicleListThumbnail() As List(Of VehicleItemThumbnailResponse)
        Get
            Return Me._VehicleListThumbnail
        End Get
        Set(ByVal value As List(Of VehicleItemThumbnailResponse))
            Me._VehicleListThumbnail = value
        End Set
    End Property
End Class

Public Class VehicleItemThumbnailResponse
    Sub New()

    End Sub

    ''' <summary>
    ''' The property keeps the Lable spelling while the JSON key it reads is label.
    ''' </summary>
    Private _Lable As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="label")>
    Public Property Lable() As Integer
        Get
            Return Me._Lable
        End Get
        Set(ByVal value As Integer)
            Me._Lable = value
        End Set
    End Property

    ''' <summary>
    ''' Read as Double, so a reply value such as 0.87 keeps its fraction.
    ''' </summary>
    Private _Score As Double
    <Newtonsoft.Json.JsonProperty(PropertyName:="score")>
    Public Property Score() As Double
        Get
            Return Me._Score
        End Get
        Set(ByVal value As Double)
            Me._Score = value
        End Set
    End Property

    ''' <summary>
    ''' Box corners as integers; nothing here checks that XMin is below XMax or YMin below YMax.
    ''' </summary>
    Private _XMin As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="xmin")>
    Public Property XMin() As Integer
        Get
            Return Me._XMin
        End Get
        Set(ByVal value As Integer)
            Me._XMin = value
        End Set
    End Property

    Private _YMin As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="ymin")>
    Public Property YMin() As Integer
        Get
            Return Me._YMin
        End Get
        Set(ByVal value As Integer)
            Me._YMin = value
        End Set
    End Property

    Private _XMax As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="xmax")>
    Public Property XMax() As Integer
        Get
            Return Me._XMax
        End Get
        Set(ByVal value As Integer)
            Me._XMax = value
        End Set
    End Property

    Private _YMax As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="ymax")>
    Public Property YMax() As Integer
        Get
            Return Me._YMax
        End Get
        Set(ByVal value As Integer)
            Me._YMax = value
        End Set
    End Property
    ''' <summary>
    ''' Has no JsonProperty attribute, so Newtonsoft.Json matches it by property name only; a reply
    ''' key spelled upshot_score would not fill it, and the value stays 0.
    ''' </summary>
    Private _UpshotScore As Double
    Public Property UpshotScore() As Double
        Get
            Return Me._UpshotScore
        End Get
        Set(ByVal value As Double)
            Me._UpshotScore = value
        End Set
    End Property

    ''' <summary>
    ''' Second box under upshot keys, in the same min/max corner layout as the first box.
    ''' </summary>
    Private _UpShotXMin As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="upshot_xmin")>
    Public Property UpShotXMin() As Integer
        Get
            Return Me._UpShotXMin
        End Get
        Set(ByVal value As Integer)
            Me._UpShotXMin = value
        End Set
    End Property

    Private _UpShotYMin As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="upshot_ymin")>
    Public Property UpShotYMin() As Integer
        Get
            Return Me._UpShotYMin
        End Get
        Set(ByVal value As Integer)
            Me._UpShotYMin = value
        End Set
    End Property

    Private _UpShotXMax As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="upshot_xmax")>
    Public Property UpShotXMax() As Integer
        Get
            Return Me._UpShotXMax
        End Get
        Set(ByVal value As Integer)
            Me._UpShotXMax = value
        End Set
    End Property

    Private _UpshotYMax As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="upshot_ymax")>
    Public Property UpshotYMax() As Integer
        Get
            Return Me._UpshotYMax
        End Get
        Set(ByVal value As Integer)
            Me._UpshotYMax = value
        End Set
    End Property
End Class
