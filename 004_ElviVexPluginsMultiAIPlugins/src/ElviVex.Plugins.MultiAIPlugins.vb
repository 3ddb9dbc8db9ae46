' Holds the bindable state for detection results and thumbnails shown in a WPF view.
' BaseDetectItem describes one detected region with its box and score kept as text. BaseThumbnail
' describes one listed thumbnail with its flags, size, linked player and analysis.
' DetectFaceThumbnailItem is a plain face record with integer upper-body bounds. The first two
' classes raise PropertyChanged only from the setters of the properties a view binds to; their
' other properties just store values. BaseThumbnail.ConvertBitmapImage fills the size fields that
' ImgAspectRatio divides, so it has to run before that ratio means anything, and every class
' guards Dispose with a flag.
Imports System.ComponentModel
Imports System.Windows.Media
Imports ElviVex.Plugins.FaceMatching.Common
Imports size = System.Drawing.Size

''' <summary>
''' One detected region, with its box, upper-body box and scores kept as the strings they were
''' given; nothing in this class parses them.
''' </summary>
Public Class BaseDetectItem
    Implements INotifyPropertyChanged
    Implements IDisposable
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for the given name. When no handler is attached, RaiseEvent does
    ''' nothing. The name must match a property name exactly, or WPF bindings will not refresh.
    ''' Because the method is public, callers can also raise it for properties whose setters stay
    ''' silent.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This flag and the others through IsRepresentiveImage notify on every set, even when the
    ''' value does not change.
    ''' </summary>
    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(Value As Boolean)
            _IsSelected = Value
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    Private _ItemImage As ImageSource
    Public Property ItemImage As ImageSource
        Get
            Return _ItemImage
        End Get
        Set(Value As ImageSource)
            _ItemImage = Value
            OnPropertyChanged("ItemImage")
        End Set
    End Property

    ''' <summary>
    ''' A colour kept as text for binding. It is also the only string property that Dispose clears
    ''' with a notification.
    ''' </summary>
    Private _BorderBackgroudColor As String
    Public Property BorderBackgroudColor As String
        Get
            Return _BorderBackgroudColor
        End Get
        Set(Value As String)
            _BorderBackgroudColor = Value
            OnPropertyChanged("BorderBackgroudColor")
        End Set
    End Property

    Private _IsPlusIcon As Boolean
    Public Property IsPlusIcon As Boolean
        Get
            Return _IsPlusIcon
        End Get
        Set(Value As Boolean)
            _IsPlusIcon = Value
            OnPropertyChanged("IsPlusIcon")
        End Set
    End Property

    Private _IsEmptyIcon As Boolean
    Public Property IsEmptyIcon As Boolean
        Get
            Return _IsEmptyIcon
        End Get
        Set(Value As Boolean)
            _IsEmptyIcon = Value
            OnPropertyChanged("IsEmptyIcon")
        End Set
    End Property

    Private _IsDetectItem As Boolean
    Public Property IsDetectItem As Boolean
        Get
            Return _IsDetectItem
        End Get
        Set(Value As Boolean)
            _IsDetectItem = Value
            OnPropertyChanged("IsDetectItem")
        End Set
    End Property

    Private _IsShowDeleteMenuItem As Boolean
    Public Property IsShowDeleteMenuItem As Boolean
        Get
            Return _IsShowDeleteMenuItem
        End Get
        Set(Value As Boolean)
            _IsShowDeleteMenuItem = Value
            OnPropertyChanged("IsShowDeleteMenuItem")
        End Set
    End Property

    Private _IsRepresentiveImage As Boolean
    ''' <summary>
    ''' Notifies, so the registration dialog's star follows "set as representative".
    ''' </summary>
    Public Property IsRepresentiveImage As Boolean
        Get
            Return _IsRepresentiveImage
        End Get
        Set(Value As Boolean)
            _IsRepresentiveImage = Value
            OnPropertyChanged("IsRepresentiveImage")
        End Set
    End Property

    ''' <summary>
    ''' From here down, setters raise no PropertyChanged, so a bound view keeps whatever value it
    ''' read when the binding last evaluated.
    ''' </summary>
    Private _IsRegisteredItem As Boolean
    Public Property IsRegisteredItem As Boolean
        Get
            Return _IsRegisteredItem
        End Get
        Set(Value As Boolean)
            _IsRegisteredItem = Value
        End Set
    End Property

    Private _ImageId As String
    Public Property ImageId As String
        Get
            Return _ImageId
        End Get
        Set(Value As String)
            _ImageId = Value
        End Set
    End Property

    Private _Base64DetectItem As String
    Public Property Base64DetectItem As String
        Get
            Return _Base64DetectItem
        End Get
        Set(Value As String)
            _Base64DetectItem = Value
        End Set
    End Property

    ''' <summary>
    ''' The region's box in its source image, as text. ScaleX and ScaleY are stored separately and
    ''' are never applied to these values here.
    ''' </summary>
    Private _ItemCoordinateX As String
    Public Property ItemCoordinateX As String
        Get
            Return _ItemCoordinateX
        End Get
        Set(Value As String)
            _ItemCoordinateX = Value
        End Set
    End Property

    Private _ItemCoordinateY As String
    Public Property ItemCoordinateY As String
        Get
            Return _ItemCoordinateY
        End Get
        Set(Value As String)
            _ItemCoordinateY = Value
        End Set
    End Property

    Private _ItemWidth As String
    Public Property ItemWidth As String
        Get
            Return _ItemWidth
        End Get
        Set(Value As String)
            _ItemWidth = Value
        End Set
    End Property

    Private _ItemHeight As String
    Public Property ItemHeight As String
        Get
            Return _ItemHeight
        End Get
        Set(Value As String)
            _ItemHeight = Value
        End Set
    End Property

    Private _Score As String
    Public Property Score As String
        Get
            Return _Score
        End Get
        Set(Value As String)
            _Score = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the item carries a score, so a face tile shows it as its similarity.
    ''' </summary>
    Public ReadOnly Property IsVisibleSimilarity As Boolean
        Get
            ' Reads the field directly. Score "87" gives True, while Nothing or "" gives False.
            ' Score's setter does not notify, so a binding on this property only sees changes when
            ' it is refreshed by other means.
            Return Not String.IsNullOrEmpty(_Score)
        End Get
    End Property

    Private _UpshotScore As String
    Public Property UpshotScore As String
        Get
            Return _UpshotScore
        End Get
        Set(Value As String)
            _UpshotScore = Value
        End Set
    End Property

    ''' <summary>
    ''' The upper-body box, kept as text beside the region box above and cleared together with it in
    ''' Dispose.
    ''' </summary>
    Private _Upperbody1CoordinateX As String
    Public Property Upperbody1CoordinateX As String
        Get
            Return _Upperbody1CoordinateX
        End Get
        Set(Value As String)
            _Upperbody1CoordinateX = Value
        End Set
    End Property

    Private _Upperbody1CoordinateY As String
    Public Property Upperbody1CoordinateY As String
        Get
            Return _Upperbody1CoordinateY
        End Get
        Set(Value As String)
            _Upperbody1CoordinateY = Value
        End Set
    End Property

    Private _Upperbody1Width As String
    Public Property Upperbody1Width As String
        Get
            Return _Upperbody1Width
        End Get
        Set(Value As String)
            _Upperbody1Width = Value
        End Set
    End Property

    Private _Upperbody1Height As String
    Public Property Upperbody1Height As String
        Get
            Return _Upperbody1Height
        End Get
        Set(Value As String)
            _Upperbody1Height = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain Double factors that default to 0 until a caller sets them.
    ''' </summary>
    Private _ScaleX As Double
    Public Property ScaleX As Double
        Get
            Return _ScaleX
        End Get
        Set(Value As Double)
            _ScaleX = Value
        End Set
    End Property

    Private _ScaleY As Double
    Public Property ScaleY As Double
        Get
            Return _ScaleY
        End Get
        Set(Value As Double)
            _ScaleY = Value
        End Set
    End Property

    Private _HighScoreAttribute As List(Of HighScoreAttribute)
    ''' <summary>
    ''' Stores the list reference it is given, so the setter and any other holder share the same
    ''' list.
    ''' </summary>
    Public Property HighScoreAttribute As List(Of HighScoreAttribute)
        Get
            Return _HighScoreAttribute
        End Get
        Set(Value As List(Of HighScoreAttribute))
            _HighScoreAttribute = Value
        End Set
    End Property


    ''' <summary>
    ''' Makes Dispose idempotent, so a second call skips all clearing.
    ''' </summary>
    Private _Disposed As Boolean

    ''' <summary>
    ''' Standard disposable pattern. Clearing happens only when disposing is True; the disposed flag
    ''' is set either way.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not _Disposed Then
            If disposing Then
                ' Clearing goes through the setters. BorderBackgroudColor therefore raises
                ' PropertyChanged with Nothing, so a bound border sees the value go, while the
                ' non-notifying strings change silently.
                ItemWidth = Nothing
                BorderBackgroudColor = Nothing
                ImageId = Nothing
                Base64DetectItem = Nothing
                ItemCoordinateX = Nothing
                ItemCoordinateY = Nothing
                ItemWidth = Nothing
                ItemHeight = Nothing
                Score = Nothing
                UpshotScore = Nothing
                Upperbody1CoordinateX = Nothing
                Upperbody1CoordinateY = Nothing
                Upperbody1Height = Nothing
                Upperbody1Width = Nothing
                ' Double properties cannot hold Nothing, so they are reset to 0. Assigning Nothing
                ' to a Double would also produce 0.
                ScaleX = 0
                ScaleY = 0
            End If
            _Disposed = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Runs the managed clean-up, then tells the runtime that no finaliser pass is needed for
        ' this instance.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
