' Extends the base alarm event with license-plate recognition data: tooltip rows, cameras,
' watchlist matching details, vehicle attributes and a vehicle thumbnail. Only ItemContentTooltips
' and IsShowTooltip raise OnPropertyChanged. Every other property is a plain field, so a view
' bound to it does not refresh after a later set. The tooltip collection is created in the
' constructor. Dispose tears that collection down first, disposing each DetailLPRMatchingItem,
' then clears the remaining references and hands off to the base class.
Imports System.Collections.ObjectModel

Public Class LPRAlarmEventItem
    Inherits AlarmEventItem
    ''' <summary>
    ''' As an ObservableCollection it reports adds and removals to bound views, while the setter
    ''' reports only replacement of the whole collection.
    ''' </summary>
    Private _ItemContentTooltips As ObservableCollection(Of DetailLPRMatchingItem)
    Public Property ItemContentTooltips() As ObservableCollection(Of DetailLPRMatchingItem)
        Set(ByVal value As ObservableCollection(Of DetailLPRMatchingItem))
            _ItemContentTooltips = value
            OnPropertyChanged("ItemContentTooltips")
        End Set
        Get
            Return _ItemContentTooltips
        End Get
    End Property

    Private _IsShowTooltip As Boolean
    Public Property IsShowTooltip() As Boolean
        Set(ByVal value As Boolean)
            _IsShowTooltip = value
            OnPropertyChanged("IsShowTooltip")
        End Set
        Get
            Return _IsShowTooltip
        End Get
    End Property

    ''' <summary>
    ''' Like the properties below it, this sets the field without raising OnPropertyChanged.
    ''' </summary>
    Private _Cameras As List(Of CameraSectionItem)
    Public Property Cameras() As List(Of CameraSectionItem)
        Set(ByVal value As List(Of CameraSectionItem))
            _Cameras = value
        End Set
        Get
            Return _Cameras
        End Get
    End Property
    Private _MatchingListName As String
    Public Property MatchingListName() As String
        Set(ByVal value As String)
            _MatchingListName = value
        End Set
        Get
            Return _MatchingListName
        End Get
    End Property

    Private _Thumbnailkey As String
    Public Property Thumbnailkey() As String
        Set(ByVal value As String)
            _Thumbnailkey = value
        End Set
        Get
            Return _Thumbnailkey
        End Get
    End Property
    Private _Diretion As String
    Public Property Diretion() As String
        Set(ByVal value As String)
            _Diretion = value
        End Set
        Get
            Return _Diretion
        End Get
    End Property

    Private _Other As String
    Public Property Other() As String
        Set(ByVal value As String)
            _Other = value
        End Set
        Get
            Return _Other
        End Get
    End Property

    Private _VehicleImage As LPRDetectThumbnail
    Public Property VehicleImage() As LPRDetectThumbnail
        Set(ByVal value As LPRDetectThumbnail)
            _VehicleImage = value
        End Set
        Get
            Return _VehicleImage
        End Get
    End Property

    ''' <summary>
    ''' matching_type of the watchlist: "platelist" or "mmclist"
    ''' </summary>
    Private _MatchingType As String
    Public Property MatchingType() As String
        Set(ByVal value As String)
            _MatchingType = value
        End Set
        Get
            Return _MatchingType
        End Get
    End Property
    ''' <summary>
    ''' Plate groups the watchlist matches
    ''' </summary>
    Private _TargetGroups As List(Of String)
    Public Property TargetGroups() As List(Of String)
        Set(ByVal value As List(Of String))
            _TargetGroups = value
        End Set
        Get
            Return _TargetGroups
        End Get
    End Property
    ''' <summary>
    ''' "registered-plate" or "unregistered-plate"
    ''' </summary>
    Private _MatchingRule As String
    Public Property MatchingRule() As String
        Set(ByVal value As String)
            _MatchingRule = value
        End Set
        Get
            Return _MatchingRule
        End Get
    End Property
    Private _CountryCode As String
    Public Property CountryCode() As String
        Set(ByVal value As String)
            _CountryCode = value
        End Set
        Get
            Return _CountryCode
        End Get
    End Property
    ''' <summary>
    ''' The watchlist's issuing_entity
    ''' </summary>
    Private _StateCode As String
    Public Property StateCode() As String
        Set(ByVal value As String)
            _StateCode = value
        End Set
        Get
            Return _StateCode
        End Get
    End Property
    ''' <summary>
    ''' Speed in m/s, as the server sends it
    ''' </summary>
    Private _Speed As Double
    Public Property Speed() As Double
        Set(ByVal value As Double)
            _Speed = value
        End Set
        Get
            Return _Speed
        End Get
    End Property
    Private _VehicleType As String
    Public Property VehicleType() As String
        Set(ByVal value As String)
            _VehicleType = value
        End Set
        Get
            Return _VehicleType
        End Get
    End Property
    Private _VehicleColor As String
    Public Property VehicleColor() As String
        Set(ByVal value As String)
            _VehicleColor = value
        End Set
        Get
            Return _VehicleColor
        End Get
    End Property
    Private _VehicleBrand As String
    Public Property VehicleBrand() As String
        Set(ByVal value As String)
            _VehicleBrand = value
        End Set
        Get
            Return _VehicleBrand
        End Get
    End Property
    Private _VehicleModel As String
    Public Property VehicleModel() As String
        Set(ByVal value As String)
            _VehicleModel = value
        End Set
        Get
            Return _VehicleModel
        End Get
    End Property
    Private _DayNight As String
    Public Property DayNight() As String
        Set(ByVal value As String)
            _DayNight = value
        End Set
        Get
            Return _DayNight
        End Get
    End Property
    ''' <summary>
    ''' Guarantees a non-null, empty tooltip collection at construction, so callers can add rows
    ''' without creating it first.
    ''' </summary>
    Public Sub New()
        If _ItemContentTooltips Is Nothing Then
            _ItemContentTooltips = New ObservableCollection(Of DetailLPRMatchingItem)
        End If
    End Sub

    ''' <summary>
    ''' Runs its cleanup regardless of the disposing flag and has no guard of its own. A second call
    ''' skips the tooltip and camera blocks because those references are already Nothing, and then
    ''' still reaches MyBase.Dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Me.ItemContentTooltips IsNot Nothing Then
            ' Each row clears its own Title, Content, ColorContent and Attributes before the
            ' collection is emptied. The loop only disposes rows and does not change the
            ' collection, so the enumeration stays valid.
            For Each item As DetailLPRMatchingItem In Me.ItemContentTooltips
                item.Dispose()
            Next

            ' Clear raises a Reset CollectionChanged notice to anything still observing the
            ' collection.
            Me.ItemContentTooltips.Clear()
            ' Assigning through the setter raises a change notice for ItemContentTooltips, so
            ' bindings see the collection removed.
            Me.ItemContentTooltips = Nothing
        End If

        If Me.Cameras IsNot Nothing Then
            Me.Cameras.Clear()
            Me.Cameras = Nothing
        End If

        If Me.VehicleImage IsNot Nothing Then
            Me.VehicleImage = Nothing
        End If

        ' MatchingType, TargetGroups, MatchingRule, CountryCode, StateCode, Speed, VehicleBrand
        ' and VehicleModel are not reset here and keep their values after Dispose.
        Me.MatchingListName = Nothing

        Me.Thumbnailkey = Nothing
        Me.VehicleType = Nothing
        Me.VehicleColor = Nothing
        Me.Diretion = Nothing
        Me.Other = Nothing

        Me.DayNight = Nothing

        ' Base cleanup runs last, after this class has released its own references.
        MyBase.Dispose(disposing)
    End Sub
End Class
