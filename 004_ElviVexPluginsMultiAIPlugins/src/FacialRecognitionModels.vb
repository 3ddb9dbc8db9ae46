' Defines the data and view-model classes behind the face-matching plugin screens: registered
' faces and their image entries, thumbnail conversion, watchlist search criteria, filter entries,
' facility-map item positions and level choices. Classes that implement INotifyPropertyChanged
' raise the event from explicit setters, so WPF bindings refresh; auto-properties raise nothing. A
' FaceRegisteredItem owns its list of FaceImageIdItem objects and disposes each one when it is
' disposed. Every Dispose is guarded by a flag, so a second call does nothing; most of them only
' drop references held in fields.
Imports ElviVex.Plugins.FaceMatching
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Newtonsoft.Json


''' <summary>
''' One registered face as shown in the face list. Only the properties with explicit setters notify
''' bindings, and TrackingId, the name parts, Age, Gender, ExpiredDate, DeleteType and the other
''' auto-properties do not.
''' </summary>
Public Class FaceRegisteredItem
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public, so outside code can raise a change for properties that never notify by themselves,
    ''' such as the *Display properties derived from MatchingStatus, Gender, ExpiredDate and
    ''' DeleteType.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Plain auto-property with no notification; nothing in this class turns it into FaceImage.
    ''' </summary>
    Public Property Base64FaceImage As String
    Public Property FaceImage As ImageSource
        Set(value As ImageSource)
            Me._FaceImage = value
            OnPropertyChanged("FaceImage")
        End Set
        Get
            Return Me._FaceImage
        End Get
    End Property

    Public Property FaceImageText As String
        Set(value As String)
            Me._FaceImageText = value
            OnPropertyChanged("FaceImageText")
        End Set
        Get
            Return Me._FaceImageText
        End Get
    End Property
    Public Property FaceName As String
        Set(value As String)
            Me._FaceName = value
            OnPropertyChanged("FaceName")
        End Set
        Get
            Return Me._FaceName
        End Get
    End Property
    Public Property IsSelected As Boolean
        Set(value As Boolean)
            Me._IsSelected = value
            OnPropertyChanged("IsSelected")
        End Set
        Get
            Return Me._IsSelected
        End Get
    End Property

    Public Property IsChecked As Boolean
        Set(value As Boolean)
            Me._Ischecked = value
            OnPropertyChanged("IsChecked")
        End Set
        Get
            Return Me._Ischecked
        End Get
    End Property

    ''' <summary>
    ''' Also copies the value into IsChecked through its setter, so two notifications follow,
    ''' EnableMatching then IsChecked. Setting IsChecked alone leaves EnableMatching unchanged.
    ''' </summary>
    Public Property EnableMatching As Boolean
        Set(value As Boolean)
            Me._EnableMatching = value
            OnPropertyChanged("EnableMatching")
            Me.IsChecked = Me._EnableMatching

        End Set
        Get
            Return Me._EnableMatching
        End Get
    End Property
    ''' <summary>
    ''' Gives the "on" text only when MatchingStatus is exactly "enable" (ordinal, case-sensitive).
    ''' Nothing, "", "Enable" or any other value gives the "off" text. IIf evaluates both resource
    ''' lookups every time.
    ''' </summary>
    Public ReadOnly Property MatchingStatusDisplay As String
        Get
            Return CStr(IIf(Not String.IsNullOrEmpty(Me.MatchingStatus) AndAlso "enable".Equals(Me.MatchingStatus), My.Resources.DisplayTextFaceOn, My.Resources.DisplayTextFaceOff))
        End Get
    End Property
    ''' <summary>
    ''' The setter raises no notification, so a bound MatchingStatusDisplay stays stale unless
    ''' OnPropertyChanged("MatchingStatusDisplay") is called after this changes.
    ''' </summary>
    Public Property MatchingStatus As String
        Set(value As String)
            Me._MatchingStatus = value
        End Set
        Get
            Return Me._MatchingStatus
        End Get
    End Property

    Public Property PluginScreenType As Constants.PluginWorkspaceType
        Get
            Return Me._PluginScreenType
        End Get
        Set(value As Constants.PluginWorkspaceType)
            Me._PluginScreenType = value
            OnPropertyChanged("PluginScreenType")
        End Set
    End Property

    Public Property IsSelectToCopy As Boolean
        Get
            Return Me._IsSelectToCopy
        End Get
        Set(value As Boolean)
            Me._IsSelectToCopy = value
            OnPropertyChanged("IsSelectToCopy")
        End Set
    End Property
    Public Property CopyResult As String
        Get
            Return Me._CopyResult
        End Get
        Set(value As String)
            Me._CopyResult = value
            OnPropertyChanged("CopyResult")
        End Set
    End Property
    Public Property TrackingId As Integer
    Public Property LastName As String
    Public Property FirstName As String
    Public Property MatchingListId As String
    Public Property Age As String
    Public Property Remarks As String
    Public Property Category As String
    Public Property Sequential As Integer

    ''' <summary>
    ''' Gender is compared with the lower-cased enum names, for example "male". The match is
    ''' case-sensitive, so "Male", Nothing or any unknown text falls through to the Arbitrary text.
    ''' </summary>
    Public ReadOnly Property GenderDisplay As String
        Get
            Dim result As String
            Select Case Me.Gender
                Case Constants.GenderValue.Male.ToString.ToLower
                    result = My.Resources.Male
                Case Constants.GenderValue.Female.ToString.ToLower
                    result = My.Resources.Female
                Case Else
                    result = My.Resources.Arbitrary
            End Select
            Return result
        End Get
    End Property

    Public Property Gender As String

    Public Property Similarity As String
    ''' <summary>
    ''' Parses ExpiredDate with DateTime.TryParse using the current culture. On success the value
    ''' goes through Utilities.ConvertUTCToLocalTime and is formatted as yyyy-MM-dd. Empty or
    ''' unparsable text yields an empty string rather than an error.
    ''' </summary>
    Public ReadOnly Property ExpiredDateDisplay As String
        Get
            Dim result As String
            Dim tmpDate As DateTime = Nothing
            If Not String.IsNullOrEmpty(Me.ExpiredDate) AndAlso DateTime.TryParse(Me.ExpiredDate, tmpDate) Then
                result = Utilities.ConvertUTCToLocalTime(tmpDate).ToString("yyyy-MM-dd")
            Else
                result = String.Empty
            End If
            Return result
        End Get
    End Property
    Public Property ExpiredDate As String
    Public ReadOnly Property DeleteTypeDisplay As String
        Get
            ' Only the exact text "stop-matching" selects DisableMatching; Nothing and every other
            ' value select DeleteRegistration.
            Return CStr(IIf(Not String.IsNullOrEmpty(Me.DeleteType) AndAlso "stop-matching".Equals(Me.DeleteType), My.Resources.DisableMatching, My.Resources.DeleteRegistration))
        End Get
    End Property

    Public Property DeleteType As String
    Public Property ImageIdList As List(Of FaceImageIdItem)
    ''' <summary>
    ''' ImageIdList has no initializer, so it is always Nothing at this point and the constructor
    ''' always creates an empty list. Callers can add to it without a null check until Dispose sets
    ''' it back to Nothing.
    ''' </summary>
    Public Sub New()

        If ImageIdList Is Nothing Then
            ImageIdList = New List(Of FaceImageIdItem)()
        End If

    End Sub
    ''' <summary>
    ''' Requires MatchingListId to be set. It is Nothing before assignment and after Dispose, and
    ''' then ToUpper throws NullReferenceException.
    ''' </summary>
    Public ReadOnly Property MatchingIdUpper As String
        Get
            Return Me.MatchingListId.ToUpper
        End Get
    End Property

    Private _FaceImage As ImageSource
    Private _FaceImageText As String
    Private _FaceName As String
    Private _IsSelected As Boolean
    Private _Ischecked As Boolean
    Private _EnableMatching As Boolean
    Private _MatchingStatus As String
    Private _PluginScreenType As Constants.PluginWorkspaceType
    Private _IsSelectToCopy As Boolean
    ''' <summary>
    ''' Starts as "" so CopyResult reads as empty, not Nothing, before its first assignment.
    ''' </summary>
    Private _CopyResult As String = ""
    Private _DisposedValue As Boolean

    ''' <summary>
    ''' Clears values through the property setters, so FaceImage, FaceImageText and FaceName raise
    ''' PropertyChanged and bound views see the cleared values. Each child FaceImageIdItem is
    ''' disposed before the list is cleared and dropped, so ImageIdList is Nothing afterwards.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me.FaceImage = Nothing
                Me.FaceImageText = Nothing
                Me.FaceName = Nothing
                Me.MatchingStatus = Nothing
                Me.FirstName = Nothing
                Me.LastName = Nothing
                Me.MatchingListId = Nothing
                Me.Age = Nothing
                Me.Remarks = Nothing
                Me.Category = Nothing
                Me.Gender = Nothing
                Me.Similarity = Nothing
                Me.ExpiredDate = Nothing
                Me.DeleteType = Nothing
                If Me.ImageIdList IsNot Nothing Then
                    For Each itemImageId As FaceImageIdItem In Me.ImageIdList
                        itemImageId.Dispose()
                    Next
                    Me.ImageIdList.Clear()
                    Me.ImageIdList = Nothing
                End If
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' One image entry of a registered face. Coordinates, sizes and feature data are all kept as
''' strings and are never parsed here.
''' </summary>
Public Class FaceImageIdItem
    Implements IDisposable

    Public Property FaceCoordinateX As String
    Public Property FaceCoordinateY As String
    Public Property FaceWidth As String
    Public Property FaceHeight As String
    Public Property ImageId As String
    Public Property Feature As String
    Public Property L2_norm As String
    Public Property ImageRepresentive As String
    Public Property ThumbnailKey As String
    Public Property Base64ThumbnailResponse As String
    Private _DisposedValue As Boolean
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Writes the backing fields directly. The class has no change notification, so nothing is
    ''' raised.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me._FaceCoordinateX = Nothing
                Me._FaceCoordinateY = Nothing
                Me._FaceWidth = Nothing
                Me._FaceHeight = Nothing
                Me._ImageId = Nothing
                Me._ImageRepresentive = Nothing
                Me._ThumbnailKey = Nothing
                Me._Base64ThumbnailResponse = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' A face thumbnail built from a search result item. The numeric geometry and the original strings
''' are both kept on the base class.
''' </summary>
Public Class FaceThumbnail
    Inherits BaseThumbnail
    Implements IThumbnail

    Public Sub New()
    End Sub

    ''' <summary>
    ''' obj must be a ThumbnailItemResult, or CType throws InvalidCastException. Width and Height
    ''' are assigned only for non-empty strings and otherwise keep their previous values. The
    ''' coordinates are converted unconditionally, so an empty coordinate string makes CDbl throw.
    ''' CDbl follows the current culture's decimal separator. ConvertBitmapImage runs only after
    ''' every field, including the Base64 data, has been assigned.
    ''' </summary>
    Public Sub ConvertObjectToModel(obj As Object, base64Thumbnail As String) Implements IThumbnail.ConvertObjectToModel
        Dim thumbnailItem = CType(obj, ThumbnailItemResult)
        Me.SystemType = thumbnailItem.SystemType
        Me.SourceType = thumbnailItem.SourceType
        Me.ThumbnailKey = thumbnailItem.ThumbnailKey
        Me.DegreeOfSimilarity = thumbnailItem.DegreeOfSimilarity
        If Not String.IsNullOrEmpty(thumbnailItem.FaceWidth) Then
            Me.Width = CDbl(thumbnailItem.FaceWidth)
        End If
        If Not String.IsNullOrEmpty(thumbnailItem.FaceHeight) Then
            Me.Height = CDbl(thumbnailItem.FaceHeight)
        End If
        Me.CoordinateX = CDbl(thumbnailItem.FaceCoordinateX)
        Me.CoordinateY = CDbl(thumbnailItem.FaceCoordinateY)
        Me.FaceWidthStr = thumbnailItem.FaceWidth
        Me.FaceHeightStr = thumbnailItem.FaceHeight
        Me.FaceCoordinateXStr = thumbnailItem.FaceCoordinateX
        Me.FaceCoordinateYStr = thumbnailItem.FaceCoordinateY
        Me.ThumbnailBase64 = base64Thumbnail
        Me.ConvertBitmapImage()
    End Sub
    ''' <summary>
    ''' Adds nothing to the base disposal; it only forwards the call.
    ''' </summary>
    Protected Overrides Overloads Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' Criteria and options for a watchlist search or edit form. Every property notifies on set, so it
''' can be bound two-way.
''' </summary>
Public Class FaceWatchlistSearch
    Implements INotifyPropertyChanged, IDisposable

    Public Property Name As String
        Set(value As String)
            Me._Name = value
            OnPropertyChanged("Name")
        End Set
        Get
            Return Me._Name
        End Get
    End Property

    Public Property IsActiveAgeFromItem As Boolean
        Set(value As Boolean)
            Me._IsActiveAgeFromItem = value
            OnPropertyChanged("IsActiveAgeFromItem")
        End Set
        Get
            Return Me._IsActiveAgeFromItem
        End Get
    End Property

    Public Property IsFilterByBlankAge As Boolean
        Set(value As Boolean)
            Me._IsFilterByBlankAge = value
            OnPropertyChanged("IsFilterByBlankAge")
        End Set
        Get
            Return Me._IsFilterByBlankAge
        End Get
    End Property
    Public Property IsActiveAgeToItem As Boolean
        Set(value As Boolean)
            Me._IsActiveAgeToItem = value
            OnPropertyChanged("IsActiveAgeToItem")
        End Set
        Get
            Return Me._IsActiveAgeToItem
        End Get
    End Property
    ''' <summary>
    ''' The setter calls Equals on the new value, so assigning Nothing throws
    ''' NullReferenceException. For example, "100+" forces AgeToItem to "-" and disables the upper
    ''' bound, while "30" enables it and leaves AgeToItem unchanged.
    ''' </summary>
    Public Property AgeFromItem As String
        Set(value As String)
            Me._AgeFromItem = value
            Me.OnPropertyChanged("AgeFromItem")
            If Me._AgeFromItem.Equals("100+") Then
                ' These assignments go through the property setters, so change
                ' notifications are raised for AgeToItem and IsActiveAgeToItem.
                Me.AgeToItem = "-"
                Me.IsActiveAgeToItem = False
            Else
                ' Re-enabling does not replace a "-" left in AgeToItem by an earlier "100+"
                ' choice; the caller has to reset it.
                Me.IsActiveAgeToItem = True
            End If
        End Set
        Get
            Return Me._AgeFromItem

        End Get
    End Property
    Public Property AgeToItem As String
        Set(value As String)
            Me._AgeToItem = value
            OnPropertyChanged("AgeToItem")
        End Set
        Get
            Return Me._AgeToItem
        End Get
    End Property
    Public Property IsGenderMale As Boolean
        Set(value As Boolean)
            Me._IsGenderMale = value
            OnPropertyChanged("IsGenderMale")
        End Set
        Get
            Return Me._IsGenderMale
        End Get
    End Property
    Public Property IsGenderFemale As Boolean
        Set(value As Boolean)
            Me._IsGenderFemale = value
            OnPropertyChanged("IsGenderFemale")
        End Set
        Get
            Return Me._IsGenderFemale
        End Get
    End Property
    Public Property IsGenderArbitrary As Boolean
        Set(value As Boolean)
            Me._IsGenderArbitrary = value
            OnPropertyChanged("IsGenderArbitrary")
        End Set
        Get
            Return Me._IsGenderArbitrary
        End Get
    End Property
    Public Property Matching As Integer
        Set(value As Integer)
            Me._Matching = value
            OnPropertyChanged("Matching")
        End Set
        Get
            Return Me._Matching
        End Get
    End Property
    Public Property AlarmThreshold As String
        Set(value As String)
            Me._AlarmThreshold = value
            OnPropertyChanged("AlarmThreshold")
        End Set
        Get
            Return Me._AlarmThreshold
        End Get
    End Property
    Public Property Validityperiod As String
        Set(value As String)
            Me._Validityperiod = value
            OnPropertyChanged("Validityperiod")
        End Set
        Get
            Return Me._Validityperiod
        End Get
    End Property
    Public Property DeleteType As Integer
        Set(value As Integer)
            Me._DeleteType = value
            OnPropertyChanged("DeleteType")
        End Set
        Get
            Return Me._DeleteType
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Result As String
        Set(value As String)
            Me._Result = value
            OnPropertyChanged("Result")
        End Set
        Get
            Return Me._Result
        End Get
    End Property

    Private _Name As String
    Private _IsActiveAgeFromItem As Boolean
    Private _IsFilterByBlankAge As Boolean
    Private _IsActiveAgeToItem As Boolean
    Private _AgeFromItem As String
    Private _AgeToItem As String
    Private _IsGenderMale As Boolean
    Private _IsGenderFemale As Boolean
    Private _IsGenderArbitrary As Boolean
    Private _Matching As Integer
    Private _AlarmThreshold As String
    Private _Validityperiod As String
    Private _DeleteType As Integer
    Private _Result As String
    Private _Disposed As Boolean
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Holds nothing to release; only the flag is set, so repeated calls are harmless.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me._Disposed Then
            If disposing Then

            End If
            Me._Disposed = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' A named, selectable entry for filter lists. Both properties notify so check states stay in sync