''' <summary>
''' One thumbnail in a result list. It carries display flags, its decoded image and size, and
''' optional links to a player, an analysis and camera details. Dispose releases those links.
''' </summary>
Public Class BaseThumbnail
    Implements INotifyPropertyChanged
    Implements IDisposable
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Width and Height notify and drive the view's layout. ConvertBitmapImage sets them to the
    ''' decoded image size.
    ''' </summary>
    Private _Width As Double
    Public Property Width As Double
        Get
            Return _Width
        End Get
        Set(Value As Double)
            _Width = Value
            OnPropertyChanged("Width")
        End Set
    End Property
    Private _Height As Double
    Public Property Height As Double
        Get
            Return _Height
        End Get
        Set(Value As Double)
            _Height = Value
            OnPropertyChanged("Height")
        End Set
    End Property
    Private _ThumbnailImage As ImageSource
    Public Property ThumbnailImage As ImageSource
        Get
            Return _ThumbnailImage
        End Get
        Set(Value As ImageSource)
            _ThumbnailImage = Value
            OnPropertyChanged("ThumbnailImage")
        End Set
    End Property
    ''' <summary>
    ''' Plain key with no notification. It is cleared in Dispose.
    ''' </summary>
    Private _ThumbnailKey As String
    Public Property ThumbnailKey As String
        Get
            Return _ThumbnailKey
        End Get
        Set(Value As String)
            _ThumbnailKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the non-notifying ActualWidth and ActualHeight, not Width and Height. For example, 640
    ''' and 480 give 1.333. With both at the default 0, Double division gives NaN; with only the
    ''' height at 0 it gives Infinity, and neither case throws.
    ''' </summary>
    Public ReadOnly Property ImgAspectRatio As Double
        Get
            Return ActualWidth / ActualHeight
        End Get
    End Property

    ''' <summary>
    ''' Starts as the colour name "Transparent", so an unselected thumbnail binds to a valid colour
    ''' name before anything sets it.
    ''' </summary>
    Private _SelectedBorder As String = System.Drawing.Color.Transparent.Name
    Public Property SelectedBorder As String
        Get
            Return _SelectedBorder
        End Get
        Set(Value As String)
            _SelectedBorder = Value
            OnPropertyChanged("SelectedBorder")
        End Set
    End Property
    Private _IsSelectedItem As Boolean
    Public Property IsSelectedItem As Boolean
        Get
            Return _IsSelectedItem
        End Get
        Set(Value As Boolean)
            _IsSelectedItem = Value
            OnPropertyChanged("IsSelectedItem")
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(Value As Boolean)
            _IsSelected = Value
            OnPropertyChanged("IsSelected")
        End Set
    End Property
    Private _ItemIndex As Integer
    Public Property ItemIndex As Integer
        Get
            Return _ItemIndex
        End Get
        Set(Value As Integer)
            _ItemIndex = Value
            OnPropertyChanged("ItemIndex")
        End Set
    End Property
    ''' <summary>
    ''' The VI graphics object of the thumbnail, handed to the VI playback (0 when none is known).
    ''' </summary>
    Public Property GraphicsObjectID As Integer


    Private _IsOpened As Boolean
    Public Property IsOpened As Boolean
        Get
            Return _IsOpened
        End Get
        Set(Value As Boolean)
            _IsOpened = Value
            OnPropertyChanged("IsOpened")
        End Set
    End Property

    Private _IsMouseMove As Boolean = False
    Public Property IsMouseMove As Boolean
        Get
            Return _IsMouseMove
        End Get
        Set(Value As Boolean)
            _IsMouseMove = Value
            OnPropertyChanged("IsMouseMove")
        End Set
    End Property

    ''' <summary>
    ''' The thumbnail owns this object. Dispose calls its Dispose and then clears the reference.
    ''' </summary>
    Private _CameraInfo As AICameraInfo
    Public Property CameraInfo As AICameraInfo
        Get
            Return _CameraInfo
        End Get
        Set(Value As AICameraInfo)
            _CameraInfo = Value
            OnPropertyChanged("CameraInfo")
        End Set
    End Property

    Private _SystemType As String
    Public Property SystemType As String
        Get
            Return _SystemType
        End Get
        Set(Value As String)
            _SystemType = Value
        End Set
    End Property

    ''' <summary>
    ''' The licence plate of an LPR thumbnail (LPRThumbnail); Nothing for other kinds.
    ''' </summary>
    Public Property PlateNumber As String

    Private _SourceType As String
    Public Property SourceType As String
        Get
            Return _SourceType
        End Get
        Set(Value As String)
            _SourceType = Value
        End Set
    End Property

    ''' <summary>
    ''' The field is declared as Date, which is the Visual Basic keyword for DateTime, so the field
    ''' and property types agree. The constructor fills it with local time.
    ''' </summary>
    Private _DateThumbnailItem As Date
    Public Property DateThumbnailItem As DateTime
        Get
            Return _DateThumbnailItem
        End Get
        Set(Value As DateTime)
            _DateThumbnailItem = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object. ClosePlaybackDetailThumbnailItem disposes it only when its runtime type is
    ''' exactly ASM300VideoPlayer; any other value is merely released.
    ''' </summary>
    Private _VideoWorkspaceItem As Object
    Public Property VideoWorkspaceItem As Object
        Get
            Return _VideoWorkspaceItem
        End Get
        Set(Value As Object)
            _VideoWorkspaceItem = Value
            OnPropertyChanged("VideoWorkspaceItem")
        End Set
    End Property

    ''' <summary>
    ''' Owned by the thumbnail. ClosePlaybackDetailThumbnailItem disposes it and sets it to Nothing,
    ''' which raises PropertyChanged.
    ''' </summary>
    Private _AnalysisItem As AnalysisInformation
    Public Property AnalysisItem As AnalysisInformation
        Get
            Return _AnalysisItem
        End Get
        Set(Value As AnalysisInformation)
            _AnalysisItem = Value
            OnPropertyChanged("AnalysisItem")
        End Set
    End Property

    Private _IsMobileConnected As Boolean
    Public Property IsMobileConnected As Boolean
        Get
            Return _IsMobileConnected
        End Get
        Set(Value As Boolean)
            _IsMobileConnected = Value
            OnPropertyChanged("IsMobileConnected")
        End Set
    End Property

    Private _IsPeopleThumbnail As Boolean
    Public Property IsPeopleThumbnail As Boolean
        Get
            Return _IsPeopleThumbnail
        End Get
        Set(Value As Boolean)
            _IsPeopleThumbnail = Value

            OnPropertyChanged("IsPeopleThumbnail")
        End Set
    End Property

    Private _IsVehicleThumbnail As Boolean
    Public Property IsVehicleThumbnail As Boolean
        Get
            Return _IsVehicleThumbnail
        End Get
        Set(Value As Boolean)
            _IsVehicleThumbnail = Value

            OnPropertyChanged("IsVehicleThumbnail")
        End Set
    End Property


    Private _IsFaceThumbnail As Boolean
    Public Property IsFaceThumbnail As Boolean
        Get
            Return _IsFaceThumbnail
        End Get
        Set(Value As Boolean)
            _IsFaceThumbnail = Value
            OnPropertyChanged("IsFaceThumbnail")
        End Set
    End Property

    Private _IsPeopleRegistered As Boolean
    Public Property IsPeopleRegistered As Boolean
        Get
            Return _IsPeopleRegistered
        End Get
        Set(Value As Boolean)
            _IsPeopleRegistered = Value
            OnPropertyChanged("IsPeopleRegistered")
        End Set
    End Property

    Private _IsFaceRegistered As Boolean
    Public Property IsFaceRegistered As Boolean
        Get
            Return _IsFaceRegistered
        End Get
        Set(Value As Boolean)
            _IsFaceRegistered = Value
            OnPropertyChanged("IsFaceRegistered")
        End Set
    End Property

    Private _IsVehicleRegistered As Boolean
    Public Property IsVehicleRegistered As Boolean
        Get
            Return _IsVehicleRegistered
        End Get
        Set(Value As Boolean)
            _IsVehicleRegistered = Value
            OnPropertyChanged("IsVehicleRegistered")
        End Set
    End Property

    Private _IsCollapsedFurtherAction As Boolean
    Public Property IsCollapsedFurtherAction As Boolean
        Get
            Return _IsCollapsedFurtherAction
        End Get
        Set(Value As Boolean)
            _IsCollapsedFurtherAction = Value
            OnPropertyChanged("IsCollapsedFurtherAction")
        End Set
    End Property

    Private _IsOpenResearchPopup As Boolean
    Public Property IsOpenResearchPopup As Boolean
        Get
            Return _IsOpenResearchPopup
        End Get
        Set(Value As Boolean)
            _IsOpenResearchPopup = Value
            OnPropertyChanged("IsOpenResearchPopup")
        End Set
    End Property

    Private _IsAllowResearchPeopleOption2 As Boolean
    Public Property IsAllowResearchPeopleOption2 As Boolean
        Get
            Return _IsAllowResearchPeopleOption2
        End Get
        Set(Value As Boolean)
            _IsAllowResearchPeopleOption2 = Value
            OnPropertyChanged("IsAllowResearchPeopleOption2")
        End Set
    End Property

    Private _IsAllowResearchFaceOption As Boolean
    Public Property IsAllowResearchFaceOption As Boolean
        Get
            Return _IsAllowResearchFaceOption
        End Get
        Set(Value As Boolean)
            _IsAllowResearchFaceOption = Value
            OnPropertyChanged("IsAllowResearchFaceOption")
        End Set
    End Property
    Private _IsOpenResearchFacePopup As Boolean
    Public Property IsOpenResearchFacePopup As Boolean
        Get
            Return _IsOpenResearchFacePopup
        End Get
        Set(Value As Boolean)
            _IsOpenResearchFacePopup = Value
            OnPropertyChanged("IsOpenResearchFacePopup")
        End Set
    End Property

    ''' <summary>
    ''' The decoded size that ImgAspectRatio reads. Width and Height are separate public properties
    ''' that can change later, while these keep the size that ConvertBitmapImage found.
    ''' </summary>
    Private _ActualWidth As Double
    Public Property ActualWidth As Double
        Get
            Return _ActualWidth
        End Get
        Set(Value As Double)
            _ActualWidth = Value
        End Set
    End Property

    Private _ActualHeight As Double
    Public Property ActualHeight As Double
        Get
            Return _ActualHeight
        End Get
        Set(Value As Double)
            _ActualHeight = Value
        End Set
    End Property

    Private _CoordinateX As Double
    Public Property CoordinateX As Double
        Get
            Return _CoordinateX
        End Get
        Set(Value As Double)
            _CoordinateX = Value
        End Set
    End Property

    Private _CoordinateY As Double
    Public Property CoordinateY As Double
        Get
            Return _CoordinateY
        End Get
        Set(Value As Double)
            _CoordinateY = Value
        End Set
    End Property

    Private _ThumbnailResponseData As ThumbnailResponse
    Public Property ThumbnailResponseData As ThumbnailResponse
        Get
            Return _ThumbnailResponseData
        End Get
        Set(Value As ThumbnailResponse)
            _ThumbnailResponseData = Value
        End Set
    End Property

    ''' <summary>
    ''' Input for ConvertBitmapImage. Setting it alone does not refresh ThumbnailImage or the size.
    ''' </summary>
    Private _ThumbnailBase64 As String
    Public Property ThumbnailBase64 As String
        Get
            Return _ThumbnailBase64
        End Get
        Set(Value As String)
            _ThumbnailBase64 = Value
        End Set
    End Property

    ''' <summary>
    ''' Face box as text, stored only. Dispose clears it with the other strings.
    ''' </summary>
    Private _FaceWidthStr As String
    Public Property FaceWidthStr As String
        Get
            Return _FaceWidthStr
        End Get
        Set(Value As String)
            _FaceWidthStr = Value
        End Set
    End Property

    Private _FaceHeightStr As String
    Public Property FaceHeightStr As String
        Get
            Return _FaceHeightStr
        End Get
        Set(Value As String)
            _FaceHeightStr = Value
        End Set
    End Property

    Private _FaceCoordinateXStr As String
    Public Property FaceCoordinateXStr As String
        Get
            Return _FaceCoordinateXStr
        End Get
        Set(Value As String)
            _FaceCoordinateXStr = Value
        End Set
    End Property

    Private _FaceCoordinateYStr As String
    Public Property FaceCoordinateYStr As String
        Get
            Return _FaceCoordinateYStr
        End Get
        Set(Value As String)
            _FaceCoordinateYStr = Value
        End Set
    End Property

    Private _IsCanSaveThumbnail As Boolean
    Public Property IsCanSaveThumbnail As Boolean
        Get
            Return _IsCanSaveThumbnail
        End Get
        Set(Value As Boolean)
            _IsCanSaveThumbnail = Value
        End Set
    End Property

    Private _DegreeOfSimilarity As String
    Public Property DegreeOfSimilarity As String
        Get
            Return _DegreeOfSimilarity
        End Get
        Set(Value As String)
            _DegreeOfSimilarity = Value
        End Set
    End Property

    Private _Attributes As List(Of HighScoreAttribute)
    Public Property Attributes As List(Of HighScoreAttribute)
        Get
            Return _Attributes
        End Get
        Set(Value As List(Of HighScoreAttribute))
            _Attributes = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain index with no notification, kept separately from the notifying ItemIndex.
    ''' </summary>
    Private _ThumbIndex As Integer

    Public Property ThumbIndex As Integer
        Get
            Return _ThumbIndex
        End Get
        Set(Value As Integer)
            _ThumbIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Releases the player and analysis attached to this thumbnail. Each field is disposed where
    ''' applicable and then set to Nothing, which raises PropertyChanged. A second call finds both
    ''' fields empty and does nothing.
    ''' </summary>
    Public Sub ClosePlaybackDetailThumbnailItem()
        If VideoWorkspaceItem IsNot Nothing Then
            ' The GetType comparison matches the exact type only. A subclass of ASM300VideoPlayer
            ' is therefore not disposed here, though its reference is still dropped.
            If VideoWorkspaceItem.GetType = GetType(ASM300VideoPlayer) Then
                DirectCast(VideoWorkspaceItem, ASM300VideoPlayer).Dispose(True)
            End If
            VideoWorkspaceItem = Nothing
        End If

        If AnalysisItem IsNot Nothing Then
            If TypeOf AnalysisItem Is AnalysisInformation Then
                AnalysisItem.Dispose()
            End If
            AnalysisItem = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Decodes ThumbnailBase64 twice: once into a bitmap to read its size, and once into the
    ''' ImageSource the view binds to. For an empty or invalid string the method leaves the image
    ''' and all sizes as they were. Subclasses may override it.
    ''' </summary>
    Public Overridable Sub ConvertBitmapImage()
        If Not String.IsNullOrEmpty(ThumbnailBase64) Then
            If Utilities.ValidBase64String(ThumbnailBase64) Then
                ' The bitmap is used only for its width and height. Width and Height notify the
                ' view, while ActualWidth and ActualHeight silently feed ImgAspectRatio.
                Dim bmp = BaseViewModel.Base64StringToBitmap(ThumbnailBase64)
                Width = bmp.Width
                Height = bmp.Height
                ActualWidth = bmp.Width
                ActualHeight = bmp.Height

                ' Setting ThumbnailImage raises PropertyChanged, so the view shows the new image
                ' after the size has already been updated.
                ThumbnailImage = BaseViewModel.Base64ToImage(ThumbnailBase64)
                bmp = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stamps creation time in local time. Callers may overwrite it with the time of the source
    ''' data.
    ''' </summary>
    Public Sub New()
        DateThumbnailItem = DateTime.Now
    End Sub

    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Clearing runs only when disposing is True, and the flag makes any later call a no-op.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                ' Runs first, so the player and analysis are disposed before the remaining
                ' references are cleared.
                ClosePlaybackDetailThumbnailItem()
                ThumbnailImage = Nothing
                ThumbnailKey = Nothing
                SelectedBorder = Nothing
                ' CameraInfo is disposed before the reference is dropped. Setting it to Nothing
                ' notifies bound views.
                If CameraInfo IsNot Nothing Then
                    CameraInfo.Dispose()
                    CameraInfo = Nothing
                End If
                SystemType = Nothing
                SourceType = Nothing
                ThumbnailResponseData = Nothing
                ThumbnailBase64 = Nothing
                FaceWidthStr = Nothing
                FaceHeightStr = Nothing
                FaceCoordinateXStr = Nothing
                FaceCoordinateYStr = Nothing

                ' Clear empties the list object itself, so any other holder of the same list will
                ' also find it empty.
                If Attributes IsNot Nothing Then
                    Attributes.Clear()
                    Attributes = Nothing
                End If
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' A plain face record without change notification. Its upper-body bounds are integers and its face
''' box is strings.
''' </summary>
Public Class DetectFaceThumbnailItem
    Implements IDisposable
    ''' <summary>
    ''' Typed as Constants.SystemType, whereas BaseThumbnail.SourceType is a String.
    ''' </summary>
    Private _SourceType As Constants.SystemType

    Public Property SourceType As Constants.SystemType
        Get
            Return _SourceType
        End Get
        Set(Value As Constants.SystemType)
            _SourceType = Value
        End Set
    End Property
    Private _Base64Thumbnail As String

    Public Property Base64Thumbnail As String
        Get
            Return _Base64Thumbnail
        End Get
        Set(Value As String)
            _Base64Thumbnail = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer bounds default to 0 until they are set.
    ''' </summary>
    Private _UpperBodyCoordinateX As Integer
    Public Property UpperBodyCoordinateX As Integer
        Get
            Return _UpperBodyCoordinateX
        End Get
        Set(Value As Integer)
            _UpperBodyCoordinateX = Value
        End Set
    End Property

    Private _UpperBodyCoordinateY As Integer
    Public Property UpperBodyCoordinateY As Integer
        Get
            Return _UpperBodyCoordinateY
        End Get
        Set(Value As Integer)
            _UpperBodyCoordinateY = Value
        End Set
    End Property

    Private _UpperBodyWidth As Integer
    Public Property UpperBodyWidth As Integer
        Get
            Return _UpperBodyWidth
        End Get
        Set(Value As Integer)
            _UpperBodyWidth = Value
        End Set
    End Property

    Private _UpperBodyHeight As Integer
    Public Property UpperBodyHeight As Integer
        Get
            Return _UpperBodyHeight
        End Get
        Set(Value As Integer)
            _UpperBodyHeight = Value
        End Set
    End Property

    Private _FaceCoordinateXStr As String
    Public Property FaceCoordinateXStr As String
        Get
            Return _FaceCoordinateXStr
        End Get
        Set(Value As String)
            _FaceCoordinateXStr = Value
        End Set
    End Property

    Private _FaceCoordinateYStr As String
    Public Property FaceCoordinateYStr As String
        Get
            Return _FaceCoordinateYStr
        End Get
        Set(Value As String)
            _FaceCoordinateYStr = Value
        End Set
    End Property

    Private _FaceWidthStr As String
    Public Property FaceWidthStr As String
        Get
            Return _FaceWidthStr
        End Get
        Set(Value As String)
            _FaceWidthStr = Value
        End Set
    End Property
    Private _FaceHeightStr As String
    Public Property FaceHeightStr As String
        Get
            Return _FaceHeightStr
        End Get
        Set(Value As String)
            _FaceHeightStr = Value
        End Set
    End Property
    Private _DisposedValue As Boolean
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Base64Thumbnail = Nothing
                ' Assigning Nothing to an Integer stores 0, so these four bounds reset to 0.
                UpperBodyCoordinateX = Nothing
                UpperBodyCoordinateY = Nothing
                UpperBodyWidth = Nothing
                UpperBodyHeight = Nothing
                FaceWidthStr = Nothing
                FaceHeightStr = Nothing
            End If
            ' Set even when disposing is False, so the object counts as disposed on every path.
            _DisposedValue = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the managed clean-up, then suppresses finalisation for this instance.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
