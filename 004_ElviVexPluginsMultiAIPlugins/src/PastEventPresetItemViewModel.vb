' Backs one preset entry in a list of past-event presets as a bindable view model. It carries a
' display name, summary strings for each category, and five observable collections of
' PastSettingPresetItem entries (face, registered people, AIVMD, sound, vehicle), plus IsShow
' flags for each category. Every notifying setter writes its backing field first and then raises
' PropertyChanged with the public property name, so handlers read the new value. The constructor
' gives each collection an empty instance. Dispose releases the preset data, disposes every entry
' in every collection, empties and drops the collections, and clears the strings, notifying
' listeners at each step.
Imports System.ComponentModel
Public Class PastEventPresetItemViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with this instance as the sender. It is Public, so other code can
    ''' notify any property by name. The name passed must match the public property spelling, not
    ''' the backing field, for bindings to refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property PresetName As String
        Get
            Return _PresetName
        End Get
        Set(value As String)
            _PresetName = value
            OnPropertyChanged("PresetName")
        End Set
    End Property
    Private _PresetName As String


    ''' <summary>
    ''' PresetId and PresetData are auto-properties that raise no PropertyChanged, so replacing them
    ''' after a view binds leaves the view showing the old values. This object's Dispose disposes
    ''' PresetData, so the preset item owns it.
    ''' </summary>
    Public Property PresetId As String
    Public Property PresetData As PastEventUserPresetData
    Public Property CameraNotFoundTooltip As String
        Get
            Return _CameraNotFoundTooltip
        End Get
        Set(value As String)
            _CameraNotFoundTooltip = value
            OnPropertyChanged("CameraNotFoundTooltip")
        End Set
    End Property
    Private _CameraNotFoundTooltip As String

    Public Property DateTimeSettingPresetItem As String
        Get
            Return _DateTimeSettingPresetItem
        End Get
        Set(value As String)
            _DateTimeSettingPresetItem = value
            OnPropertyChanged("DateTimeSettingPresetItem")
        End Set
    End Property
    Private _DateTimeSettingPresetItem As String

    Public Property CameraSettingPresetItem As String
        Get
            Return _CameraSettingPresetItem
        End Get
        Set(value As String)
            _CameraSettingPresetItem = value
            OnPropertyChanged("CameraSettingPresetItem")
        End Set
    End Property
    Private _CameraSettingPresetItem As String

    Public Property FaceSettingPresetItem As String
        Get
            Return _FaceSettingPresetItem
        End Get
        Set(value As String)
            _FaceSettingPresetItem = value
            OnPropertyChanged("FaceSettingPresetItem")
        End Set
    End Property
    Private _FaceSettingPresetItem As String
    ''' <summary>
    ''' Replacing the collection notifies FacePresetSettingList. Changes to items inside the
    ''' collection are reported by the collection's own CollectionChanged, not by this class.
    ''' </summary>
    Public Property FacePresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        Get
            Return _FacePresetSettingList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PastSettingPresetItem))
            _FacePresetSettingList = value
            OnPropertyChanged("FacePresetSettingList")
        End Set
    End Property
    Private _FacePresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)

    Public Property IsShowFacePresetSetting As Boolean
        Get
            Return _IsShowFacePresetSetting
        End Get
        Set(value As Boolean)
            _IsShowFacePresetSetting = value
            OnPropertyChanged("IsShowFacePresetSetting")
        End Set
    End Property
    Private _IsShowFacePresetSetting As Boolean

    Public Property RegisteredPeoplePresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        Get
            Return _RegisteredPeoplePresetSettingList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PastSettingPresetItem))
            _RegisteredPeoplePresetSettingList = value
            OnPropertyChanged("RegisteredPeoplePresetSettingList")
        End Set
    End Property
    Private _RegisteredPeoplePresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)

    Public Property IsShowRegisteredPeoplePresetSetting As Boolean
        Get
            Return _IsShowRegisteredPeoplePresetSetting
        End Get
        Set(value As Boolean)
            _IsShowRegisteredPeoplePresetSetting = value
            OnPropertyChanged("IsShowRegisteredPeoplePresetSetting")
        End Set
    End Property
    Private _IsShowRegisteredPeoplePresetSetting As Boolean

    Public Property AIVMDPresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        Get
            Return _AIVMDPresetSettingList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PastSettingPresetItem))
            _AIVMDPresetSettingList = value
            OnPropertyChanged("AIVMDPresetSettingList")
        End Set
    End Property
    Private _AIVMDPresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)

    ''' <summary>
    ''' The notification uses the property name IsShowAIVMDPresetSetting even though the backing
    ''' field is named _IsShowAIVMDPresetSettingList. Bindings key on the string passed here.
    ''' </summary>
    Public Property IsShowAIVMDPresetSetting As Boolean
        Get
            Return _IsShowAIVMDPresetSettingList
        End Get
        Set(value As Boolean)
            _IsShowAIVMDPresetSettingList = value
            OnPropertyChanged("IsShowAIVMDPresetSetting")
        End Set
    End Property
    Private _IsShowAIVMDPresetSettingList As Boolean

    ''' <summary>
    ''' Unlike the other categories, the vehicle flag's property name ends in List, so a view
    ''' binding must use IsShowVehiclePresetSettingList exactly as spelled.
    ''' </summary>
    Public Property IsShowVehiclePresetSettingList As Boolean
        Get
            Return _IsShowVehiclePresetSettingList
        End Get
        Set(value As Boolean)
            _IsShowVehiclePresetSettingList = value
            OnPropertyChanged("IsShowVehiclePresetSettingList")
        End Set
    End Property
    Private _IsShowVehiclePresetSettingList As Boolean

    Public Property SoundPresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        Get
            Return _SoundPresetSettingList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PastSettingPresetItem))
            _SoundPresetSettingList = value
            OnPropertyChanged("SoundPresetSettingList")
        End Set
    End Property
    Private _SoundPresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)

    Public Property VehiclePresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        Get
            Return _VehiclePresetSettingList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PastSettingPresetItem))
            _VehiclePresetSettingList = value
            OnPropertyChanged("VehiclePresetSettingList")
        End Set
    End Property
    Private _VehiclePresetSettingList As ObjectModel.ObservableCollection(Of PastSettingPresetItem)

    Public Property IsShowSoundPresetSetting As Boolean
        Get
            Return _IsShowSoundPresetSetting
        End Get
        Set(value As Boolean)
            _IsShowSoundPresetSetting = value
            OnPropertyChanged("IsShowSoundPresetSetting")
        End Set
    End Property
    Private _IsShowSoundPresetSetting As Boolean

    Public Property IsShowOccupancyPresetSetting As Boolean
        Get
            Return _IsShowOccupancyPresetSetting
        End Get
        Set(value As Boolean)
            _IsShowOccupancyPresetSetting = value
            OnPropertyChanged("IsShowOccupancyPresetSetting")
        End Set
    End Property
    Private _IsShowOccupancyPresetSetting As Boolean

    Public Property IsShowAnomalyPresetSetting As Boolean
        Get
            Return _IsShowAnomalyPresetSetting
        End Get
        Set(value As Boolean)
            _IsShowAnomalyPresetSetting = value
            OnPropertyChanged("IsShowAnomalyPresetSetting")
        End Set
    End Property
    Private _IsShowAnomalyPresetSetting As Boolean
    Public Property DirectionPresetSetting As String
        Get
            Return _DirectionPresetSetting
        End Get
        Set(value As String)
            _DirectionPresetSetting = value
            OnPropertyChanged("DirectionPresetSetting")
        End Set
    End Property
    Private _DirectionPresetSetting As String

    Public Property IsDisplayTooltip As Boolean
        Get
            Return _IsDisplayTooltip
        End Get
        Set(value As Boolean)
            _IsDisplayTooltip = value
            OnPropertyChanged("IsDisplayTooltip")
        End Set
    End Property
    Private _IsDisplayTooltip As Boolean

    ''' <summary>
    ''' The same pattern applies here: the event carries IsLatestSearchCondition while the field is
    ''' named _IsLastestSearchCondition.
    ''' </summary>
    Public Property IsLatestSearchCondition As Boolean
        Get
            Return _IsLastestSearchCondition
        End Get
        Set(value As Boolean)
            _IsLastestSearchCondition = value
            OnPropertyChanged("IsLatestSearchCondition")
        End Set
    End Property
    Private _IsLastestSearchCondition As Boolean

    Public Property IsEnablePresetSettingItem As Boolean
        Get
            Return _IsEnablePresetSettingItem
        End Get
        Set(value As Boolean)
            _IsEnablePresetSettingItem = value
            OnPropertyChanged("IsEnablePresetSettingItem")
        End Set
    End Property
    ''' <summary>
    ''' Starts True, unlike every other flag in this class, which starts False. A new item is
    ''' therefore enabled until something sets it otherwise.
    ''' </summary>
    Private _IsEnablePresetSettingItem As Boolean = True

    Public Property OccupancyDetection As String
        Get
            Return _OccupancyDetection
        End Get
        Set(value As String)
            _OccupancyDetection = value
            OnPropertyChanged("OccupancyDetection")
        End Set
    End Property

    Private _OccupancyDetection As String

    Public Property AnomalyDetection As String
        Get
            Return _AnomalyDetection
        End Get
        Set(value As String)
            _AnomalyDetection = value
            OnPropertyChanged("AnomalyDetection")
        End Set
    End Property
    Private _AnomalyDetection As String
    ''' <summary>
    ''' The backing fields are still Nothing when the constructor runs, so each of the five lists
    ''' receives a new empty collection. A binding or caller can then add items without a null
    ''' check. Assigning through the property raises PropertyChanged, which has no subscribers yet.
    ''' </summary>
    Public Sub New()
        If (_FacePresetSettingList Is Nothing) Then
            FacePresetSettingList = New ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        End If
        If (_RegisteredPeoplePresetSettingList Is Nothing) Then
            RegisteredPeoplePresetSettingList = New ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        End If
        If (_AIVMDPresetSettingList Is Nothing) Then
            AIVMDPresetSettingList = New ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        End If
        If (_SoundPresetSettingList Is Nothing) Then
            SoundPresetSettingList = New ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        End If
        If (_VehiclePresetSettingList Is Nothing) Then
            VehiclePresetSettingList = New ObjectModel.ObservableCollection(Of PastSettingPresetItem)
        End If
    End Sub
    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Releases everything the preset holds on the first call with disposing True. Properties are
    ''' cleared through their setters, so each step raises PropertyChanged to any view still bound.
    ''' The flag is set after the guarded block, so a second call finds it set and does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                PresetName = Nothing
                PresetId = Nothing
                ' The IsNot Nothing guard lets a preset with no data pass through. The data is
                ' disposed before the reference is dropped, so no one can reach the disposed
                ' object through this item afterwards.
                If PresetData IsNot Nothing Then
                    PresetData.Dispose()
                    PresetData = Nothing
                End If
                ' The summary strings are set to Nothing through their setters, so a still-bound
                ' view sees them become empty before the collections are torn down.
                CameraNotFoundTooltip = Nothing
                DateTimeSettingPresetItem = Nothing
                CameraSettingPresetItem = Nothing
                FaceSettingPresetItem = Nothing
                ' Each collection is handled the same way. Every entry is disposed first, then the
                ' collection is cleared so a bound list receives a Reset and empties, and then the
                ' property is set to Nothing. PastSettingPresetItem.Dispose does not touch the
                ' collection, so the For Each enumeration is not modified while it runs. An item
                ' Dispose that removed itself from the collection would make the enumeration
                ' throw.
                If RegisteredPeoplePresetSettingList IsNot Nothing Then
                    For Each Item In RegisteredPeoplePresetSettingList
                        Item.Dispose()
                    Next
                    RegisteredPeoplePresetSettingList.Clear()
                    RegisteredPeoplePresetSettingList = Nothing
                End If
                If AIVMDPresetSettingList IsNot Nothing Then
                    For Each Item In AIVMDPresetSettingList
                        Item.Dispose()
                    Next
                    AIVMDPresetSettingList.Clear()
                    AIVMDPresetSettingList = Nothing
                End If
                If SoundPresetSettingList IsNot Nothing Then
                    For Each Item In SoundPresetSettingList
                        Item.Dispose()
                    Next
                    SoundPresetSettingList.Clear()
                    SoundPresetSettingList = Nothing
                End If
                If FacePresetSettingList IsNot Nothing Then
                    For Each Item In FacePresetSettingList
                        Item.Dispose()
                    Next
                    FacePresetSettingList.Clear()
                    FacePresetSettingList = Nothing
                End If
                If VehiclePresetSettingList IsNot Nothing Then
                    For Each Item In VehiclePresetSettingList
                        Item.Dispose()
                    Next
                    VehiclePresetSettingList.Clear()
                    VehiclePresetSettingList = Nothing
                End If
                DirectionPresetSetting = Nothing
            End If
        End If
        ' Reached on every call, but the outer check already skips all work once this is True, so
        ' repeated calls do nothing.
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' GC.SuppressFinalize tells the runtime it need not finalize this object after explicit
        ' disposal. The class declares no finalizer, so Dispose(False) is not reached from the
        ' code here.
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