''' with the view.
''' </summary>
Public Class ItemFilter
    Implements INotifyPropertyChanged, IDisposable

    Public Property Name As String
        Set(value As String)
            Me._Name = value
            Me.OnPropertyChanged("Name")
        End Set
        Get
            Return Me._Name
        End Get
    End Property

    Public Property IsSelected As Boolean
        Set(value As Boolean)
            Me._IsSelected = value
            Me.OnPropertyChanged("IsSelected")
        End Set
        Get
            Return Me._IsSelected
        End Get
    End Property

    Private _Name As String
    Private _IsSelected As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Disposed As Boolean

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me._Disposed Then
            If disposing Then
            End If
            Me._Disposed = True
        End If
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

Public Class FacilityMapItemInfo
    Implements IDisposable

    ''' <summary>
    ''' Holds the X position as integer thousandths, so three decimal places survive a round trip.
    ''' </summary>
    Private _XPercent As Integer
    ''' <summary>
    ''' Example: setting 0.12345 stores CInt(123.45) = 123 and reads back 0.123. CInt rounds halves
    ''' to even, so 0.0125 stores 12. Values whose magnitude times 1000 exceeds the Integer range
    ''' throw OverflowException.
    ''' </summary>
    Public Property X_Percent As Double
        Set(value As Double)
            Me._XPercent = CInt(value * 1000.0)
        End Set
        Get
            Return Me._XPercent / 1000.0
        End Get
    End Property

    Private _YPercent As Integer
    ''' <summary>
    ''' Same thousandths storage and rounding as X_Percent.
    ''' </summary>
    Public Property Y_Percent As Double
        Set(value As Double)
            Me._YPercent = CInt(value * 1000.0)
        End Set
        Get
            Return Me._YPercent / 1000.0
        End Get
    End Property
    Public Property ItemId As String

    Public Property FacilityMapId As String
    Public Property LinkId As String
    Public Property CameraIp As String
    Public Property Active As Boolean
    Public Property Range As Boolean
    ''' <summary>
    ''' Defaults to 30 when a caller does not set it.
    ''' </summary>
    Public Property Length As Integer = 30
    Public Property Name As String
    Public Property Direction As Integer

    Public Property LinkType As Constants.FacilityMapItemTypes
    Public Property Data As String

    Private _DisposedValue As Boolean

    ''' <summary>
    ''' Only the four string backing fields are cleared; the coordinates, flags, numbers and other
    ''' strings keep their values.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me._ItemId = Nothing
                Me._LinkId = Nothing
                Me._FacilityMapId = Nothing
                Me._Name = Nothing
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
''' An integer value paired with the text shown for it in a selection list; both are fixed by the
''' constructor.
''' </summary>
Public Class LevelItem
    Implements IDisposable

    Public Property SelectValue As Integer
    Public Property DisplayValue As String
    Private _DisposedValue As Boolean

    Public Sub New(selectValue As Integer,
                    displayValue As String)
        Me.SelectValue = selectValue
        Me.DisplayValue = displayValue
    End Sub
    ''' <summary>
    ''' Only DisplayValue is dropped; SelectValue stays readable after disposal.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me._DisplayValue = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
