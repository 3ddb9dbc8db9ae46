''' <summary>
''' Holds a two-field reply whose JSON keys version and result are mapped by Newtonsoft.Json
''' attributes onto string properties, so both values stay raw text for callers to interpret.
''' </summary>
Public Class CODResponse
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
End Class
