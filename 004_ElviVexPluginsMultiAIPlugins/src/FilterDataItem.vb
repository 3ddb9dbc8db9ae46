Imports System.ComponentModel

''' <summary>
''' Filter entry bound to the search screen. Only Selected, DisplayText, ExcludeColorItem and
''' IncludeSimilarColor raise PropertyChanged, so a change to any other property after binding
''' does not refresh the screen.
''' </summary>
Public Class FilterDataItem
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed in must match the property name exactly, or a binding listening for that
    ''' property is not updated.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Selected As Boolean
    Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            ' The event is raised even when the new value equals the old one.
            _Selected = value
            OnPropertyChanged("Selected")
        End Set
    End Property

    Private _DisplayText As String
    Property DisplayText() As String
        Get
            Return _DisplayText
        End Get
        Set(ByVal value As String)
            _DisplayText = value
            OnPropertyChanged("DisplayText")
        End Set
    End Property

    Private _ExcludeColorItem As Boolean
    Property ExcludeColorItem() As Boolean
        Get
            Return _ExcludeColorItem
        End Get
        Set(ByVal value As Boolean)
            _ExcludeColorItem = value
            OnPropertyChanged("ExcludeColorItem")
        End Set
    End Property

    Private _MatchingListId As String
    Property MatchingListId() As String
        Get
            Return _MatchingListId
        End Get
        Set(ByVal value As String)
            _MatchingListId = value
        End Set
    End Property

    Private _EventItemValue As String
    Property EventItemValue() As String
        Get
            Return _EventItemValue
        End Get
        Set(ByVal value As String)
            _EventItemValue = value
        End Set
    End Property

    Private _ValueText As String
    Property ValueText() As String
        Get
            Return _ValueText
        End Get
        Set(ByVal value As String)
            _ValueText = value
        End Set
    End Property

    Private _IsDirectionItem As Boolean
    Property IsDirectionItem() As Boolean
        Get
            Return _IsDirectionItem
        End Get
        Set(ByVal value As Boolean)
            _IsDirectionItem = value
        End Set
    End Property

    Private _Category As Constants.FeatureCategory
    Property Category() As Constants.FeatureCategory
        Get
            Return _Category
        End Get
        Set(ByVal value As Constants.FeatureCategory)
            _Category = value
        End Set
    End Property

    Private _IsColorItem As Boolean
    Property IsColorItem() As Boolean
        Get
            Return _IsColorItem
        End Get
        Set(ByVal value As Boolean)
            _IsColorItem = value
        End Set
    End Property

    Private _IncludeSimilarColor As Boolean
    Property IncludeSimilarColor() As Boolean
        Get
            Return _IncludeSimilarColor
        End Get
        Set(ByVal value As Boolean)
            _IncludeSimilarColor = value
            OnPropertyChanged("IncludeSimilarColor")
        End Set
    End Property

    ''' <summary>
    ''' An LPR event filter entry: one plate (PlateId, with ValueText the plate text) or a named
    ''' group/owner entry (PlateList and PlateIDList, index-aligned, with ValueText empty).
    ''' </summary>
    Property PlateId As Integer
    Property PlateList As New List(Of String)
    Property PlateIDList As New List(Of Integer)

    ''' <summary>
    ''' A VCA event filter entry: the camera model and VCA name its DisplayText joins.
    ''' </summary>
    Property CameraModel As String
    Property EventItemName As String

#Region "IDisposable Support"
    ''' <summary>
    ''' Set once the first Dispose call has run. Later calls do nothing.
    ''' </summary>
    Dim _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' These go through the property setters, so disposing raises PropertyChanged
                ' for DisplayText while any binding is still attached.
                DisplayText = Nothing
                MatchingListId = Nothing
                EventItemValue = Nothing
            End If
            ' Marked as disposed even when disposing is False, so managed fields are then
            ' never cleared.
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The class declares no finalizer, so this only matters for a subclass that adds one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
