' Describes one vehicle watchlist entry: its name and edit state, an attribute collection,
' matching-list and expiry settings, vehicle filter text, cameras and images. Four setters call
' OnPropertyChanged, so bound views refresh only for those properties, and the rest are plain
' storage. The constructor gives each new instance empty camera and image lists. Disposal empties
' those lists and sets most values to Nothing. Notifying setters raise PropertyChanged as they are
' cleared.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

<Serializable()>
Public Class VehicleWatchlistItem
    Implements IDisposable
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' On an event, NonSerialized applies to its hidden delegate field. Subscribed handlers are
    ''' therefore left out when the item is serialized.
    ''' </summary>
    <NonSerialized()>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' This is Public, so outside code can raise a change notice for any property name. It does not
    ''' compare old and new values. With no subscribers, RaiseEvent does nothing.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _VehicleWatchlistName As String
    Public Property VehicleWatchlistName As String
        Get
            Return _VehicleWatchlistName
        End Get
        Set(ByVal value As String)
            ' The field is assigned before the event is raised, so handlers that read the property
            ' see the new value. Assigning the same value raises the event again.
            _VehicleWatchlistName = value
            OnPropertyChanged("VehicleWatchlistName")
        End Set
    End Property

    Private _IsEdited As Boolean = False
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Set(ByVal value As Boolean)
            _IsEdited = value
            OnPropertyChanged("IsEdited")
        End Set
    End Property

    Private _ModifiedTextType As String
    Public Property ModifiedTextType As String
        Get
            Return _ModifiedTextType
        End Get
        Set(ByVal value As String)
            _ModifiedTextType = value
            OnPropertyChanged("ModifiedTextType")
        End Set
    End Property

    ''' <summary>
    ''' Replacing the whole collection raises PropertyChanged. Adding or removing items only raises
    ''' the collection's own CollectionChanged event. The constructor does not create this
    ''' collection, so it stays Nothing until assigned.
    ''' </summary>
    Private _VehicleAttributes As ObservableCollection(Of AttributeItem)
    Public Property VehicleAttributes As ObservableCollection(Of AttributeItem)
        Get
            Return _VehicleAttributes
        End Get
        Set(ByVal value As ObservableCollection(Of AttributeItem))
            _VehicleAttributes = value
            OnPropertyChanged("VehicleAttributes")
        End Set
    End Property

    ''' <summary>
    ''' This flag and the ones below raise no notification. A bound view will not see their changes
    ''' unless OnPropertyChanged is called with the name.
    ''' </summary>
    Private _IsExpiredDateItem As Boolean
    Public Property IsExpiredDateItem As Boolean
        Get
            Return _IsExpiredDateItem
        End Get
        Set(ByVal value As Boolean)
            _IsExpiredDateItem = value
        End Set
    End Property

    Private _IsDisableMatchingItem As Boolean
    Public Property IsDisableMatchingItem As Boolean
        Get
            Return _IsDisableMatchingItem
        End Get
        Set(ByVal value As Boolean)
            _IsDisableMatchingItem = value
        End Set
    End Property

    Private _IsDeleteRegistrationItem As Boolean
    Public Property IsDeleteRegistrationItem As Boolean
        Get
            Return _IsDeleteRegistrationItem
        End Get
        Set(ByVal value As Boolean)
            _IsDeleteRegistrationItem = value
        End Set
    End Property

    Private _Base64ItemVehicleWatchlist As String
    Public Property Base64ItemVehicleWatchlist As String
        Get
            Return _Base64ItemVehicleWatchlist
        End Get
        Set(ByVal value As String)
            _Base64ItemVehicleWatchlist = value
        End Set
    End Property

    ''' <summary>
    ''' This starts as an empty list from the constructor and is not a notifying collection.
    ''' </summary>
    Private _Cameras As List(Of CameraSectionItem)
    Public Property Cameras As List(Of CameraSectionItem)
        Get
            Return _Cameras
        End Get
        Set(ByVal value As List(Of CameraSectionItem))
            _Cameras = value
        End Set
    End Property

    Private _MatchingListId As String
    Public Property MatchingListId As String
        Get
            Return _MatchingListId
        End Get
        Set(ByVal value As String)
            _MatchingListId = value
        End Set
    End Property

    Private _MatchingListName As String
    Public Property MatchingListName As String
        Get
            Return _MatchingListName
        End Get
        Set(ByVal value As String)
            _MatchingListName = value
        End Set
    End Property

    ''' <summary>
    ''' The expiry is held as a string with no date parsing or format check.
    ''' </summary>
    Private _ExpireDate As String
    Public Property ExpireDate As String
        Get
            Return _ExpireDate
        End Get
        Set(ByVal value As String)
            _ExpireDate = value
        End Set
    End Property

    Private _DeleteType As String
    Public Property DeleteType As String
        Get
            Return _DeleteType
        End Get
        Set(ByVal value As String)
            _DeleteType = value
        End Set
    End Property

    Private _MatchingStatus As String
    Public Property MatchingStatus As String
        Get
            Return _MatchingStatus
        End Get
        Set(ByVal value As String)
            _MatchingStatus = value
        End Set
    End Property

    Private _ThumbnailKey As String
    Public Property ThumbnailKey As String
        Get
            Return _ThumbnailKey
        End Get
        Set(ByVal value As String)
            _ThumbnailKey = value
        End Set
    End Property

    Private _VehicleType As String
    Public Property VehicleType As String
        Get
            Return _VehicleType
        End Get
        Set(ByVal value As String)
            _VehicleType = value
        End Set
    End Property

    Private _VehicleColor As String
    Public Property VehicleColor As String
        Get
            Return _VehicleColor
        End Get
        Set(ByVal value As String)
            _VehicleColor = value
        End Set
    End Property

    Private _ExcludeVehicleColorSelect As String
    Public Property ExcludeVehicleColorSelect As String
        Get
            Return _ExcludeVehicleColorSelect
        End Get
        Set(ByVal value As String)
            _ExcludeVehicleColorSelect = value
        End Set
    End Property

    Private _Beard As String
    Public Property Beard As String
        Get
            Return _Beard
        End Get
        Set(ByVal value As String)
            _Beard = value
        End Set
    End Property

    Private _DayNight As String
    Public Property DayNight As String
        Get
            Return _DayNight
        End Get
        Set(ByVal value As String)
            _DayNight = value
        End Set
    End Property

    ''' <summary>
    ''' Similarity is text too, and nothing here limits its range.
    ''' </summary>
    Private _Similarity As String
    Public Property Similarity As String
        Get
            Return _Similarity
        End Get
        Set(ByVal value As String)
            _Similarity = value
        End Set
    End Property

    Private _Remarks As String
    Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property

    Private _VehicleImageList As List(Of VehicleImageItem)
    Public Property VehicleImageList As List(Of VehicleImageItem)
        Get
            Return _VehicleImageList
        End Get
        Set(ByVal value As List(Of VehicleImageItem))
            _VehicleImageList = value
        End Set
    End Property

    ''' <summary>
    ''' Backing fields start as Nothing, so both checks pass on every construction. Each new item
    ''' therefore begins with two empty lists.
    ''' </summary>
    Sub New()
        If Cameras Is Nothing Then
            Cameras = New List(Of CameraSectionItem)
        End If

        If VehicleImageList Is Nothing Then
            VehicleImageList = New List(Of VehicleImageItem)
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' This flag is an ordinary field, so it is serialized along with the data.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Once the flag is True, every later call returns without touching any state.
        If Not Me._DisposedValue Then
            If disposing Then
                ' These setters raise PropertyChanged, so subscribers are notified of the Nothing
                ' values while disposal runs.
                Me.VehicleWatchlistName = Nothing
                Me.ModifiedTextType = Nothing
                Me.Base64ItemVehicleWatchlist = Nothing

                ' Clear empties the list object itself, so any other holder of the same list
                ' reference sees it empty as well. Setting the property to Nothing then detaches
                ' it from this item.
                If Me.Cameras IsNot Nothing Then
                    Me.Cameras.Clear()
                    Me.Cameras = Nothing
                End If

                ' The following properties do not notify, so they are cleared without raising
                ' events.
                Me.MatchingListId = Nothing
                Me.MatchingListName = Nothing
                Me.ExpireDate = Nothing
                Me.DeleteType = Nothing
                Me.MatchingStatus = Nothing
                Me.ThumbnailKey = Nothing
                Me.VehicleType = Nothing
                Me.VehicleColor = Nothing
                Me.ExcludeVehicleColorSelect = Nothing
                Me.DayNight = Nothing
                Me.Similarity = Nothing
                Me.Remarks = Nothing

                ' Clearing removes the image entries from the shared list object before the
                ' reference is dropped.
                If Me.VehicleImageList IsNot Nothing Then
                    Me.VehicleImageList.Clear()
                    Me.VehicleImageList = Nothing
                End If
            End If
        End If
        ' The flag is set outside the outer If, so it is assigned on every call. After a call with
        ' disposing False, a later call with True clears nothing.
        Me._DisposedValue = True
    End Sub

    ''' <summary>
    ''' Runs the full clearing path. SuppressFinalize then tells the garbage collector not to
    ''' finalize this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
