Imports System.ComponentModel
Imports System.Collections.ObjectModel
''' <summary>
''' Class defines Preset view model
''' </summary>
Public Class PresetItemViewModel
	Implements IDisposable, INotifyPropertyChanged

#Region "INotifyPropertyChanged"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Raises PropertyChanged with the name exactly as passed. Each setter passes its own property
	''' name as a string literal, so renaming a property without changing that string stops bindings
	''' from refreshing.
	''' </summary>
	Public Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub
#End Region

#Region "Properties"

	Private _PresetName As String
	''' <summary>
	''' Gets or sets the name that shows on the screen.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property PresetName() As String
		Get
			Return _PresetName
		End Get
		Set(ByVal value As String)
			_PresetName = value
			OnPropertyChanged("PresetName")
		End Set
	End Property

	''' <summary>
	''' Gets or sets Id of preset. 
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property PresetId As String

	''' <summary>
	''' Gets or sets Preset detail information
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property PresetData As UserPresetData

	Private _CameraNotFoundTooltip As String
	''' <summary>
	''' Gets or sets tooltip for camera. When camera does not exist in camera mapping, system will display tool tip on preset box to suggest user
	''' to change this preset.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property CameraNotFoundTooltip As String
		Get
			Return _CameraNotFoundTooltip
		End Get
		Set(ByVal value As String)
			_CameraNotFoundTooltip = value
			OnPropertyChanged("CameraNotFoundTooltip")
		End Set
	 End Property
	 
	''' <summary>
	''' Preset 999 item that displays Date/Time search setting
	''' </summary>
	Private _DateTimeSettingPresetItem As String
	Public Property DateTimeSettingPresetItem As String
		Get
			Return _DateTimeSettingPresetItem
		End Get
		Set(ByVal value As String)
			_DateTimeSettingPresetItem = value
			OnPropertyChanged("DateTimeSettingPresetItem")
		End Set
	End Property

	''' <summary>
	''' Preset 999 item that displays Camera search setting
	''' </summary>
	Private _CameraSettingPresetItem As String
	Public Property CameraSettingPresetItem As String
		Get
			Return _CameraSettingPresetItem
		End Get
		Set(ByVal value As String)
			_CameraSettingPresetItem = value
			OnPropertyChanged("CameraSettingPresetItem")
		End Set
	End Property

	''' <summary>
	''' Preset 999 item that dislays Face search setting summary
	''' </summary>
	Private _FaceSettingPresetItem As String
	Public Property FaceSettingPresetItem As String
		Get
			Return _FaceSettingPresetItem
		End Get
		Set(ByVal value As String)
			_FaceSettingPresetItem = value
			OnPropertyChanged("FaceSettingPresetItem")
		End Set
	End Property

	''' <summary>
	''' List of setting item  to display under Face setting name header. If null, no items will be displayed
	''' </summary>
	Private _FacePresetSettingList As ObservableCollection(Of SettingPresetItem)
	Public Property FacePresetSettingList As ObservableCollection(Of SettingPresetItem)
		Get
			Return _FacePresetSettingList
		End Get
		Set(ByVal value As ObservableCollection(Of SettingPresetItem))
			_FacePresetSettingList = value
			OnPropertyChanged("FacePresetSettingList")
		End Set
	End Property

	Private _IsShowFacePresetSetting As Boolean
	Public Property IsShowFacePresetSetting As Boolean
		Get
			Return _IsShowFacePresetSetting
		End Get
		Set(ByVal value As Boolean)
			_IsShowFacePresetSetting = value
			OnPropertyChanged("IsShowFacePresetSetting")
		End Set
	End Property

	''' <summary>
	''' List of setting item  to display under Person setting name header. If null, no items will be displayed
	''' </summary>
	Private _PeoplePresetSettingList As ObservableCollection(Of SettingPresetItem)
	Public Property PeoplePresetSettingList As ObservableCollection(Of SettingPresetItem)
		Get
			Return _PeoplePresetSettingList
		End Get
		Set(ByVal value As ObservableCollection(Of SettingPresetItem))
			_PeoplePresetSettingList = value
			OnPropertyChanged("PeoplePresetSettingList")
		End Set
	End Property

	Private _IsShowPeoplePresetSetting As Boolean
	Public Property IsShowPeoplePresetSetting As Boolean
		Get
			Return _IsShowPeoplePresetSetting
		End Get
		Set(ByVal value As Boolean)
			_IsShowPeoplePresetSetting = value
			OnPropertyChanged("IsShowPeoplePresetSetting")
		End Set
	End Property

	''' <summary>
	''' List of setting item  to display under Vehicle setting name header. If null, no items will be displayed
	''' </summary>
	Private _VehiclePresetSettingList As ObservableCollection(Of SettingPresetItem)
	Public Property VehiclePresetSettingList As ObservableCollection(Of SettingPresetItem)
		Get
			Return _VehiclePresetSettingList
		End Get
		Set(ByVal value As ObservableCollection(Of SettingPresetItem))
			_VehiclePresetSettingList = value
			OnPropertyChanged("VehiclePresetSettingList")
		End Set
	End Property

	Private _IsShowVehiclePresetSetting As Boolean
	Public Property IsShowVehiclePresetSetting As Boolean
		Get
			Return _IsShowVehiclePresetSetting
		End Get
		Set(ByVal value As Boolean)
			_IsShowVehiclePresetSetting = value
			OnPropertyChanged("IsShowVehiclePresetSetting")
		End Set
	End Property

	Private _DirectionPresetSetting As String
	''' <summary>
	''' Direction preset setting
	''' </summary>
	Public Property DirectionPresetSetting() As String
		Set(ByVal value As String)
			_DirectionPresetSetting = value
			OnPropertyChanged("DirectionPresetSetting")
		End Set
		Get
			Return _DirectionPresetSetting
		End Get
	End Property

	Private _IsDisplayTooltip As Boolean
	''' <summary>
	''' Gets value that indicates whether the direction setting  tooltip should be displayed
	''' </summary>
	Public Property IsDisplayTooltip() As Boolean
		Set(ByVal value As Boolean)
			_IsDisplayTooltip = value
			OnPropertyChanged("IsDisplayTooltip")
		End Set
		Get
			Return _IsDisplayTooltip
		End Get
	End Property

	Private _IsLastestSearchCondition As Boolean
	Public Property IsLatestSearchCondition() As Boolean
		Set(ByVal value As Boolean)
			_IsLastestSearchCondition = value
			OnPropertyChanged("IsLatestSearchCondition")
		End Set
		Get
			Return _IsLastestSearchCondition
		End Get
	End Property

	''' <summary>
	''' Starts as True, so a new preset item is enabled until a caller sets it otherwise.
	''' </summary>
	Private _IsEnablePresetSettingItem As Boolean = True
	''' <summary>
	''' Gets value that indicates preset is enable = true or disable =false
	''' </summary>
	Public Property IsEnablePresetSettingItem() As Boolean
		Set(ByVal value As Boolean)
			_IsEnablePresetSettingItem = value
			OnPropertyChanged("IsEnablePresetSettingItem")
		End Set
		Get
			Return _IsEnablePresetSettingItem
		End Get
	End Property
#End Region

#Region "Constructor"
	''' <summary>
	''' Creates the three setting lists, so bindings and the Dispose loops start from empty
	''' collections rather than Nothing. No field initializer sets these fields, so each check
	''' always passes here.
	''' </summary>
	Public Sub New()
		If _FacePresetSettingList Is Nothing Then
			Me.FacePresetSettingList = New ObservableCollection(Of SettingPresetItem)
		End If

		If _PeoplePresetSettingList Is Nothing Then
			Me.PeoplePresetSettingList = New ObservableCollection(Of SettingPresetItem)
		End If

		If _VehiclePresetSettingList Is Nothing Then
			' The vehicle list is assigned through its field, so unlike the face and person lists
			' no PropertyChanged is raised. No handler can be attached yet during construction.
			_VehiclePresetSettingList = New ObservableCollection(Of SettingPresetItem)
		End If
	End Sub


