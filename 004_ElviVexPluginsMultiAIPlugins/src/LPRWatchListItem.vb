' Holds one license-plate watch-list entry for display and editing: its matching list identity and
' name, expiry, delete and matching settings, vehicle attributes, and the cameras subscribed to
' it. Only four setters (list name, plate trigger, modified text type, visibility) raise
' PropertyChanged through OnPropertyChanged. A bound view therefore refreshes on its own only for
' those four, and changes to the others must be read again. The event is excluded from
' serialization so handlers attached to it are not serialized with the item, and Dispose clears
' the stored values once before marking the item disposed.
Imports System.ComponentModel

''' <summary>
''' LPR和LPR 4.0视牛的SDK都不一样，所以界面要分别处理
''' </summary>
<Serializable>
Public Class LPRWatchListItem
    Implements IDisposable
    Implements INotifyPropertyChanged

    ' Event for property change notifications
    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Method to raise the PropertyChanged event
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        ' Raising an event with no subscribers does nothing in Visual Basic, so no null check is
        ' needed; the name passed must match the property name exactly, or listeners watching that
        ' property will not refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' 订阅的相机ID
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Cameras As List(Of CameraSectionItem)

    Private _MatchingListID As String
    Public Property MatchingListID() As String
        Get
            Return _MatchingListID
        End Get
        Set(ByVal value As String)
            _MatchingListID = value
        End Set
    End Property

    Private _MatchingListName As String
    Public Property MatchingListName() As String
        Get
            Return _MatchingListName
        End Get
        Set(ByVal value As String)
            ' The value is copied first so Nothing and empty strings are stored unchanged; only a
            ' non-empty value loses its leading whitespace, e.g. "  Plates A " is stored as
            ' "Plates A " with the trailing space kept.
            Dim _value As String = value
            If Not String.IsNullOrEmpty(value) Then
                _value = $"{value.TrimStart()}"
            End If
            _MatchingListName = _value
            ' Notification is raised on every set, even when the stored value is the same as
            ' before.
            OnPropertyChanged("MatchingListName")
        End Set
    End Property


    Private _ExpireDate As String
    Public Property ExpireDate() As String
        Get
            Return _ExpireDate
        End Get
        Set(ByVal value As String)
            _ExpireDate = value
        End Set
    End Property

    Private _DeleteType As String
    Public Property DeleteType() As String
        Get
            Return _DeleteType
        End Get
        Set(ByVal value As String)
            _DeleteType = value
        End Set
    End Property

    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property


    Private _MatchingStatus As String
    Public Property MatchingStatus() As String
        Get
            Return _MatchingStatus
        End Get
        Set(ByVal value As String)
            _MatchingStatus = value
        End Set
    End Property

    Private _MatchingType As String
    Public Property MatchingType() As String
        Get
            Return _MatchingType
        End Get
        Set(ByVal value As String)
            _MatchingType = value
        End Set
    End Property

    Private _GroupName As String
    ''' <summary>
    ''' 迅颖SDK组名
    ''' </summary>
    ''' <remarks></remarks>
    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal value As String)
            _GroupName = value
        End Set
    End Property


    ''' <summary>
    ''' A newly constructed item starts with True; the setter notifies listeners so a bound toggle
    ''' follows changes made in code.
    ''' </summary>
    Private _TriggerLicensePlate As Boolean = True
    ''' <summary>
    ''' 是否启用车牌主关闭灯逻辑 默认是True
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TriggerLicensePlate() As Boolean
        Get
            Return _TriggerLicensePlate
        End Get
        Set(ByVal value As Boolean)
            _TriggerLicensePlate = value
            OnPropertyChanged("TriggerLicensePlate")
        End Set
    End Property

    Public Property CountryCode As String
    ''' <summary>
    ''' 发牌机构
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IssuingEntity As String
    Public Property VehicleType As String
    Public Property VehicleColor As String
    Public Property VehicleBrand As String
    Public Property VehicleModel As String
    ''' <summary>
    ''' An Integer, so it reads 0 until set, and the Nothing assigned in Dispose also leaves it at
    ''' 0.
    ''' </summary>
    Public Property VehicleSpeed As Integer
    Public Property Direction As String

    ''' <summary>
    ''' 是否已经编辑，如果发生确保，编辑时不创建新的Mapping
    ''' </summary>
    Public IsEdited As Boolean = False
    Public Property ModifiedTextType As String
        Get
            Return _ModifiedTextType
        End Get
        Set(value As String)
            _ModifiedTextType = value
            OnPropertyChanged("ModifiedTextType")
        End Set
    End Property

    ''' <summary>
    ''' 是 否行人外观检索；0：不支持（默认）；1：支持
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsDetectVehicleAppearance() As Boolean = True
    Public Property IsExpiredDateItem As Boolean
    Public Property IsDeleteRegistrationItem As Boolean
    Public Property IsDisableMatchingItem As Boolean
    Public Property IsEnableNotification As Boolean

    ''' <summary>
    ''' Starts True so a new item is shown; the setter notifies so a bound list can hide or show the
    ''' row.
    ''' </summary>
    Private _IsVisibled As Boolean = True
    Public Property IsVisibled As Boolean
        Get
            Return _IsVisibled
        End Get
        Set(value As Boolean)
            _IsVisibled = value
            OnPropertyChanged("IsVisibled")
        End Set
    End Property

    Private _ModifiedTextType As String

    Public Property ExcludeVehicleColorSelect As String
        Get
            Return _ExcludeVehicleColorSelect
        End Get
        Set(value As String)
            _ExcludeVehicleColorSelect = value
        End Set
    End Property
    Private _ExcludeVehicleColorSelect As String

    Public Property MultiAIServerName As String
        Get
            Return _MultiAIServerName
        End Get
        Set(value As String)
            _MultiAIServerName = value
        End Set
    End Property

    Private _MultiAIServerName As String

    ''' <summary>
    ''' Cameras starts as an empty list so callers can add subscriptions without a null check; after
    ''' Dispose it is Nothing.
    ''' </summary>
    Public Sub New()
        Cameras = New List(Of CameraSectionItem)()
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' 侦测多余的呼叫
    ''' <summary>
    ''' 弃置
    ''' </summary>
    ''' <param name="disposing">是否为托管</param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call clears anything; later calls find the flag already set and skip the
        ' clearing.
        If Not Me._DisposedValue Then
            If disposing Then
                ' 释放状态 (托管物件)。
                Me.MatchingListName = Nothing
                ' Clearing goes through the property setters, so MatchingListName,
                ' ModifiedTextType and TriggerLicensePlate raise PropertyChanged during disposal
                ' and any handler still attached sees those changes.
                Me.ModifiedTextType = Nothing
                Me.ExpireDate = Nothing
                ' Assigning Nothing to a Boolean stores False, so after disposal the plate trigger
                ' reads False rather than its True default.
                Me.TriggerLicensePlate = Nothing
                Me.MatchingListID = Nothing
                Me.Remarks = Nothing
                Me.VehicleType = Nothing
                Me.VehicleModel = Nothing
                Me.VehicleSpeed = Nothing
                Me.CountryCode = Nothing
                Me.VehicleColor = Nothing
                Me.Direction = Nothing
                Me.IssuingEntity = Nothing
                Me.GroupName = Nothing
                Me.DeleteType = Nothing
                Me.Cameras = Nothing
            End If
        End If
        ' The flag is set outside the disposing check, so a call with disposing False also marks
        ' the item disposed without clearing any values.
        Me._DisposedValue = True
    End Sub

    ' Visual Basic 加入这个密码常式来正确地实作弃置的模式。
    ''' <summary>
    ''' Dispose
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿变更这个密码。 请将清除密码放入上方的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
