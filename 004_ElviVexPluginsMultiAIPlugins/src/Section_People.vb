Imports Newtonsoft.Json

''' <summary>
''' Inherits day_night and direction from Section_Search. The cameras key is declared here, not in
''' the base.
''' </summary>
Public Class Section_People
    Inherits Section_Search


    ''' <summary>
    ''' Unlike the other lists here, each element is a CameraSectionItem rather than a string, so
    ''' each entry in the cameras JSON array is read as a nested object.
    ''' </summary>
    <JsonProperty(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    ''' <summary>
    ''' No property here has an initializer, so a key absent from the JSON leaves its property as
    ''' Nothing, not an empty list; callers must check for Nothing before iterating.
    ''' </summary>
    <JsonProperty(PropertyName:="gender")>
    Public Property Gender As List(Of String)

    ''' <summary>
    ''' Each attribute list can hold several values, read from a JSON array of strings.
    ''' </summary>
    <JsonProperty(PropertyName:="age")>
    Public Property Age As List(Of String)


    ' 髪型、頭髪色
    <JsonProperty(PropertyName:="hair_style")>
    Public Property HairStyle As List(Of String)
    <JsonProperty(PropertyName:="hair_color")>
    Public Property HairColor As List(Of String)
    ''' <summary>
    ''' A single value, not a list like hair_color. The same holds for the upper and lower exclude
    ''' keys.
    ''' </summary>
    <JsonProperty(PropertyName:="exclude_hair_color_select")>
    Public Property ExcludeHairColorSelect As String

    ' U/L衣装、U/L衣装色
    <JsonProperty(PropertyName:="upper_garment")>
    Public Property UpperGarment As List(Of String)
    ''' <summary>
    ''' Colours are plain strings; nothing in this class limits them to a fixed set of values.
    ''' </summary>
    <JsonProperty(PropertyName:="upper_color")>
    Public Property UpperColor As List(Of String)
    <JsonProperty(PropertyName:="exclude_upper_color_select")>
    Public Property ExcludeUpperColorSelect As String
    ''' <summary>
    ''' The lower garment and colour keys mirror the upper pair one for one.
    ''' </summary>
    <JsonProperty(PropertyName:="lower_garment")>
    Public Property LowerGarment As List(Of String)
    <JsonProperty(PropertyName:="lower_color")>
    Public Property LowerColor As List(Of String)
    <JsonProperty(PropertyName:="exclude_lower_color_select")>
    Public Property ExcludeLowerColorSelect As String

    ' 所持品
    <JsonProperty(PropertyName:="belongings")>
    Public Property Belongings As List(Of String)
    ' サングラス、フェイスマスク、ひげ
    <JsonProperty(PropertyName:="sunglasses")>
    Public Property Sunglasses As List(Of String)
    ''' <summary>
    ''' This is a list even though a face mask reads like a yes/no choice, so the JSON value must be
    ''' an array and not a single string or boolean.
    ''' </summary>
    <JsonProperty(PropertyName:="face_mask")>
    Public Property FaceMask As List(Of String)
    ''' <summary>
    ''' The key is fixed by the attribute, so it stays "beard" whatever the property is called.
    ''' </summary>
    <JsonProperty(PropertyName:="beard")>
    Public Property Bread As List(Of String)


    ' 属性毎の類似レベル
    <JsonProperty(PropertyName:="gender_similarity")>
    Public Property GenderSimilarity As String
    ''' <summary>
    ''' Each similarity setting is a single string that pairs with the list sharing its key prefix;
    ''' for example, age_similarity goes with age.
    ''' </summary>
    <JsonProperty(PropertyName:="age_similarity")>
    Public Property AgeSimilarity As String

    <JsonProperty(PropertyName:="hair_style_similarity")>
    Public Property HairStyleSimilarity As String
    <JsonProperty(PropertyName:="hair_color_similarity")>
    Public Property HairColorSimilarity As String

    <JsonProperty(PropertyName:="upper_garment_similarity")>
    Public Property UpperGarmentSimilarity As String
    <JsonProperty(PropertyName:="upper_color_similarity")>
    Public Property UpperColorSimilarity As String
    <JsonProperty(PropertyName:="lower_garment_similarity")>
    Public Property LowerGarmentSimilarity As String
    <JsonProperty(PropertyName:="lower_color_similarity")>
    Public Property LowerColorSimilarity As String

    <JsonProperty(PropertyName:="belongings_similarity")>
    Public Property BelongingsSimilarity As String
    <JsonProperty(PropertyName:="sunglasses_similarity")>
    Public Property SunglassesSimilarity As String
    <JsonProperty(PropertyName:="face_mask_similarity")>
    Public Property FaceMaskSimilarity As String
    ''' <summary>
    ''' Pairs with the list stored under the beard key, which is the property named Bread.
    ''' </summary>
    <JsonProperty(PropertyName:="beard_similarity")>
    Public Property BeardSimilarity As String

    ' 顔認証
    <JsonProperty(PropertyName:="face_recognition")>
    Public Property FaceRecognition As String


End Class