#End Region

#Region "Dispose"

	Private _DisposedValue As Boolean  ' To detect redundant calls
	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Once the flag is set, later calls return without touching any property or list.
		If Not Me._DisposedValue Then
			If disposing Then

				' Each property is cleared through its setter, so PropertyChanged fires and bound
				' views show empty values. PresetId and PresetData are auto-properties and raise
				' no notification.
				Me.PresetName = Nothing

				Me.PresetId = Nothing

				' This item disposes the preset data it holds. That data must therefore not be
				' shared with another preset item that is still in use.
				If Me.PresetData IsNot Nothing Then
					Me.PresetData.Dispose()
					Me.PresetData = Nothing
				End If

				Me.CameraNotFoundTooltip = Nothing

				Me.DateTimeSettingPresetItem = Nothing

				Me.CameraSettingPresetItem = Nothing

				Me.FaceSettingPresetItem = Nothing

				'Person
				If Me.PeoplePresetSettingList IsNot Nothing Then
					' Every item is disposed before Clear, because Clear drops this list's
					' references to them. SettingPresetItem.Dispose does not touch this list, so
					' disposing inside the For Each does not change the collection while it is
					' enumerated.
					For Each personItem As SettingPresetItem In Me.PeoplePresetSettingList
						personItem.Dispose()
					Next
					' Clear sends a reset to any view bound to the list. Setting the property to
					' Nothing then raises its own notification.
					Me.PeoplePresetSettingList.Clear()
					Me.PeoplePresetSettingList = Nothing
				End If

				'Vehicle
				If Me.VehiclePresetSettingList IsNot Nothing Then
					For Each vehicleItem As SettingPresetItem In Me.VehiclePresetSettingList
						vehicleItem.Dispose()
					Next
					Me.VehiclePresetSettingList.Clear()
					Me.VehiclePresetSettingList = Nothing
				End If

				If Me.FacePresetSettingList IsNot Nothing Then
					For Each faceitem As SettingPresetItem In Me.FacePresetSettingList
						faceitem.Dispose()
					Next
					Me.FacePresetSettingList.Clear()
					Me.FacePresetSettingList = Nothing
				End If

				Me.DirectionPresetSetting = Nothing

			End If
		End If
		' This is set outside the check. A call with disposing False therefore also marks the
		' object disposed without releasing anything.
		Me._DisposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		' SuppressFinalize keeps any finalizer from repeating the cleanup already done by
		' Dispose(True).
		GC.SuppressFinalize(Me)
	End Sub
#End Region
End Class
