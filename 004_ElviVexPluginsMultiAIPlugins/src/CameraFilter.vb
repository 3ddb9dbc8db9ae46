Imports System.ComponentModel

<Serializable>
Public Class CameraViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' On an event, NonSerialized applies to its delegate field, so subscribers are not
    ''' serialized with the camera.
    ''' </summary>
    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' this flag for trigger handle update state checkbox filter, no set value IsChecked in here
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsUpdateStateRelateFlag As Boolean
    <NonSerialized>
    Public Event OnHandlerFilterEvent()
    <NonSerialized>
    Public Event OnHandleSupportedCameraChecked(ai_capability As List(Of String), status As Boolean)
    ''' <summary>
    ''' IsNotUpdateCameraInMapFlag == True will use to filter detect object in map when uncheck supported capability 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsNotUpdateCameraInMapFlag As Boolean
    <NonSerialized>
    Public Event OnHandleMapCameraItemChecked() ' when status camera in tree service of tab map is changed, it will be fire to map
    <NonSerialized>
    Public Event OnHandleMenuMapCameraItemChecked(cameraId As String, SrvID As String, value As Boolean) 'when status camera in tree service of menu tree is changed, it will be fire to map

    Private _IsChecked As Boolean? = False
    Public Property IsChecked As Boolean?
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean?)
            ' A set with the same value raises nothing. Object.Equals also treats Nothing and
            ' Nothing as equal.
            If Not Object.Equals(_IsChecked, value) Then
                ' The field is stored before any event is raised, so handlers that read
                ' IsChecked already see the new state.
                _IsChecked = value
                OnPropertyChanged("IsChecked")
                ' IsUpdateStateRelateFlag only silences the capability event, and
                ' IsNotUpdateCameraInMapFlag only silences the map event. The menu and filter
                ' events fire on every change, and the filter event fires last.
                If Not IsUpdateStateRelateFlag Then
                    ' The events below read .Value, so a set that reaches here must pass True
                    ' or False, not Nothing.
                    RaiseEvent OnHandleSupportedCameraChecked(Capability, _IsChecked.Value)
                End If
                If Not IsNotUpdateCameraInMapFlag Then
                    RaiseEvent OnHandleMapCameraItemChecked()
                End If
                RaiseEvent OnHandleMenuMapCameraItemChecked(CameraId, SrvId, _IsChecked.Value)
                RaiseEvent OnHandlerFilterEvent()
            End If
        End Set
    End Property
    Public Property CameraName As String
        Set
            _CameraName = Value
            OnPropertyChanged("CameraName")
        End Set
        Get
            Return _CameraName
        End Get
    End Property
    Public Property Camera As AICameraInfo
        Set
            _Camera = Value
            OnPropertyChanged("Camera")
        End Set
        Get
            Return _Camera
        End Get
    End Property
    Public Property CapabilityName As String
        Set
            _CapabilityName = Value
            OnPropertyChanged("CapabilityName")
        End Set
        Get
            Return _CapabilityName
        End Get
    End Property
    Public Property CameraId As String
    Public Property SrvId As String
    Public Property CameraIP As String
    Public Property CameraModel As String
    Public Property HTTPPort As String 'HTTP port
    Public Property MetaProtocol As String
    Public Property Username As String
    Public Property NXRChannel As String
    Public Property NXRIpAddr As String
    Public Property NXRPort As String
    Public Property NXRUsername As String
    Public Property NXRPassword As String
    Public Property NotificationPort As String
    Public Property Capability As List(Of String) = New List(Of String)()

    ''' <summary>
    ''' Builds the display text for the given view. For example, {"Face", "Vehicle", "Sound"}
    ''' shows the face and sound texts in Live, but the face and vehicle texts in
    ''' RecordingSearch. Unknown names are skipped and duplicates repeat. An empty list gives an
    ''' empty string.
    ''' </summary>
    Public Sub SetCapabilityName(pluginWorkspaceType As Constants.PluginWorkspaceType)
        If Capability Is Nothing Then
            ' This writes the backing field directly, so no PropertyChanged is raised for
            ' CapabilityName.
            _CapabilityName = String.Empty
            Exit Sub
        End If
        Dim lstCapability As List(Of String) = New List(Of String)()
        ' Names are compared in lower case, so "Face" and "FACE" both match. A Nothing entry
        ' in Capability throws here.
        Dim _listCapability = Capability.ConvertAll(Function(d) d.ToLower())

        For Each item As String In _listCapability
            If item = Constants.SystemType.Face.ToString.ToLower Then
                lstCapability.Add(My.Resources.DisplayTextFacialRecognition)
            ElseIf item = Constants.SystemType.People.ToString.ToLower Then
                lstCapability.Add(My.Resources.DisplayTextPeople)
            ElseIf item = Constants.SystemType.Vehicle.ToString.ToLower Then
                If pluginWorkspaceType = Constants.PluginWorkspaceType.RecordingSearch Then
                    lstCapability.Add(My.Resources.DisplayTextVehicle)
                End If
            ElseIf item = Constants.SystemType.Aivmd.ToString.ToLower Then
                If pluginWorkspaceType = Constants.PluginWorkspaceType.Live Then
                    lstCapability.Add(My.Resources.AIVMDEventControlTitle) 'AI VMD
                End If
            ElseIf item = Constants.SystemType.Sound.ToString.ToLower Then
                If pluginWorkspaceType = Constants.PluginWorkspaceType.Live Then
                    lstCapability.Add(My.Resources.SystemTypeSound) 'Sound
                End If
            ElseIf item = Constants.SystemType.PeopleCount.ToString.ToLower Then
                If pluginWorkspaceType = Constants.PluginWorkspaceType.Live Then
                    lstCapability.Add(My.Resources.SystemTypePeopleCount) 'People count
                End If
            ElseIf item = Constants.SystemType.Anomaly.ToString.ToLower Then
                lstCapability.Add(My.Resources.Anomaly) 'Anomaly
            End If
        Next
        ' The result is written to the field directly, so bound views only see it after
        ' another CapabilityName notification.
        _CapabilityName = String.Join(", ", lstCapability)
    End Sub
    Public Sub New()
    End Sub

