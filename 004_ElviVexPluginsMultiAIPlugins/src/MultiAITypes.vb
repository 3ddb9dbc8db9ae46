' Defines serializable items for alarm events and their match details, built for data binding
' through INotifyPropertyChanged and for explicit teardown through IDisposable. AlarmEventItem
' holds the common event fields and a check state whose change can signal a selection handler.
' FaceAlarmEventItem and PeopleAlarmEventItem extend it with face fields or people-attribute
' fields and child lists. DetailPeopleMatchingItem lines are held as tooltip content by a
' PeopleAlarmEventItem, and PeopleImageIDAlarm records an image id with a box position and size.
' Disposal runs from a derived item through its child lists and then into the base class, which
' guards only its own part with a flag.
Imports System.ComponentModel
Imports System.Windows
Imports ElviVex.Media.Plugins

''' <summary>
''' Base alarm row. Within this class only EventItemName, BitmapWatchlistItem and IsCheckedEvent
''' raise PropertyChanged. The other properties change silently, so a bound view does not refresh
''' when they are set.
''' </summary>
<Serializable>
Public Class AlarmEventItem
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' The delegate behind the event is left out of binary serialization, so subscribers are not
    ''' written out and do not need to be serializable. A deserialized item starts with no
    ''' listeners.
    ''' </summary>
    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public so derived items can raise notifications too. The name is passed through as given, so
    ''' it must match the property name exactly for a binding to refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Raised when IsCheckedEvent is set, unless FlagNotUpdateFilterDataItem is True. Like
    ''' PropertyChanged, its handlers are excluded from serialization.
    ''' </summary>
    <NonSerialized>
    Public Event OnHandleSelectionChanged()
    ''' <summary>
    ''' When True, setting IsCheckedEvent still raises PropertyChanged but not
    ''' OnHandleSelectionChanged. This lets a caller set many items without one selection callback
    ''' per item. Nothing here resets it, so the caller must set it back to False to restore the
    ''' callbacks.
    ''' </summary>
    Public FlagNotUpdateFilterDataItem As Boolean
    Private _IsCheckedEvent As Boolean
    Public Property IsCheckedEvent As Boolean
        Get
            Return _IsCheckedEvent
        End Get
        Set(ByVal Value As Boolean)
            ' Both notifications fire on every assignment, even when the value is unchanged, and
            ' PropertyChanged goes first so a selection handler sees bindings already updated.
            ' Example: with the flag False, setting True raises PropertyChanged("IsCheckedEvent")
            ' and then OnHandleSelectionChanged; with the flag True, only the first is raised.
            _IsCheckedEvent = Value
            OnPropertyChanged("IsCheckedEvent")
            If Not FlagNotUpdateFilterDataItem Then
                RaiseEvent OnHandleSelectionChanged()
            End If
        End Set
    End Property
    Private _EventItemName As String
    Public Property EventItemName As String
        Get
            Return _EventItemName
        End Get
        Set(value As String)
            _EventItemName = value
            OnPropertyChanged("EventItemName")
        End Set
    End Property
    ''' <summary>
    ''' An image source is not serializable, so this field is skipped. After deserialization
    ''' BitmapWatchlistItem is Nothing, while the string in base64Watchlist is kept.
    ''' </summary>
    <NonSerialized>
    Private _BitmapWatchlistItem As Windows.Media.ImageSource
    Public Property BitmapWatchlistItem As Windows.Media.ImageSource
        Get
            Return _BitmapWatchlistItem
        End Get
        Set(value As Windows.Media.ImageSource)
            _BitmapWatchlistItem = value
            OnPropertyChanged("BitmapWatchlistItem")
        End Set
    End Property
    Private _base64Watchlist As String
    Public Property base64Watchlist As String
        Get
            Return _base64Watchlist
        End Get
        Set(value As String)
            _base64Watchlist = value
        End Set
    End Property
    Private _EventItemValue As String
    Public Property EventItemValue As String
        Get
            Return _EventItemValue
        End Get
        Set(value As String)
            _EventItemValue = value
        End Set
    End Property

    Private _AlarmType As Constants.SystemType
    Public Property AlarmType As Constants.SystemType
        Get
            Return _AlarmType
        End Get
        Set(value As Constants.SystemType)
            _AlarmType = value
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
    Private _ExpiredDate As Date
    Public Property ExpiredDate As Date
        Get
            Return _ExpiredDate
        End Get
        Set(value As Date)
            _ExpiredDate = value
        End Set
    End Property
    Private _Deletetype As String
    Public Property Deletetype As String
        Get
            Return _Deletetype
        End Get
        Set(value As String)
            _Deletetype = value
        End Set
    End Property
    Private _Matchingstatus As String
    Public Property Matchingstatus As String
        Get
            Return _Matchingstatus
        End Get
        Set(value As String)
            _Matchingstatus = value
        End Set
    End Property
    Private _Remarks As String
    Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            _Remarks = value
        End Set
    End Property
    Private _Similarity As String
    Public Property Similarity As String
        Get
            Return _Similarity
        End Get
        Set(value As String)
            _Similarity = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default: strings are Nothing and both Booleans are False, so
    ''' selection callbacks are active from the start.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Set when the first Dispose call finishes, so later calls find it True and do nothing for
    ''' this class's fields.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant Call  

    ' IDisposable  
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' References are cleared only when disposing is True. With False the flag is still set, so
        ' a later Dispose(True) clears nothing. The method is Overridable so derived items can
        ' release their own fields and then call it.
        If Not Me._DisposedValue Then
            If disposing Then

                ' EventItemName and BitmapWatchlistItem go through their setters, so bound views
                ' get PropertyChanged as they clear. IsCheckedEvent is left alone, so no selection
                ' callback fires during disposal.
                EventItemName = Nothing
                BitmapWatchlistItem = Nothing
                base64Watchlist = Nothing
                EventItemValue = Nothing
                MatchingListId = Nothing
                ' Date is a value type, so assigning Nothing stores its default of midnight, 1
                ' January 0001, rather than an empty value.
                ExpiredDate = Nothing
                Deletetype = Nothing
                Matchingstatus = Nothing
                Remarks = Nothing
                Similarity = Nothing
            End If

            Me._DisposedValue = True
        End If
    End Sub

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.  
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.  
        Dispose(True)
        ' None of these classes declares a finalizer, so this call matters only to a subclass that
        ' adds one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
''' <summary>
''' One title and content line of people match details, with a color string for the content and a
''' flag marking the line as excluded. PeopleAlarmEventItem keeps these in its tooltip collection.
''' Title, Content, ColorContent and IsExcludedItem raise PropertyChanged; Attributes does not.
''' </summary>
<Serializable>
Public Class DetailPeopleMatchingItem
    Implements INotifyPropertyChanged
    Implements IDisposable

    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Title As String
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            OnPropertyChanged("Title")
        End Set
    End Property
    Private _Content As String
    Public Property Content As String
        Get
            Return _Content
        End Get
        Set(value As String)
            _Content = value
            OnPropertyChanged("Content")
        End Set
    End Property
    Private _ColorContent As String
    Public Property ColorContent As String
        Get
            Return _ColorContent
        End Get
        Set(value As String)
            _ColorContent = value
            OnPropertyChanged("ColorContent")
        End Set
    End Property
    Private _IsExcludedItem As Boolean
    Public Property IsExcludedItem As Boolean
        Get
            Return _IsExcludedItem
        End Get
        Set(value As Boolean)
            _IsExcludedItem = value
            OnPropertyChanged("IsExcludedItem")
        End Set
    End Property

    Private _Attributes As List(Of String)
    ''' <summary>
    ''' The setter stores the caller's list itself, not a copy, so changes made through either
    ''' reference are seen by both.
    ''' </summary>
    Public Property Attributes As List(Of String)
        Get
            Return _Attributes
        End Get
        Set(value As List(Of String))
            _Attributes = value
        End Set
    End Property


    ''' <summary>
    ''' Starts with an empty list so callers can Add without a null check. It becomes Nothing only
    ''' through Dispose or an explicit assignment.
    ''' </summary>
    Public Sub New()
        Attributes = New List(Of String)
    End Sub
    Private _DisposedValue As Boolean ' To detect redundant Call  

    ' IDisposable  
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' These setters raise PropertyChanged as they clear, so a bound tooltip line
                ' updates during disposal.
                Title = Nothing
                Content = Nothing
                ColorContent = Nothing
                ' Clear runs before the reference is dropped, so a list shared with other code is
                ' emptied for that code as well.
                If Attributes IsNot Nothing Then
                    Attributes.Clear()
                    Attributes = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.  
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.  
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
''' <summary>
''' Same shape and disposal as DetailPeopleMatchingItem, without the excluded flag.
''' </summary>
<Serializable>
Public Class DetailVehicleMatchingItem
    Implements INotifyPropertyChanged
    Implements IDisposable

    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Title As String
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            OnPropertyChanged("Title")
        End Set
    End Property
    Private _Content As String
    Public Property Content As String
        Get
            Return _Content
        End Get
        Set(value As String)
            _Content = value
            OnPropertyChanged("Content")
        End Set
    End Property
    Private _ColorContent As String
    Public Property ColorContent As String
        Get
            Return _ColorContent
        End Get
        Set(value As String)
            _ColorContent = value
            OnPropertyChanged("ColorContent")
        End Set
    End Property
    Private _Attributes As List(Of String)
    Public Property Attributes As List(Of String)
        Get
            Return _Attributes
        End Get
        Set(value As List(Of String))
            _Attributes = value
        End Set
    End Property

    Public Sub New()
        ' As with the people item, Attributes stays non-null until disposal or reassignment.
        Attributes = New List(Of String)
    End Sub
    Private _DisposedValue As Boolean ' To detect redundant Call  

    ' IDisposable  
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                Title = Nothing
                Content = Nothing
                ColorContent = Nothing
                ' As with the people item, a shared list is emptied before the reference is
                ' dropped.
                If Attributes IsNot Nothing Then
                    Attributes.Clear()
                    Attributes = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.  
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.  
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
''' <summary>
''' Face alarm row that adds image id entries and personal fields. Its Age and Gender are separate
''' from the same-named properties of PeopleAlarmEventItem, since both classes derive directly from
''' AlarmEventItem. None of its own properties raise PropertyChanged.
''' </summary>
<Serializable>
Public Class FaceAlarmEventItem
    Inherits AlarmEventItem
    ''' <summary>
    ''' Stores the assigned list itself. Dispose later disposes and clears its entries, which
    ''' affects any other holder of that list.
    ''' </summary>
    Public Property ImageIdList As List(Of FaceImageIdItem)
        Get
            Return _ImageIdList
        End Get
        Set(value As List(Of FaceImageIdItem))
            _ImageIdList = value
        End Set
    End Property
    Private _ImageIdList As List(Of FaceImageIdItem)

    Public Property Lastname As String
        Get
            Return _Lastname
        End Get
        Set(value As String)
            _Lastname = value
        End Set
    End Property
    Private _Lastname As String

    Public Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(value As String)
            _FirstName = value
        End Set
    End Property
    Private _FirstName As String

    Public Property Age As String
        Get
            Return _Age
        End Get
        Set(value As String)
            _Age = value
        End Set
    End Property
    Private _Age As String

    Public Property Gender As String
        Get
            Return _Gender
        End Get
        Set(value As String)
            _Gender = value
        End Set
    End Property
    Private _Gender As String

    Public Property Category As String
        Get
            Return _Category
        End Get
        Set(value As String)
            _Category = value
        End Set
    End Property
    Private _Category As String

    ''' <summary>
    ''' The base constructor sets nothing, so ImageIdList is always Nothing at this point and always
    ''' gets a new empty list. Callers can Add to it right after construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        If ImageIdList Is Nothing Then
            ImageIdList = New List(Of FaceImageIdItem)
        End If

    End Sub
    ''' <summary>
    ''' The base flag is private, so this override runs its own part on every call, whatever the
    ''' value of disposing. A second call finds ImageIdList Nothing and only clears the strings
    ''' again; the base part then does nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If (ImageIdList IsNot Nothing) Then
            ' Each entry is disposed before the list is cleared. A Nothing entry throws
            ' NullReferenceException, which stops disposal before the names and the base fields
            ' are cleared.
            For Each item As FaceImageIdItem In ImageIdList
                item.Dispose()
            Next
            ImageIdList.Clear()
            ImageIdList = Nothing
        End If

        Lastname = Nothing
        FirstName = Nothing
        Age = Nothing
        Gender = Nothing
        Category = Nothing
        ' The base runs last, so EventItemName and the image are still set while this class clears
        ' its own fields.
        MyBase.Dispose(disposing)

    End Sub

End Class
''' <summary>
''' People alarm row carrying appearance attributes as strings, tooltip detail lines, camera entries
''' and image entries with boxes. Among its own properties only ItemContentTooltips and
''' IsShowTooltip raise PropertyChanged, so the tooltip can be swapped or toggled while attribute
''' changes go unannounced.
''' </summary>
<Serializable>
Public Class PeopleAlarmEventItem
    Inherits AlarmEventItem


    Private _ItemContentTooltips As ObjectModel.ObservableCollection(Of DetailPeopleMatchingItem)
    Public Property ItemContentTooltips As ObjectModel.ObservableCollection(Of DetailPeopleMatchingItem)
        Get
            Return _ItemContentTooltips
        End Get
        Set(value As ObjectModel.ObservableCollection(Of DetailPeopleMatchingItem))
            ' Replacing the whole collection raises PropertyChanged. Adding or removing single
            ' lines is announced by the ObservableCollection itself.
            _ItemContentTooltips = value
            OnPropertyChanged("ItemContentTooltips")
        End Set
    End Property

    Private _IsShowTooltip As Boolean
    Public Property IsShowTooltip As Boolean
        Get
            Return _IsShowTooltip
        End Get
        Set(value As Boolean)
            _IsShowTooltip = value
            OnPropertyChanged("IsShowTooltip")
        End Set
    End Property

    ''' <summary>
    ''' The constructor does not create this list, so it stays Nothing until it is assigned. Readers
    ''' must check for Nothing, as Dispose does.
    ''' </summary>
    Private _Cameras As List(Of CameraSectionItem)
    Public Property Cameras As List(Of CameraSectionItem)
        Get
            Return _Cameras
        End Get
        Set(value As List(Of CameraSectionItem))
            _Cameras = value
        End Set
    End Property

    Private _MatchingListName As String
    Public Property MatchingListName As String
        Get
            Return _MatchingListName
        End Get
        Set(value As String)
            _MatchingListName = value
        End Set
    End Property

    Private _Thumbnailkey As String
    Public Property Thumbnailkey As String
        Get
            Return _Thumbnailkey
        End Get
        Set(value As String)
            _Thumbnailkey = value
        End Set
    End Property

    Private _Gender As String
    Public Property Gender As String
        Get
            Return _Gender
        End Get
        Set(value As String)
            _Gender = value
        End Set
    End Property

    Private _Age As String
    Public Property Age As String
        Get
            Return _Age
        End Get
        Set(value As String)
            _Age = value
        End Set
    End Property
    Private _HairStyle As String
    Public Property HairStyle As String
        Get
            Return _HairStyle
        End Get
        Set(value As String)
            _HairStyle = value
        End Set
    End Property

    Private _HairColor As String
    Public Property HairColor As String
        Get
            Return _HairColor
        End Get
        Set(value As String)
            _HairColor = value
        End Set
    End Property

    Private _ExcludeHairColorSelect As String
    Public Property ExcludeHairColorSelect As String
        Get
            Return _ExcludeHairColorSelect
        End Get
        Set(value As String)
            _ExcludeHairColorSelect = value
        End Set
    End Property

    Private _Uppergarment As String
    Public Property Uppergarment As String
        Get
            Return _Uppergarment
        End Get
        Set(value As String)
            _Uppergarment = value
        End Set
    End Property

    Private _UpperColor As String
    Public Property UpperColor As String
        Get
            Return _UpperColor
        End Get
        Set(value As String)
            _UpperColor = value
        End Set
    End Property

    Private _ExcludeUpperColorSelect As String
    Public Property ExcludeUpperColorSelect As String
        Get
            Return _ExcludeUpperColorSelect
        End Get
        Set(value As String)
            _ExcludeUpperColorSelect = value
        End Set
    End Property

    Private _Lowergarment As String
    Public Property Lowergarment As String
        Get
            Return _Lowergarment
        End Get
        Set(value As String)
            _Lowergarment = value
        End Set
    End Property

    Private _LowerColor As String
    Public Property LowerColor As String
        Get
            Return _LowerColor
        End Get
        Set(value As String)
            _LowerColor = value
        End Set
    End Property

    Private _ExcludeLowerColorSelect As String
    Public Property ExcludeLowerColorSelect As String
        Get
            Return _ExcludeLowerColorSelect
        End Get
        Set(value As String)
            _ExcludeLowerColorSelect = value
        End Set
    End Property

    Private _Belongings As String
    Public Property Belongings As String
        Get
            Return _Belongings
        End Get
        Set(value As String)
            _Belongings = value
        End Set
    End Property

    Private _Sunglasses As String
    Public Property Sunglasses As String
        Get
            Return _Sunglasses
        End Get
        Set(value As String)
            _Sunglasses = value
        End Set
    End Property

    Private _Facemask As String
    Public Property Facemask As String
        Get
            Return _Facemask
        End Get
        Set(value As String)
            _Facemask = value
        End Set
    End Property

    Private _Beard As String
    Public Property Beard As String
        Get
            Return _Beard
        End Get
        Set(value As String)
            _Beard = value
        End Set
    End Property

    Private _Daynight As String
    Public Property Daynight As String
        Get
            Return _Daynight
        End Get
        Set(value As String)
            _Daynight = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the assigned list itself; Dispose disposes and clears its entries for every holder of
    ''' the reference.
    ''' </summary>
    Private _PeopleImageList As List(Of PeopleImageIDAlarm)
    Public Property PeopleImageList As List(Of PeopleImageIDAlarm)
        Get
            Return _PeopleImageList
        End Get
        Set(value As List(Of PeopleImageIDAlarm))
            _PeopleImageList = value
        End Set
    End Property
    Public Sub New()
        MyBase.New()
        ' The backing field is set directly, so no PropertyChanged is raised during construction.
        ' The tooltip and image lists start empty and non-null; Cameras is not created.
        If _ItemContentTooltips Is Nothing Then
            _ItemContentTooltips = New ObjectModel.ObservableCollection(Of DetailPeopleMatchingItem)
        End If
        If PeopleImageList Is Nothing Then
            PeopleImageList = New List(Of PeopleImageIDAlarm)
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposing a tooltip line does not change this collection, so the loop's enumerator stays
        ' valid. Clear then sends a Reset CollectionChanged to any bound view, and assigning
        ' Nothing raises PropertyChanged for ItemContentTooltips.
        If (ItemContentTooltips IsNot Nothing) Then
            For Each item As DetailPeopleMatchingItem In ItemContentTooltips
                item.Dispose()
            Next
            ItemContentTooltips.Clear()
            ItemContentTooltips = Nothing
        End If
        ' Camera entries are only removed, not disposed, and Clear empties the list for any other
        ' holder of the same reference.
        If (Cameras IsNot Nothing) Then
            Cameras.Clear()
            Cameras = Nothing
        End If
        If (PeopleImageList IsNot Nothing) Then
            ' As in the face item, a Nothing entry throws here and leaves the remaining strings
            ' and the base fields uncleared.
            For Each item As PeopleImageIDAlarm In PeopleImageList
                item.Dispose()
            Next
            PeopleImageList.Clear()
            PeopleImageList = Nothing
        End If
        MatchingListName = Nothing
        Thumbnailkey = Nothing
        Gender = Nothing
        Age = Nothing
        HairStyle = Nothing
        HairColor = Nothing
        ExcludeHairColorSelect = Nothing
        Uppergarment = Nothing
        UpperColor = Nothing
        ExcludeUpperColorSelect = Nothing
        Lowergarment = Nothing
        LowerColor = Nothing
        ExcludeLowerColorSelect = Nothing
        Belongings = Nothing
        Sunglasses = Nothing
        Facemask = Nothing
        Beard = Nothing
        Daynight = Nothing
        ' Base cleanup comes last. As in the face item, this override repeats its own part on each
        ' call, while the base part runs once.
        MyBase.Dispose(disposing)
    End Sub


End Class
''' <summary>
''' Plain record for one people image: two keys plus a box given by X, Y, width and height. All of
''' them are held as strings, so numeric use must parse them and handle Nothing or malformed text.
''' It raises no change notifications.
''' </summary>
<Serializable>
Public Class PeopleImageIDAlarm
    Implements IDisposable

    Public Sub New()
    End Sub

    Private _ImageID As String
    Public Property ImageID As String
        Get
            Return _ImageID
        End Get
        Set(value As String)
            _ImageID = value
        End Set
    End Property
    Private _ThumbnailKey As String
    Public Property ThumbnailKey As String
        Get
            Return _ThumbnailKey
        End Get
        Set(value As String)
            _ThumbnailKey = value
        End Set
    End Property
    Private _PeopleCoordinateX As String
    Public Property PeopleCoordinateX As String
        Get
            Return _PeopleCoordinateX
        End Get
        Set(value As String)
            _PeopleCoordinateX = value
        End Set
    End Property
    Private _PeopleCoordinateY As String
    Public Property PeopleCoordinateY As String
        Get
            Return _PeopleCoordinateY
        End Get
        Set(value As String)
            _PeopleCoordinateY = value
        End Set
    End Property
    Private _PeopleWidth As String
    Public Property PeopleWidth As String
        Get
            Return _PeopleWidth
        End Get
        Set(value As String)
            _PeopleWidth = value
        End Set
    End Property
    Private _PeopleHeight As String
    Public Property PeopleHeight As String
        Get
            Return _PeopleHeight
        End Get
        Set(value As String)
            _PeopleHeight = value
        End Set
    End Property
    Private _DisposedValue As Boolean ' To detect redundant Call  

    ' IDisposable  
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Same one-time guard as AlarmEventItem. The first call sets the flag; if that call passed
        ' False, nothing is cleared and later calls are still ignored.
        If Not Me._DisposedValue Then
            If disposing Then
                PeopleCoordinateX = Nothing
                PeopleCoordinateY = Nothing
                PeopleWidth = Nothing
                PeopleHeight = Nothing
                ImageID = Nothing
                ThumbnailKey = Nothing
            End If

            Me._DisposedValue = True
        End If
    End Sub

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.  
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.  
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
