' Declares plain data classes that Newtonsoft.Json fills from JSON responses. Each category class
' holds one String per option, matched to the lowercase key in its JsonProperty attribute, and
' PeopleThumbnailResponse wraps a version, a result and a list of PeopleItemThumbnailResponse
' entries under the "object" key. The classes have no behaviour or shared state and only fix the
' mapping between JSON keys and VB property names. Renaming a property is therefore harmless, but
' editing a PropertyName string breaks the match with incoming JSON. Keys absent from the JSON
' leave String properties as Nothing and numeric ones as zero.
Imports Newtonsoft.Json

''' <summary>
''' Hair colours are a set of five keys, including "gold", which none of the other colour classes
''' has.
''' </summary>
Public Class HairColorThumbnailResponse
    <JsonProperty(PropertyName:="brown")>
    Public Property Brown As String
    <JsonProperty(PropertyName:="black")>
    Public Property Black As String
    <JsonProperty(PropertyName:="gold")>
    Public Property Gold As String
    <JsonProperty(PropertyName:="gray")>
    Public Property Gray As String
    <JsonProperty(PropertyName:="white")>
    Public Property White As String
End Class

Public Class UpperGarmentThumbnailResponse
    ''' <summary>
    ''' "long-sleeves" contains a hyphen, which a VB identifier cannot, so this attribute alone ties
    ''' the key to LongSleeves; "two-wheels" in the vehicle types works the same way.
    ''' </summary>
    <JsonProperty(PropertyName:="long-sleeves")>
    Public Property LongSleeves As String
    <JsonProperty(PropertyName:="short-sleeves")>
    Public Property ShortSleeves As String
End Class
''' <summary>
''' Upper, lower and vehicle colour classes all accept the same eleven keys; the vehicle class only
''' lists them in another order, which does not matter because binding is by name.
''' </summary>
Public Class UpperColorThumbnailResponse
    <JsonProperty(PropertyName:="black")>
    Public Property Black As String
    <JsonProperty(PropertyName:="brown")>
    Public Property Brown As String
    <JsonProperty(PropertyName:="white")>
    Public Property White As String
    <JsonProperty(PropertyName:="gray")>
    Public Property Gray As String
    <JsonProperty(PropertyName:="green")>
    Public Property Green As String
    <JsonProperty(PropertyName:="red")>
    Public Property Red As String
    <JsonProperty(PropertyName:="blue")>
    Public Property Blue As String
    <JsonProperty(PropertyName:="yellow")>
    Public Property Yellow As String
    <JsonProperty(PropertyName:="orange")>
    Public Property Orange As String
    <JsonProperty(PropertyName:="purple")>
    Public Property Purple As String
    <JsonProperty(PropertyName:="pink")>
    Public Property Pink As String
End Class

Public Class LowerGarmentThumbnailResponse
    ''' <summary>
    ''' Long and Short are reserved words in VB, hence the Garment suffix on these properties, with
    ''' the attributes mapping them back to "long" and "short".
    ''' </summary>
    <JsonProperty(PropertyName:="long")>
    Public Property LongGarment As String
    <JsonProperty(PropertyName:="short")>
    Public Property ShortGarment As String
End Class
Public Class LowerColorThumbnailResponse
    <JsonProperty(PropertyName:="black")>
    Public Property Black As String
    <JsonProperty(PropertyName:="brown")>
    Public Property Brown As String
    <JsonProperty(PropertyName:="white")>
    Public Property White As String
    <JsonProperty(PropertyName:="gray")>
    Public Property Gray As String
    <JsonProperty(PropertyName:="green")>
    Public Property Green As String
    <JsonProperty(PropertyName:="red")>
    Public Property Red As String
    <JsonProperty(PropertyName:="blue")>
    Public Property Blue As String
    <JsonProperty(PropertyName:="yellow")>
    Public Property Yellow As String
    <JsonProperty(PropertyName:="orange")>
    Public Property Orange As String
    <JsonProperty(PropertyName:="purple")>
    Public Property Purple As String
    <JsonProperty(PropertyName:="pink")>
    Public Property Pink As String
End Class

Public Class BelongingsThumbnailResponse
    ''' <summary>
    ''' Belongings, sunglasses, face masks and beard all use a "none" key; the last three share the
    ''' same none/yes shape but stay separate types.
    ''' </summary>
    <JsonProperty(PropertyName:="none")>
    Public Property None As String
    <JsonProperty(PropertyName:="backpack")>
    Public Property Backpack As String
    <JsonProperty(PropertyName:="bag")>
    Public Property Bag As String
End Class

Public Class SunglassesThumbnailResponse
    <JsonProperty(PropertyName:="none")>
    Public Property None As String
    <JsonProperty(PropertyName:="yes")>
    Public Property Yes As String
