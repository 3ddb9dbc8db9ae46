' Holds the data for one face entry shown in a bound view: an image, display flags and the
' detection data supplied with it. The properties that drive the view (selection, image, border
' colour, icon and menu flags) raise PropertyChanged through OnPropertyChanged on each set. The
' detection data, from IsRepresentiveImage on, is stored without notification. Dispose clears the
' image, the colour and the detection fields once, and leaves the flags and HighScoreAttribute as
' they are.
Imports System.ComponentModel
Imports System.Windows.Media

Public Class DetectFaceItem
    Implements INotifyPropertyChanged, IDisposable
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event with the given name exactly as passed. The name must match the public
    ''' property's spelling, or bindings listening for that property will not refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    ''' <summary>
    ''' Like the other notifying setters, this one raises PropertyChanged on every assignment, even
    ''' when the same value is assigned again.
    ''' </summary>
    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSelected = value
            Call OnPropertyChanged("IsSelected")
        End Set
    End Property

    Private _FaceImage As ImageSource
    Public Property FaceImage As ImageSource
        Get
            Return _FaceImage
        End Get
        Set(ByVal value As ImageSource)
            _FaceImage = value
            Call OnPropertyChanged("FaceImage")
        End Set
    End Property

    Private _BorderBackgroudColor As String
    Public Property BorderBackgroudColor As String
        Get
            Return _BorderBackgroudColor
        End Get
        Set(ByVal value As String)
            _BorderBackgroudColor = value
            Call OnPropertyChanged("BorderBackgroudColor")
        End Set
    End Property

    ''' <summary>
    ''' IsPlusIcon, IsEmptyIcon and IsDetectFaceItem are independent flags; nothing here keeps at
    ''' most one of them true.
    ''' </summary>
    Private _IsPlusIcon As Boolean
    Public Property IsPlusIcon As Boolean
        Get
            Return _IsPlusIcon
        End Get
        Set(ByVal value As Boolean)
            _IsPlusIcon = value
            Call OnPropertyChanged("IsPlusIcon")
        End Set
    End Property

    Private _IsEmptyIcon As Boolean
    Public Property IsEmptyIcon As Boolean
        Get
            Return _IsEmptyIcon
        End Get
        Set(ByVal value As Boolean)
            _IsEmptyIcon = value
            Call OnPropertyChanged("IsEmptyIcon")
        End Set
    End Property

    Private _IsDetectFaceItem As Boolean
    Public Property IsDetectFaceItem As Boolean
        Get
            Return _IsDetectFaceItem
        End Get
        Set(ByVal value As Boolean)
            _IsDetectFaceItem = value
            Call OnPropertyChanged("IsDetectFaceItem")
        End Set
    End Property

    Private _IsShowDeleteFaceMenuItem As Boolean
    ''' <summary>
    ''' The property's spelling differs from its backing field. The notification uses the property's
    ''' spelling, which is the name a binding to IsShowDetleteFaceMenuItem listens for.
    ''' </summary>
    Public Property IsShowDetleteFaceMenuItem As Boolean
        Get
            Return _IsShowDeleteFaceMenuItem
        End Get
        Set(ByVal value As Boolean)
            _IsShowDeleteFaceMenuItem = value
            Call OnPropertyChanged("IsShowDetleteFaceMenuItem")
        End Set
    End Property

    ''' <summary>
    ''' From here on, setters only store the value. A view bound to one of these properties will not
    ''' see later changes without some other refresh.
    ''' </summary>
    Private _IsRepresentiveImage As Boolean
    Public Property IsRepresentiveImage As Boolean
        Get
            Return _IsRepresentiveImage
        End Get
        Set(ByVal value As Boolean)
            _IsRepresentiveImage = value
        End Set
    End Property

    Private _IsRegisteredFaceItem As Boolean
    Public Property IsRegisteredFaceItem As Boolean
        Get
            Return _IsRegisteredFaceItem
        End Get
        Set(ByVal value As Boolean)
            _IsRegisteredFaceItem = value
        End Set
    End Property

    ''' <summary>
    ''' An identifier stored as text; Dispose sets it to Nothing along with the Base64 text below.
    ''' </summary>
    Private _ImageId As String
    Public Property ImageId As String
        Get
            Return _ImageId
        End Get
        Set(ByVal value As String)
            _ImageId = value
        End Set
    End Property

    Private _Base64DetectFaceItem As String
    Public Property Base64DetectFaceItem As String
        Get
            Return _Base64DetectFaceItem
        End Get
        Set(ByVal value As String)
            _Base64DetectFaceItem = value
        End Set
    End Property

    ''' <summary>
    ''' Face box coordinates and size are kept as the strings supplied; nothing here parses or
    ''' validates them.
    ''' </summary>
    Private _FaceCoordinateX As String
    Public Property FaceCoordinateX As String
        Get
            Return _FaceCoordinateX
        End Get
        Set(ByVal value As String)
            _FaceCoordinateX = value
        End Set
    End Property

    Private _FaceCoordinateY As String
    Public Property FaceCoordinateY As String
        Get
            Return _FaceCoordinateY
        End Get
        Set(ByVal value As String)
            _FaceCoordinateY = value
        End Set
    End Property

    Private _FaceWidth As String
    Public Property FaceWidth As String
        Get
            Return _FaceWidth
        End Get
        Set(ByVal value As String)
            _FaceWidth = value
        End Set
    End Property

    Private _FaceHeight As String
    Public Property FaceHeight As String
        Get
            Return _FaceHeight
        End Get
        Set(ByVal value As String)
            _FaceHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Score and UpshotScore are strings, so comparing them orders by text, not by number: "9"
    ''' sorts after "10" unless both are converted first.
    ''' </summary>
    Private _Score As String
    Public Property Score As String
        Get
            Return _Score
        End Get
        Set(ByVal value As String)
            _Score = value
        End Set
    End Property

    Private _UpshotScore As String
    Public Property UpshotScore As String
        Get
            Return _UpshotScore
        End Get
        Set(ByVal value As String)
            _UpshotScore = value
        End Set
    End Property

    ''' <summary>
    ''' The upper-body box is likewise stored as unparsed strings.
    ''' </summary>
    Private _Upperbody1CoordinateX As String
    Public Property Upperbody1CoordinateX As String
        Get
            Return _Upperbody1CoordinateX
        End Get
        Set(ByVal value As String)
            _Upperbody1CoordinateX = value
        End Set
    End Property

    Private _Upperbody1CoordinateY As String
    Public Property Upperbody1CoordinateY As String
        Get
            Return _Upperbody1CoordinateY
        End Get
        Set(ByVal value As String)
            _Upperbody1CoordinateY = value
        End Set
    End Property

    Private _Upperbody1Width As String
    Public Property Upperbody1Width As String
        Get
            Return _Upperbody1Width
        End Get
        Set(ByVal value As String)
            _Upperbody1Width = value
        End Set
    End Property

    Private _Upperbody1Height As String
    Public Property Upperbody1Height As String
        Get
            Return _Upperbody1Height
        End Get
        Set(ByVal value As String)
            _Upperbody1Height = value
        End Set
    End Property

    ''' <summary>
    ''' Plain Double scale factors, 0 until set; Dispose resets them to 0 as well.
    ''' </summary>
    Private _ScaleX As Double
    Public Property ScaleX As Double
        Get
            Return _ScaleX
        End Get
        Set(ByVal value As Double)
            _ScaleX = value
        End Set
    End Property

    Private _ScaleY As Double
    Public Property ScaleY As Double
        Get
            Return _ScaleY
        End Get
        Set(ByVal value As Double)
            _ScaleY = value
        End Set
    End Property

    ''' <summary>
    ''' The list reference is stored as given, and Dispose leaves it in place.
    ''' </summary>
    Private _HighScoreAttribute As List(Of HighScoreAttribute)
    Public Property HighScoreAttribute As List(Of HighScoreAttribute)
        Get
            Return _HighScoreAttribute
        End Get
        Set(ByVal value As List(Of HighScoreAttribute))
            _HighScoreAttribute = value
        End Set
    End Property

    ''' <summary>
    ''' Makes a repeat Dispose call do nothing. It is set even when disposing is False, though in
    ''' that case no field is touched.
    ''' </summary>
    Private _Disposed As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._Disposed Then
            If disposing Then
                ' Going through the setters means FaceImage and BorderBackgroudColor raise
                ' PropertyChanged with Nothing, so a view still bound to them clears them.
                FaceImage = Nothing
                BorderBackgroudColor = Nothing
                ImageId = Nothing
                Base64DetectFaceItem = Nothing
                FaceCoordinateX = Nothing
                FaceCoordinateY = Nothing
                FaceWidth = Nothing
                FaceHeight = Nothing
                Score = Nothing
                UpshotScore = Nothing
                Upperbody1CoordinateX = Nothing
                Upperbody1CoordinateY = Nothing
                Upperbody1Height = Nothing
                Upperbody1Width = Nothing
                ' Assigning Nothing to a Double stores 0.
                ScaleX = Nothing
                ScaleY = Nothing
            End If
        End If
        Me._Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above. 
        Dispose(True)
        ' Tells the runtime to skip finalization of this object once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub
End Class
