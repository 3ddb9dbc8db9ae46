''' <summary>
''' Every attribute is kept as the string the service sent. A key missing from the reply leaves its
''' property Nothing. Base64ThumbnailImage holds the image as Base64 text and must be decoded before
''' use as bytes.
''' </summary>
Public Class PeopleAttributeResponseItem
    ''' <summary>
    ''' Backing field for the thumbnail text; nothing in this class validates or decodes it, so
    ''' malformed Base64 only surfaces when a caller converts it to bytes.
    ''' </summary>
    Private _Base64ThumbnailImage As String
    ''' <summary>
    ''' Newtonsoft binds by this PropertyName, not by the property's own name, so the property can
    ''' be renamed freely but changing the key string stops the value from being read.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="thumbnail_image")>
    Public Property Base64ThumbnailImage() As String
        Get
            Return Me._Base64ThumbnailImage
        End Get
        Set(ByVal value As String)
            Me._Base64ThumbnailImage = value
        End Set
    End Property

    Private _Gender As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="gender")>
    Public Property Gender() As String
        Get
            Return Me._Gender
        End Get
        Set(ByVal value As String)
            ' The setter stores the value unchanged, with no trimming or case folding, so
            ' comparisons against service values must match the exact spelling sent.
            Me._Gender = value
        End Set
    End Property
    ''' <summary>
    ''' Typed as String, so an age arrives as text; a caller wanting numeric ranges must parse it
    ''' first and handle values that are not plain numbers.
    ''' </summary>
    Private _Age As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="age")>
    Public Property Age() As String
        Get
            Return Me._Age
        End Get
        Set(ByVal value As String)
            Me._Age = value
        End Set
    End Property
    ''' <summary>
    ''' Style and colour come from separate keys, so either can be set while the other stays
    ''' Nothing.
    ''' </summary>
    Private _HairStyle As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="hair_style")>
    Public Property HairStyle() As String
        Get
            Return Me._HairStyle
        End Get
        Set(ByVal value As String)
            Me._HairStyle = value
        End Set
    End Property
    Private _HairColor As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="hair_color")>
    Public Property HairColor() As String
        Get
            Return Me._HairColor
        End Get
        Set(ByVal value As String)
            Me._HairColor = value
        End Set
    End Property
    ''' <summary>
    ''' The upper and lower garment pairs each map kind and colour to distinct keys; none depends on
    ''' another being present.
    ''' </summary>
    Private _UpperGarment As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="upper_garment")>
    Public Property UpperGarment() As String
        Get
            Return Me._UpperGarment
        End Get
        Set(ByVal value As String)
            Me._UpperGarment = value
        End Set
    End Property
    Private _UpperColor As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="upper_color")>
    Public Property UpperColor() As String
        Get
            Return Me._UpperColor
        End Get
        Set(ByVal value As String)
            Me._UpperColor = value
        End Set
    End Property
    Private _LowerGarment As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="lower_garment")>
    Public Property LowerGarment() As String
        Get
            Return Me._LowerGarment
        End Get
        Set(ByVal value As String)
            Me._LowerGarment = value
        End Set
    End Property
    Private _LowerColor As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="lower_color")>
    Public Property LowerColor() As String
        Get
            Return Me._LowerColor
        End Get
        Set(ByVal value As String)
            Me._LowerColor = value
        End Set
    End Property
    ''' <summary>
    ''' "bag" and "bag_color" are independent keys, so a reply can give a colour without a bag value
    ''' or the reverse.
    ''' </summary>
    Private _Bag As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="bag")>
    Public Property Bag() As String
        Get
            Return Me._Bag
        End Get
        Set(ByVal value As String)
            Me._Bag = value
        End Set
    End Property
    Private _BagColor As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="bag_color")>
    Public Property BagColor() As String
        Get
            Return Me._BagColor
        End Get
        Set(ByVal value As String)
            Me._BagColor = value
        End Set
    End Property
    Private _ShoesColor As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="shoes_color")>
    Public Property ShoesColor() As String
        Get
            Return Me._ShoesColor
        End Get
        Set(ByVal value As String)
            Me._ShoesColor = value
        End Set
    End Property
    ''' <summary>
    ''' Sunglasses, face mask and beard are held as strings rather than Booleans, so any presence
    ''' test must compare text values.
    ''' </summary>
    Private _Sunglasses As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="sunglasses")>
    Public Property Sunglasses() As String
        Get
            Return Me._Sunglasses
        End Get
        Set(ByVal value As String)
            Me._Sunglasses = value
        End Set
    End Property
    Private _FaceMask As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="face_mask")>
    Public Property FaceMask() As String
        Get
            Return Me._FaceMask
        End Get
        Set(ByVal value As String)
            Me._FaceMask = value
        End Set
    End Property
    Private _Beard As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="beard")>
    Public Property Beard() As String
        Get
            Return Me._Beard
        End Get
        Set(ByVal value As String)
            Me._Beard = value
        End Set
    End Property
End Class
''' <summary>
''' Despite the List suffix, both properties are single strings. A JSON array under "vehicle_type"
''' or "vehicle_color" cannot be read into them by Newtonsoft.
''' </summary>
Public Class VehicleAttributeResponseItem
    ''' <summary>
    ''' Receives the "vehicle_type" key as one string; an absent key leaves it Nothing.
    ''' </summary>
    Private _VehicleTypeList As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="vehicle_type")>
    Public Property VehicleTypeList() As String
        Get
            Return Me._VehicleTypeList
        End Get
        Set(ByVal value As String)
            Me._VehicleTypeList = value
        End Set
    End Property
    ''' <summary>
    ''' Receives the "vehicle_color" key the same way, independent of the type value.
    ''' </summary>
    Private _VehicleColorList As String
    <Newtonsoft.Json.JsonProperty(PropertyName:="vehicle_color")>
    Public Property VehicleColorList() As String
        Get
            Return Me._VehicleColorList
        End Get
        Set(ByVal value As String)
            Me._VehicleColorList = value
        End Set
    End Property
End Class

''' <summary>
''' The constructor sets ResultBody to an empty item, so a newly built instance never holds Nothing
''' there. Callers reading a response built this way get blank attributes instead of a null
''' reference.
''' </summary>
Public Class PeopleAttributeAtGetResponse
    Inherits DefaultResponse(Of PeopleAttributeResponseItem)

    ''' <summary>
    ''' The type argument on DefaultResponse fixes ResultBody to PeopleAttributeResponseItem, so
    ''' only a people item can be assigned here.
    ''' </summary>
    Public Sub New()
        ' Runs on every construction, including when Newtonsoft creates the object before filling
        ' it, so an instance starts with an item whose attributes are all Nothing.
        Me.ResultBody = New PeopleAttributeResponseItem()
    End Sub
End Class

''' <summary>
''' Same pattern as PeopleAttributeAtGetResponse: ResultBody starts as an empty vehicle item.
''' </summary>
Public Class VehicleAttributeAtGetResponse
    Inherits DefaultResponse(Of VehicleAttributeResponseItem)

    ''' <summary>
    ''' The type argument on DefaultResponse fixes ResultBody to VehicleAttributeResponseItem for
    ''' this response.
    ''' </summary>
    Public Sub New()
        ' The new item's two vehicle attributes start as Nothing until a reply sets them.
        Me.ResultBody = New VehicleAttributeResponseItem()
    End Sub
End Class
