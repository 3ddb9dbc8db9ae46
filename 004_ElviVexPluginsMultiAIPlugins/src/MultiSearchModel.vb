' Data models for a people-watchlist search screen and for a video playback panel.
' PeopleWatchlistItem holds one watchlist entry: a few change-notifying properties for data
' binding, many plain string filter attributes, and lists of cameras and PeopleImageIdItem records
' that carry body and upper-body box coordinates plus a Base64 thumbnail. Both item classes are
' marked serializable and disposable, and disposing empties their lists and sets their fields to
' Nothing. PlaybackModel is a separate binding source that raises a change notification from every
' property setter.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

#Region "Search item class"
<Serializable()>
Public Class PeopleWatchlistItem
    Implements IDisposable
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' In VB, NonSerialized on an event applies to its hidden delegate field, so subscribers such
    ''' as UI bindings are not serialized along with the item.
    ''' </summary>
    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public so outside code can raise a notification for the auto-properties below, which never
    ''' raise one themselves.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _PeopleWatchlistName As String
    Public Property PeopleWatchlistName As String
        Get
            Return _PeopleWatchlistName
        End Get
        Set(ByVal value As String)
            _PeopleWatchlistName = value
            ' Only this property, IsEdited, ModifiedTextType and PeopleAttributes notify on
            ' change. A bound view will not refresh when any auto-property further down changes
            ' unless OnPropertyChanged is called for it.
            OnPropertyChanged("PeopleWatchlistName")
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
    ''' The constructor does not create this collection, so it stays Nothing until assigned. The
    ''' notification fires only when the whole collection is replaced; adding or removing items is
    ''' reported by the collection's own CollectionChanged event.
    ''' </summary>
    Private _PeopleAttributes As ObservableCollection(Of AttributeItem)
    Public Property PeopleAttributes() As ObservableCollection(Of AttributeItem)
        Get
            Return _PeopleAttributes
        End Get
        Set(ByVal value As ObservableCollection(Of AttributeItem))
            _PeopleAttributes = value
            OnPropertyChanged("PeopleAttributes")
        End Set
    End Property

    Public Property IsExpiredDateItem As Boolean
    Public Property IsDisableMatchingItem As Boolean
    Public Property IsDeleteRegistrationItem As Boolean
    Public Property Base64ItemPeoplewatchlist As String
    Public Property Cameras As List(Of CameraSectionItem)
    Public Property MatchingListId As String
    Public Property MatchingListName As String
    Public Property ExpireDate As String
    Public Property DeleteType As String
    Public Property MatchingStatus As String
    Public Property Gender As String
    Public Property Age As String
    Public Property HairStyle As String
    Public Property HairColor As String
    Public Property ExcludeHairColorSelect As String
    Public Property UpperGarment As String
    Public Property UpperColor As String
    Public Property ExcludeUpperColorSelect As String
    Public Property LowerGarment As String
    Public Property LowerColor As String
    Public Property ExcludeLowerColorSelect As String
    Public Property Sunglasses As String
    Public Property FaceMask As String
    Public Property Beard As String
    Public Property DayNight As String
    Public Property Similarity As String
    Public Property Remarks As String
    Public Property ImageIDList As List(Of PeopleImageIdItem)

    ''' <summary>
    ''' Both lists start as Nothing because the auto-properties have no initializers, so these
    ''' checks always create them. Callers can then Add without a null check. PeopleAttributes is
    ''' not created here.
    ''' </summary>
    Public Sub New()
        If IsNothing(Cameras) Then
            Cameras = New List(Of CameraSectionItem)
        End If
        If IsNothing(ImageIDList) Then
            ImageIDList = New List(Of PeopleImageIdItem)
        End If
    End Sub