#Region " IDisposable Support "
    ' To detect redundant calls.
    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' These go through the setters, so PropertyChanged still fires for CameraName,
                ' Camera and CapabilityName during disposal.
                CameraName = Nothing
                If Not Camera Is Nothing Then
                    ' This object disposes the camera info it holds, so the same AICameraInfo
                    ' must not be shared with another live item.
                    Camera.Dispose()
                    Camera = Nothing
                End If
                CapabilityName = Nothing
                CameraId = Nothing
                SrvId = Nothing
                CameraIP = Nothing
                CameraModel = Nothing
                HTTPPort = Nothing

                Username = Nothing
                If Not Capability Is Nothing Then
                    ' Clear empties the list for every holder of this reference, not only this
                    ' object.
                    Capability.Clear()
                    Capability = Nothing
                End If
            End If
        End If
        ' This is set outside the check, so a second Dispose call does nothing.
        Me._DisposedValue = True
    End Sub
#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
<Serializable>
Public Class MapCameraItem
    Implements IDisposable
    ''' <summary>
    ''' This property pushpin in map checked is checked or not.
    ''' Please note, in menu tree, this property same with IsChecked in treeview so don't get from this property.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsChecked As Boolean

    Public Property CameraName As String
    ''' <summary>
    ''' Primary key
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CameraId As String
    Public Property SrvIdCamera As String
    Public Property ItemID As String

#Region " IDisposable Support "
    ' To detect redundant calls.
    Private _DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Nothing is released here, and only the disposed flag is recorded.
        If Not Me._DisposedValue Then

            _DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