End Class

Public Class FaceMasksThumbnailResponse
    <JsonProperty(PropertyName:="none")>
    Public Property None As String
    <JsonProperty(PropertyName:="yes")>
    Public Property Yes As String
End Class

Public Class BeardThumbnailResponse
    <JsonProperty(PropertyName:="none")>
    Public Property None As String
    <JsonProperty(PropertyName:="yes")>
    Public Property Yes As String
End Class

Public Class VehicleTypeThumbnailResponse
    <JsonProperty(PropertyName:="truck")>
    Public Property Truck As String
    <JsonProperty(PropertyName:="bus")>
    Public Property Bus As String
    <JsonProperty(PropertyName:="suv")>
    Public Property Suv As String
    <JsonProperty(PropertyName:="van")>
    Public Property Van As String
    <JsonProperty(PropertyName:="sedan")>
    Public Property Sedan As String
    <JsonProperty(PropertyName:="pickup")>
    Public Property Pickup As String
    <JsonProperty(PropertyName:="two-wheels")>
    Public Property TwoWheels As String
End Class

Public Class VehicleColorThumbnailResponse
    <JsonProperty(PropertyName:="black")>
    Public Property Black As String
    <JsonProperty(PropertyName:="brown")>
    Public Property Brown As String
    <JsonProperty(PropertyName:="white")>
    Public Property White As String
    <JsonProperty(PropertyName:="gray")>
    Public Property Gray As String
    <JsonProperty(PropertyName:="red")>
    Public Property Red As String
    <JsonProperty(PropertyName:="blue")>
    Public Property Blue As String
    <JsonProperty(PropertyName:="yellow")>
    Public Property Yellow As String
    <JsonProperty(PropertyName:="orange")>
    Public Property Orange As String
    <JsonProperty(PropertyName:="green")>
    Public Property Green As String
    <JsonProperty(PropertyName:="purple")>
    Public Property Purple As String
    <JsonProperty(PropertyName:="pink")>
    Public Property Pink As String
End Class
''' <summary>
''' The pixel width and height are declared as String, so callers must parse them before doing any
''' arithmetic.
''' </summary>
Public Class RecommendedSizeThumbnailResponse
    <JsonProperty(PropertyName:="recommended")>
    Public Property Recommended As String
    <JsonProperty(PropertyName:="detect_pixel_width")>
    Public Property DetectPixelWidth As String
    <JsonProperty(PropertyName:="detect_pixel_height")>
    Public Property DetectPixelHeight As String
End Class

Public Class PeopleThumbnailResponse
    <JsonProperty(PropertyName:="version")>
    Public Property Version As String
    <JsonProperty(PropertyName:="result")>
    Public Property Result As String
    ''' <summary>
    ''' PeopleListThumbnail stays Nothing when the response has no "object" key, so check it before
    ''' iterating.
    ''' </summary>
    <JsonProperty(PropertyName:="object")>
    Public Property PeopleListThumbnail As List(Of PeopleItemThumbnailResponse)
End Class

Public Class PeopleItemThumbnailResponse
    ''' <summary>
    ''' Lable receives the JSON "label" as an Integer; a label value that cannot be read as an
    ''' integer makes deserialization throw.
    ''' </summary>
    <JsonProperty(PropertyName:="label")>
    Public Property Lable As Integer
    <JsonProperty(PropertyName:="score")>
    Public Property Score As Double
    ''' <summary>
    ''' xmin, ymin, xmax and ymax give one box; their declaration order here has no effect on
    ''' binding.
    ''' </summary>
    <JsonProperty(PropertyName:="xmax")>
    Public Property XMax As Integer
    <JsonProperty(PropertyName:="xmin")>
    Public Property XMin As Integer
    <JsonProperty(PropertyName:="ymax")>
    Public Property YMax As Integer
    <JsonProperty(PropertyName:="ymin")>
    Public Property YMin As Integer
    ''' <summary>
    ''' The upshot_ fields form a second box with its own score, independent of the first; VB
    ''' identifiers ignore case, so the mixed Upshot and UpShot spellings refer to nothing different
    ''' in VB code.
    ''' </summary>
    <JsonProperty(PropertyName:="upshot_score")>
    Public Property UpshotScore As Double
    <JsonProperty(PropertyName:="upshot_xmin")>
    Public Property UpShotXMin As Integer
    <JsonProperty(PropertyName:="upshot_ymin")>
    Public Property UpShotYMin As Integer
    <JsonProperty(PropertyName:="upshot_xmax")>
    Public Property UpShotXMax As Integer
    <JsonProperty(PropertyName:="upshot_ymax")>
    Public Property UpshotYMax As Integer
End Class