#Region "Dispose"
    Private _DisposedValue As Boolean

    ''' <summary>
    ''' The name and ModifiedTextType setters raise PropertyChanged while being cleared, so
    ''' listeners still attached see those values become Nothing during disposal.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me.PeopleWatchlistName = Nothing
                Me.ModifiedTextType = Nothing
                Me.Base64ItemPeoplewatchlist = Nothing
                If Not IsNothing(Me.Cameras) Then
                    ' Clear runs before the reference is dropped, so any other holder of the same
                    ' list instance also sees it emptied. Clear does not dispose the contained
                    ' items.
                    Me.Cameras.Clear()
                    Me.Cameras = Nothing
                End If
                Me.MatchingListId = Nothing
                Me.MatchingListName = Nothing
                Me.ExpireDate = Nothing
                Me.DeleteType = Nothing
                Me.MatchingStatus = Nothing
                Me.Gender = Nothing
                Me.Age = Nothing
                Me.HairStyle = Nothing
                Me.HairColor = Nothing
                Me.ExcludeHairColorSelect = Nothing
                Me.UpperGarment = Nothing
                Me.UpperColor = Nothing
                Me.ExcludeUpperColorSelect = Nothing
                Me.LowerGarment = Nothing
                Me.LowerColor = Nothing
                Me.ExcludeLowerColorSelect = Nothing
                Me.Sunglasses = Nothing
                Me.FaceMask = Nothing
                Me.Beard = Nothing
                Me.DayNight = Nothing
                Me.Similarity = Nothing
                Me.Remarks = Nothing
                If Not IsNothing(Me.ImageIDList) Then
                    Me.ImageIDList.Clear()
                    Me.ImageIDList = Nothing
                End If
            End If
        End If
        ' Because the flag is set outside the check, a second call finds it True and skips all
        ' cleanup.
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        ' No finalizer is declared here. The call only matters for a derived class that adds one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

<Serializable()>
Public Class PeopleImageIdItem
    Implements IDisposable

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Coordinates and sizes are kept as strings. Nothing in this class parses or range-checks
    ''' them.
    ''' </summary>
    Property ImageID As String
    Property ThumbnailKey As String
    Property PeopleCoordinateX As String
    Property PeopleCoordinateY As String
    Property PeopleWidth As String
    Property PeopleHeight As String
    Property UpperBodyCoordinateX As String
    Property UpperBodyCoordinateY As String
    Property UpperBodyWidth As String
    Property UpperBodyHeight As String
    Property Base64ThumbnailResponse As String

#Region "Dispose "
    Private _DisposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me.PeopleCoordinateX = Nothing
                Me.PeopleCoordinateY = Nothing
                Me.PeopleWidth = Nothing
                Me.PeopleHeight = Nothing
                Me.ImageID = Nothing
                Me.ThumbnailKey = Nothing
                Me.UpperBodyCoordinateX = Nothing
                Me.UpperBodyCoordinateY = Nothing
                Me.UpperBodyWidth = Nothing
                Me.UpperBodyHeight = Nothing
                Me.Base64ThumbnailResponse = Nothing
            End If
            ' The flag is set only on the first call, so repeated Dispose calls do nothing after
            ' that.
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

Public Class PlaybackModel
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' The event is Private, so code that holds a PlaybackModel reference cannot subscribe to it
    ''' directly. Bindings still reach it through the INotifyPropertyChanged interface.
    ''' </summary>
    Private Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyname As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyname))
    End Sub

    Private _playStatus As Boolean
    Public Property PlayingStatus As Boolean
        Get
            Return _playStatus
        End Get
        Set(ByVal value As Boolean)
            _playStatus = value
            OnPropertyChanged("PlayingStatus")
        End Set
    End Property

    ''' <summary>
    ''' The speed is free text that starts at "1x". The setter accepts any string without checking
    ''' it.
    ''' </summary>
    Private _playSpeed As String = "1x"
    Public Property PlaybackSpeed As String
        Get
            Return _playSpeed
        End Get
        Set(ByVal value As String)
            _playSpeed = value
            OnPropertyChanged("PlaybackSpeed")
        End Set
    End Property

    Private _PlayTitle As String
    Public Property PlayTitle As String
        Get
            Return _PlayTitle
        End Get
        Set(ByVal value As String)
            _PlayTitle = value
            OnPropertyChanged("PlayTitle")
        End Set
    End Property

    ''' <summary>
    ''' Maximize starts visible and Restore starts hidden. The setters do not keep the two flags
    ''' opposite, so a caller that changes one must also set the other.
    ''' </summary>
    Private _IsVisbleMaximize As Boolean = True
    Public Property IsVisbleMaximize As Boolean
        Get
            Return _IsVisbleMaximize
        End Get
        Set(ByVal value As Boolean)
            _IsVisbleMaximize = value
            OnPropertyChanged("IsVisbleMaximize")
        End Set
    End Property

    Private _IsVisbleRestore As Boolean = False
    Public Property IsVisbleRestore As Boolean
        Get
            Return _IsVisbleRestore
        End Get
        Set(ByVal value As Boolean)
            _IsVisbleRestore = value
            OnPropertyChanged("IsVisbleRestore")
        End Set
    End Property

    ''' <summary>
    ''' A notification fires only when the recorder reference is replaced. Changes inside the
    ''' RecoderInfo instance raise nothing from here.
    ''' </summary>
    Private _Recorder As RecoderInfo
    Public Property Recorder As RecoderInfo
        Get
            Return _Recorder
        End Get
        Set(ByVal value As RecoderInfo)
            _Recorder = value
            OnPropertyChanged("Recorder")
        End Set
    End Property
End Class

#End Region
