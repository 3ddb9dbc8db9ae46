' Holds face-matching input for a feature search: two FaceSearchItem slots plus a similarity value
' kept as text. Each slot carries a face image twice, as an ImageSource for display and as base64
' text, along with the face box as string coordinates and size. It also holds flags that choose
' between searching by image and searching by a matching-list id. Both slots start filled with a
' placeholder resource image, and disposing FaceParam disposes both slots before the base cleanup.
' FaceSearchItem raises PropertyChanged only for the image and the two search-mode flags.
Imports System.ComponentModel
Imports System.Windows.Media

Public Class FaceParam
    Inherits FeatureParam

    Private _FaceMatchingItem1 As FaceSearchItem
    Private _FaceMatchingItem2 As FaceSearchItem
    Private _Similarity As String


    Public Property FaceMatchingItem1 As FaceSearchItem
        Get
            Return _FaceMatchingItem1
        End Get
        Set(value As FaceSearchItem)
            _FaceMatchingItem1 = value
            OnPropertyChanged("FaceMatchingItem1")
        End Set
    End Property

    Public Property FaceMatchingItem2 As FaceSearchItem
        Get
            Return _FaceMatchingItem2
        End Get
        Set(value As FaceSearchItem)
            _FaceMatchingItem2 = value
            OnPropertyChanged("FaceMatchingItem2")
        End Set
    End Property

    ''' <summary>
    ''' Declared without Overrides, this String property hides the inherited Similarity that the
    ''' other params set to 1.0R; here it holds text such as "10", and its setter raises no
    ''' notification.
    ''' </summary>
    Public Property Similarity As String
        Get
            Return _Similarity
        End Get
        Set(value As String)
            _Similarity = value
        End Set
    End Property

    Public Sub New()
        Me.Similarity = CStr(10)
        ' Both slots are created eagerly, so they are non-null until Dispose.
        _FaceMatchingItem1 = New FaceSearchItem()
        _FaceMatchingItem2 = New FaceSearchItem()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If FaceMatchingItem1 IsNot Nothing Then
            ' Each slot is disposed first and then assigned Nothing through its property, which
            ' raises PropertyChanged for it.
            FaceMatchingItem1.Dispose()
            FaceMatchingItem1 = Nothing
        End If

        If FaceMatchingItem2 IsNot Nothing Then
            FaceMatchingItem2.Dispose()
            FaceMatchingItem2 = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class


Public Class FaceSearchItem
    Implements IDisposable, INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Each new item starts with the same placeholder bitmap, converted once to an ImageSource and
    ''' once to base64. The two forms agree until a caller replaces one; setting either does not
    ''' update the other.
    ''' </summary>
    Private _FaceImageItem As ImageSource = BaseViewModel.BitmapToImageSource(My.Resources.Resources.gender_unknown_2)
    Private _Base64FaceImageItem As String = BaseViewModel.ConvertBitmapToBase64(My.Resources.Resources.gender_unknown_2)

    ''' <summary>
    ''' JsonIgnore keeps the ImageSource out of Newtonsoft.Json output, leaving Base64FaceImageItem
    ''' as the serialized form of the image.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property FaceImageItem As ImageSource
        Get
            Return _FaceImageItem
        End Get
        Set(value As ImageSource)
            _FaceImageItem = value
            OnPropertyChanged("FaceImageItem")
        End Set
    End Property

    Public Property Base64FaceImageItem As String
        Get
            Return _Base64FaceImageItem
        End Get
        Set(value As String)
            _Base64FaceImageItem = value
        End Set
    End Property

    ''' <summary>
    ''' The face box position and size are stored as text and are empty when unset.
    ''' </summary>
    Private _FaceCoordinatX As String = String.Empty

    Public Property FaceCoordinatX As String
        Get
            Return _FaceCoordinatX
        End Get
        Set(value As String)
            _FaceCoordinatX = value
        End Set
    End Property

    Private _FaceCoordinatY As String = String.Empty

    Public Property FaceCoordinatY As String
        Get
            Return _FaceCoordinatY
        End Get
        Set(value As String)
            _FaceCoordinatY = value
        End Set
    End Property

    Private _FaceWidth As String = String.Empty

    Public Property FaceWidth As String
        Get
            Return _FaceWidth
        End Get
        Set(value As String)
            _FaceWidth = value
        End Set
    End Property

    Private _FaceHeight As String = String.Empty

    Public Property FaceHeight As String
        Get
            Return _FaceHeight
        End Get
        Set(value As String)
            _FaceHeight = value
        End Set
    End Property

    Private _IsSearchByImage As Boolean = False


    ''' <summary>
    ''' IsSearchByImage and IsSearchByMachingListId raise PropertyChanged; MatchingListId and the
    ''' face-box fields do not.
    ''' </summary>
    Public Property IsSearchByImage As Boolean
        Get
            Return _IsSearchByImage
        End Get
        Set(value As Boolean)
            _IsSearchByImage = value
            OnPropertyChanged("IsSearchByImage")
        End Set
    End Property

    Private _IsSearchByMachingListId As Boolean

    Public Property IsSearchByMachingListId As Boolean
        Get
            Return _IsSearchByMachingListId
        End Get
        Set(value As Boolean)
            _IsSearchByMachingListId = value
            OnPropertyChanged("IsSearchByMachingListId")
        End Set
    End Property

    Private _MatchingListId As String

    Public Property MatchingListId As String
        Get
            Return _MatchingListId
        End Get
        Set(value As String)
            _MatchingListId = value
        End Set
    End Property

    Public Sub New()
        ' Reassigns the same empty defaults that the field initializers already set.
        Me.FaceCoordinatX = String.Empty
        Me.FaceCoordinatY = String.Empty
        Me.FaceWidth = String.Empty
        Me.FaceHeight = String.Empty
    End Sub

    Private _DisposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The _DisposedValue guard makes repeated calls clear nothing. Clearing FaceImageItem
        ' raises one more PropertyChanged during disposal.
        If Not _DisposedValue Then
            If disposing Then
                FaceImageItem = Nothing
                Base64FaceImageItem = Nothing
                FaceCoordinatX = Nothing
                FaceCoordinatY = Nothing
                FaceWidth = Nothing
                FaceHeight = Nothing
            End If
        End If
        _DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
