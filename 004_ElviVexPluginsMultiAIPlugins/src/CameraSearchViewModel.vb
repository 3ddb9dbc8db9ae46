' Holds the state behind a camera picker: a camera tree, AI-type filter items, a "select all /
' deselect all" choice, map locations with their cameras, and a running count of checked cameras.
' CreateCameraSupportedList builds the filter items from the capabilities of the cameras in
' CameraInfoList and subscribes to camera and filter events. Changes then travel both ways:
' checking a filter checks or unchecks the matching cameras, and checking a camera recomputes the
' three-state value of each filter. Both directions then recompute IsCheckedAll and the total. Two
' private flags break the loop between IsCheckedAll and StatusItemSelected, and Dispose unhooks
' every subscription before it disposes the child view models.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports ElviVex.Plugins.MultiAIPlugins.Constants

<Serializable>
Public Class CameraSearchViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable
    ''' <summary>
    ''' While False, setting IsCheckedAll only stores and notifies, with no push to the filter items
    ''' or the status choice; AllCameraChecked clears it while it derives IsCheckedAll from the
    ''' filters.
    ''' </summary>
    Private Property IsUpdateChkAllFlag As Boolean = True
    ''' <summary>
    ''' While False, setting StatusItemSelected does not feed back into IsCheckedAll; it is cleared
    ''' while the status choice is synced from IsCheckedAll or is being applied.
    ''' </summary>
    Private Property IsUpdateStatusAllCamera As Boolean = True
    ''' <summary>
    ''' Cameras that were wired up by CreateCameraSupportedList; each build replaces it, and the
    ''' camera-to-filter recount reads it, so that recount needs a completed build first.
    ''' </summary>
    Public _CameraAvailableList As List(Of CameraViewModel)

#Region "Event handler change status for Item Camera"
    ''' <summary>
    ''' The events are marked NonSerialized so that subscriber objects are not pulled into
    ''' serialization of this Serializable class.
    ''' </summary>
    <NonSerialized> Public Event OnHandleCameraItemCheckedChanged()
    <NonSerialized> Public Event OnHandleSelectedMapItem(ByVal mapItem As MapItemViewModel)
    <NonSerialized> Public Event OnHandleCameraSizeChanged(ByVal value As Integer)
#End Region

#Region "Property change notify"

    <NonSerialized> Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name must match the property exactly, because bindings look it up by that string.
    ''' </summary>
    Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
    Private _Servers As ObservableCollection(Of ServerViewModel)
    Public Property Servers As ObservableCollection(Of ServerViewModel)
        Get
            Return _Servers
        End Get
        Set(ByVal value As ObservableCollection(Of ServerViewModel))
            _Servers = value
            OnPropertyChanged("Servers")
        End Set
    End Property

    Private _IsCheckedAllCamera As Nullable(Of Boolean)
    ''' <summary>
    ''' Three-state "all filters checked" value: True means every filter is checked, False means
    ''' none is, and Nothing means a mix.
    ''' </summary>
    Public Property IsCheckedAll As Nullable(Of Boolean)
        Get
            Return _IsCheckedAllCamera
        End Get
        Set(value As Nullable(Of Boolean))
            _IsCheckedAllCamera = value
            OnPropertyChanged("IsCheckedAll")
            ' Only a definite value cascades: it is copied to every filter item, and the status
            ' choice is moved to match. Nothing (the mixed state) is only stored and announced.
            If _IsCheckedAllCamera.HasValue AndAlso IsUpdateChkAllFlag Then
                SupportedItemCameraChecked(value)

                'select all camera status
                SetSelectionAllCamera(value.Value)
            End If
        End Set
    End Property

    Private _SupportedCameraList As ObservableCollection(Of SupportedCameraItem)
    Public Property SupportedCameraList As ObservableCollection(Of SupportedCameraItem)
        Get
            Return _SupportedCameraList
        End Get
        Set(ByVal value As ObservableCollection(Of SupportedCameraItem))
            _SupportedCameraList = value
            OnPropertyChanged("SupportedCameraList")
        End Set
    End Property

    Private _MapLocaltionList As ObservableCollection(Of MapItemViewModel)
    Public Property MaplocationItemList As ObservableCollection(Of MapItemViewModel)
        Get
            Return _MapLocaltionList
        End Get
        Set(value As ObservableCollection(Of MapItemViewModel))
            _MapLocaltionList = value
            OnPropertyChanged("MaplocationItemList")
        End Set
    End Property

    Private _MapItemSelected As MapItemViewModel
    ''' <summary>
    ''' The setter always raises OnHandleSelectedMapItem, even for Nothing or the same item, so
    ''' subscribers can refresh on any assignment.
    ''' </summary>
    Property MapItemSelected As MapItemViewModel
        Get
            Return _MapItemSelected
        End Get
        Set(value As MapItemViewModel)
            _MapItemSelected = value
            OnPropertyChanged("MapItemSelected")
            RaiseEvent OnHandleSelectedMapItem(_MapItemSelected)
        End Set
    End Property

    Private _TotalCameraSelected As Integer
    ''' <summary>
    ''' Every assignment raises OnHandleCameraItemCheckedChanged, including each step of the recount
    ''' in SetDisplayNumberCameraSelect.
    ''' </summary>
    Public Property TotalCameraSelected As Integer
        Get
            Return _TotalCameraSelected
        End Get
        Set(value As Integer)
            _TotalCameraSelected = value
            OnPropertyChanged("TotalCameraSelected")
            RaiseEvent OnHandleCameraItemCheckedChanged()
        End Set
    End Property

    Private _AvailableCameraText As String
    Public Property AvailableCameraText As String
        Get
            Return _AvailableCameraText
        End Get
        Set(ByVal value As String)
            _AvailableCameraText = value
            OnPropertyChanged("AvailableCameraText")
        End Set
    End Property

    Private _IsExpandMapContainer As Boolean
    Public Property IsExpandMapContainer As Boolean
        Get
            Return _IsExpandMapContainer
        End Get
        Set(value As Boolean)
            _IsExpandMapContainer = value
            OnPropertyChanged("IsExpandMapContainer")
        End Set
    End Property

    Private _ItemCameraSize As Integer
    ''' <summary>
    ''' Each assignment is forwarded to subscribers through OnHandleCameraSizeChanged after the
    ''' change is announced.
    ''' </summary>
    Property ItemCameraSize As Integer
        Get
            Return _ItemCameraSize
        End Get
        Set(ByVal value As Integer)
            _ItemCameraSize = value
            OnPropertyChanged("ItemCameraSize")
            RaiseEvent OnHandleCameraSizeChanged(_ItemCameraSize)
        End Set
    End Property

    Private _CameraInfoList As ObservableCollection(Of CameraViewModel)
    Public Property CameraInfoList As ObservableCollection(Of CameraViewModel)
        Get
            Return _CameraInfoList
        End Get
        Set(ByVal value As ObservableCollection(Of CameraViewModel))
            _CameraInfoList = value
            OnPropertyChanged("CameraInfoList")
        End Set
    End Property

    Private _MapName As String
    Public Property MapName As String
        Get
            Return _MapName
        End Get
        Set(value As String)
            _MapName = value
            OnPropertyChanged("MapName")
        End Set
    End Property

    Private _StatusAllCameraItems As ObservableCollection(Of StatusAllCameraItem)
    Public Property StatusAllCameraItems As ObservableCollection(Of StatusAllCameraItem)
        Get
            Return _StatusAllCameraItems
        End Get
        Set(value As ObservableCollection(Of StatusAllCameraItem))
            _StatusAllCameraItems = value
            OnPropertyChanged("StatusAllCameraItems")
        End Set
    End Property

    Private _StatusItemSelected As StatusAllCameraItem
    ''' <summary>
    ''' Picking "select all" or "deselect all" here drives IsCheckedAll, unless the change comes
    ''' from SetSelectionAllCamera, which clears the guard first.
    ''' </summary>
    Public Property StatusItemSelected As StatusAllCameraItem
        Get
            Return _StatusItemSelected
        End Get
        Set(value As StatusAllCameraItem)
            _StatusItemSelected = value
            OnPropertyChanged("StatusItemSelected")
            If IsUpdateStatusAllCamera Then
                'select all camera status
                SelectionChangeStatusAllCamera()
            End If
        End Set
    End Property

    Private _CameraBorderthickness As FilterBorderThicknessStyle = FilterBorderThicknessStyle.Bottom
    Property CameraBorderthickness As FilterBorderThicknessStyle
        Get
            Return _CameraBorderthickness
        End Get
        Set(ByVal value As FilterBorderThicknessStyle)
            _CameraBorderthickness = value
            OnPropertyChanged("CameraBorderthickness")
        End Set
    End Property

    Private _WindowScreenType As PluginWorkspaceType
    Property WindowScreenType As PluginWorkspaceType
        Get
            Return _WindowScreenType
        End Get
        Set(ByVal value As PluginWorkspaceType)
            _WindowScreenType = value
            OnPropertyChanged("WindowScreenType")
        End Set
    End Property

    Private _IsMultiServerLiveAlarm As Boolean = True
    Public Property IsMultiServerLiveAlarm As Boolean
        Get
            Return _IsMultiServerLiveAlarm
        End Get
        Set(value As Boolean)
            _IsMultiServerLiveAlarm = value
            OnPropertyChanged("IsMultiServerLiveAlarm")
        End Set
    End Property

    Dim _ItemModel As EventMonitorTabSelected = EventMonitorTabSelected.PastEventTab
    ''' <summary>
    ''' Unlike the other properties, this setter only stores the value and raises no change
    ''' notification.
    ''' </summary>
    Public Property ItemModel As EventMonitorTabSelected
        Get
            Return _ItemModel
        End Get
        Set(value As EventMonitorTabSelected)
            _ItemModel = value
        End Set
    End Property


    ''' <summary>Genetec: the workspace the host's map control shows (Nothing in the other hosts).</summary>
    Public ReadOnly Property Workspace As Genetec.Sdk.Workspace.Workspace
        Get
            Return GenetecVideoPlayer._Workspace
        End Get
    End Property

    ''' <summary>
    ''' The fields have no initializers, so each collection is created here; loops and bindings then
    ''' see empty lists instead of Nothing.
    ''' </summary>
    Public Sub New()
        If _Servers Is Nothing Then
            _Servers = New ObservableCollection(Of ServerViewModel)
        End If
        If _CameraInfoList Is Nothing Then
            _CameraInfoList = New ObservableCollection(Of CameraViewModel)()
        End If
        If _MapLocaltionList Is Nothing Then
            _MapLocaltionList = New ObservableCollection(Of MapItemViewModel)()
        End If

        If _SupportedCameraList Is Nothing Then
            _SupportedCameraList = New ObservableCollection(Of SupportedCameraItem)()
        End If

        If _StatusAllCameraItems Is Nothing Then
            _StatusAllCameraItems = New ObservableCollection(Of StatusAllCameraItem)()
        End If
        IsExpandMapContainer = False

        ' Starts the camera size at 1; no handler can be attached yet, so the size event raised
        ' here reaches nobody.
        ItemCameraSize = 1
    End Sub

    ''' <summary>
    ''' Builds the filter list for one workspace type from the cameras already in CameraInfoList,
    ''' wires the events, and sets the initial checks. If CheckedCameraByItem names a filter that
    ''' was built, only that filter is checked; otherwise everything is checked.
    ''' </summary>
    Public Sub CreateCameraSupportedList(ByVal pluginWorkspaceType As PluginWorkspaceType,
                                         Optional ByVal CheckedCameraByItem As SystemType = SystemType.None)

        ' The work runs on a thread-pool thread but the caller blocks on Wait until it ends, so
        ' the lists are complete when the method returns. The property notifications are raised on
        ' that pool thread.
        Task.Run(Sub()
                     Try
                         If CameraInfoList Is Nothing Then
                             Exit Sub
                         End If
                         ' A new list on every call, so a rebuild does not keep cameras from an
                         ' earlier build.
                         _CameraAvailableList = New List(Of CameraViewModel)
                         WindowScreenType = pluginWorkspaceType
                         Dim listSupportedCamera = New List(Of SupportedCameraItem)

                         For Each cameraTreeviewItem In CameraInfoList
                             Select Case pluginWorkspaceType
                                 ' Recording search and event monitor offer face, people and
                                 ' vehicle. The sort index fixes their display order no matter
                                 ' which camera first brings a type in.
                                 Case PluginWorkspaceType.RecordingSearch, PluginWorkspaceType.EventMonitor
                                     AddSupportedCameraItem(listSupportedCamera,
                                                            cameraTreeviewItem,
                                                            SystemType.Face,
                                                            1,
                                                            BitmapToImageSource(My.Resources.FaceIcon),
                                                            My.Resources.DisplayTextFacialRecognition)

                                     AddSupportedCameraItem(listSupportedCamera,
                                                            cameraTreeviewItem,
                                                            SystemType.People,
                                                            2,
                                                            BitmapToImageSource(My.Resources.PeopleIcon),
                                                            My.Resources.DisplayTextPeople)

                                     AddSupportedCameraItem(listSupportedCamera,
                                                            cameraTreeviewItem,
                                                            SystemType.Vehicle,
                                                            3,
                                                            BitmapToImageSource(My.Resources.VehicleIcon),
                                                            My.Resources.DisplayTextVehicle)
                                     ' Event monitor also offers AIVMD, sound, people count and
                                     ' anomaly, with sort indexes 4 to 7 after the three shared
                                     ' types.
                                     If pluginWorkspaceType.Equals(PluginWorkspaceType.EventMonitor) Then
                                         AddSupportedCameraItem(listSupportedCamera,
                                                                cameraTreeviewItem,
                                                                SystemType.AIVMD,
                                                                4,
                                                                BitmapToImageSource(My.Resources.AIVMDIcon),
                                                                My.Resources.AIVMDEventControlTitle)
                                         AddSupportedCameraItem(listSupportedCamera,
                                                                cameraTreeviewItem,
                                                                SystemType.Sound,
                                                                5,
                                                                BitmapToImageSource(My.Resources.SoundIcon),
                                                                My.Resources.SystemTypeSound)
                                         AddSupportedCameraItem(listSupportedCamera,
                                                                cameraTreeviewItem,
                                                                SystemType.PeopleCount,
                                                                6,
                                                                BitmapToImageSource(My.Resources.peopleCount500),
                                                                My.Resources.DisplayTextOccupancyDetection)
                                         AddSupportedCameraItem(listSupportedCamera,
                                                                cameraTreeviewItem,
                                                                SystemType.Anomaly,
                                                                7,
                                                                BitmapToImageSource(My.Resources.AnomalyIcon),
                                                                My.Resources.Anomaly)
                                     End If

                                 ' Each watchlist workspace offers just its own type, so its list
                                 ' holds at most one filter, at index 1.
                                 Case PluginWorkspaceType.PeopleWatchlistMenu
                                     AddSupportedCameraItem(listSupportedCamera,
                                                            cameraTreeviewItem,
                                                            SystemType.People,
                                                            1,
                                                            BitmapToImageSource(My.Resources.PeopleIcon),
                                                            My.Resources.DisplayTextPeople)
                                 Case PluginWorkspaceType.FaceWatchlistMenu
                                     AddSupportedCameraItem(listSupportedCamera,
                                                            cameraTreeviewItem,
                                                            SystemType.Face,
                                                            1,
                                                            BitmapToImageSource(My.Resources.FaceIcon),
                                                            My.Resources.DisplayTextFacialRecognition)
                                 Case PluginWorkspaceType.VehicleWatchlistMenu
                                     AddSupportedCameraItem(listSupportedCamera,
                                                            cameraTreeviewItem,
                                                            SystemType.Vehicle,
                                                            1,
                                                            BitmapToImageSource(My.Resources.VehicleIcon),
                                                            My.Resources.DisplayTextVehicle)
                             End Select
                             ' Two SupportedCameraChecked overloads exist; each AddHandler binds
                             ' the one whose parameters match that event's delegate.
                             AddHandler cameraTreeviewItem.OnHandleSupportedCameraChecked, AddressOf SupportedCameraChecked
                             AddHandler cameraTreeviewItem.OnHandleMapCameraItemChecked, AddressOf MapCameraItemChecked
                             _CameraAvailableList.Add(cameraTreeviewItem)
                         Next
                         ' Items were added in camera order, for example vehicle first when the
                         ' first camera has only vehicle capability; sorting by SortIndex restores
                         ' the fixed order, such as face(1), people(2), vehicle(3).
                         listSupportedCamera = listSupportedCamera.OrderBy(Function(f)
                                                                               Return f.SortIndex
                                                                           End Function).ToList
                         SupportedCameraList = New ObservableCollection(Of SupportedCameraItem)(listSupportedCamera)

                         'Create status all camera item
                         StatusAllCameraItems = New ObservableCollection(Of StatusAllCameraItem)()
                         StatusAllCameraItems.Add(New StatusAllCameraItem With {
                                                  .Name = My.Resources.DisplayTextSelectAllCamera})
                         StatusAllCameraItems.Add(New StatusAllCameraItem With {
                                                  .Name = My.Resources.DisplayTextDeselectAllCamera})

                         ' Filter items report back for three things: the all-checked state, the
                         ' camera updates for their type, and the selected-count refresh.
                         For Each supportedCameraItem In SupportedCameraList
                             AddHandler supportedCameraItem.OnHandleAllCameraChecked, AddressOf AllCameraChecked
                             AddHandler supportedCameraItem.OnHandleSupportedCameraChecked, AddressOf SupportedCameraChecked
                             AddHandler supportedCameraItem.OnHandleSetDislayNumberCameraSelect, AddressOf SetDisplayNumberCameraSelect
                         Next

                         ' SupportedValue is the lowercased SystemType name. Items are built only
                         ' for the listed types, so the default SystemType.None never matches and
                         ' falls to the check-all branch.
                         Dim checkedItem = SupportedCameraList.FirstOrDefault(Function(f) f.SupportedValue.Equals(CheckedCameraByItem.ToString.ToLower))
                         If checkedItem IsNot Nothing Then
                             ' Every camera is unchecked first, with the flag raised around each
                             ' change, so that checking the one filter afterwards starts from an
                             ' empty selection.
                             For Each camera In CameraInfoList
                                 camera.IsUpdateStateRelateFlag = True
                                 camera.IsChecked = False
                                 camera.IsUpdateStateRelateFlag = False
                             Next
                             checkedItem.IsCheckedSupported = True
                         Else
                             ' No preselected type: this checks every filter and sets the status
                             ' choice to "select all".
                             IsCheckedAll = True
                         End If
                         ' The count is every camera in CameraInfoList, including cameras that
                         ' matched no filter.
                         AvailableCameraText = $"{My.Resources.DisplayTextAvailableCameras} ({CameraInfoList.Count})"
                     Catch ex As Exception
                         Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
                     End Try
                 End Sub).Wait
    End Sub

    ''' <summary>
    ''' Selecting the first map raises OnHandleSelectedMapItem through the setter; with no maps, the
    ''' selection is left as it is.
    ''' </summary>
    Sub GetMapItemSelected()
        If _MapLocaltionList IsNot Nothing AndAlso _MapLocaltionList.Count > 0 Then
            MapItemSelected = _MapLocaltionList(0)
        End If
    End Sub

    ''' <summary>
    ''' Copies the checked state of each tree camera onto the same camera in every map, then
    ''' re-raises the selected map so its view refreshes.
    ''' </summary>
    Private Sub MapCameraItemChecked()
        Try
            If MaplocationItemList IsNot Nothing Then
                For Each mapItem In MaplocationItemList
                    For Each cameraitem In mapItem.CameraItems
                        cameraitem.IsChecked = IsCheckStatusCameraItem(cameraitem.CameraId)
                    Next
                Next
                ' Raised even when MapItemSelected is Nothing.
                RaiseEvent OnHandleSelectedMapItem(MapItemSelected)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Linear search by CameraId with an exact, case-sensitive match. A camera that is not found,
    ''' or a missing list, reads as unchecked.
    ''' </summary>
    Private Function IsCheckStatusCameraItem(ByVal CameraId As String) As Boolean
        Try
            If CameraInfoList Is Nothing Then Return False
            For Each item In CameraInfoList
                ' The first match wins, so with duplicate ids the earlier camera decides.
                If item.CameraId.Equals(CameraId) Then
                    Return item.IsChecked.Value
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Adds one filter item for systemType when this camera's capabilities contain that type,
    ''' compared in lowercase, and no item for it exists yet. Across all cameras the list becomes
    ''' the union of their capabilities, one item per type.
    ''' </summary>
    Private Sub AddSupportedCameraItem(ByRef listSupportedCameraType As List(Of SupportedCameraItem),
                                       ByVal cameraTreeviewItem As CameraViewModel,
                                       ByVal systemType As SystemType,
                                       ByVal sortIndex As Integer,
                                       Optional ByVal image As ImageSource = Nothing,
                                       Optional ByVal text As String = "")

        Try
            ' Capabilities are lowercased before the compare, so "Face" and "face" both match
            ' SystemType.Face.
            If cameraTreeviewItem.Capability.ConvertAll(Function(d) d.ToLower).Contains(systemType.ToString.ToLower) Then
                Dim existAvaiableitem = listSupportedCameraType.Where(Function(a) a.SupportedValue.Equals(systemType.ToString.ToLower)).Any
                If Not existAvaiableitem Then ' avoid duplicate items with system type added
                    Dim supportedCameraitem As SupportedCameraItem = New SupportedCameraItem() With {
                        .IsCheckedSupported = False,
                        .SupportedValue = systemType.ToString.ToLower,
                        .IconSupported = image,
                        .TextSupported = text,
                        .SortIndex = sortIndex
                    }
                    listSupportedCameraType.Add(supportedCameraitem)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Applies a filter change to the cameras. A camera that has this type is checked when the
    ''' filter is checked. On uncheck it is kept checked if all its other listed types are still
    ''' checked. Example: a camera with face and people, face unchecked: if people is unchecked the
    ''' camera is unchecked, if people is checked the camera stays checked.
    ''' </summary>
    Private Sub SupportedCameraChecked(ByVal statusChk As Nullable(Of Boolean), ByVal supportedValueItem As String)
        Try
            If CameraInfoList Is Nothing Then Return

            For Each cameraTreeviewItem As CameraViewModel In CameraInfoList
                ' supportedValueItem is compared as passed, while capabilities are lowercased, so
                ' it has to arrive lowercased, as SupportedValue is.
                If cameraTreeviewItem.Capability IsNot Nothing AndAlso cameraTreeviewItem.Capability.ConvertAll(Function(d) d.ToLower).Contains(supportedValueItem) Then
                    ' These are the camera's other types that have a filter item; they decide
                    ' whether unchecking this type may uncheck the camera.
                    Dim listSelectedSupportCamerasExceptTypeChecked As List(Of SupportedCameraItem) = SupportedCameraList.Where(Function(a) cameraTreeviewItem.Capability.ConvertAll(Function(d) d.ToLower).Contains(a.SupportedValue) AndAlso
                        Not a.SupportedValue.Equals(supportedValueItem)).ToList()

                    ' Determine the status of the camera is reserved when the supported camera NOT selected now
                    If listSelectedSupportCamerasExceptTypeChecked IsNot Nothing AndAlso listSelectedSupportCamerasExceptTypeChecked.Count > 0 Then

                        ' Checking a filter always checks a camera that has that type, whatever
                        ' its other types.
                        If statusChk Then
                            cameraTreeviewItem.IsUpdateStateRelateFlag = True
                            cameraTreeviewItem.IsChecked = True
                            cameraTreeviewItem.IsUpdateStateRelateFlag = False
                        Else
                            ' A camera is unchecked only if at least one of its other filters is
                            ' not checked.
                            Dim listUnCheckedSupportCamerasExceptTypeChecked As List(Of SupportedCameraItem) = listSelectedSupportCamerasExceptTypeChecked.Where(Function(a) Not a.IsCheckedSupported).ToList()
                            If listUnCheckedSupportCamerasExceptTypeChecked.Any Then
                                cameraTreeviewItem.IsUpdateStateRelateFlag = True
                                cameraTreeviewItem.IsChecked = statusChk
                                cameraTreeviewItem.IsUpdateStateRelateFlag = False
                            End If
                        End If

                    Else
                        ' A camera whose only listed type is this one simply follows the filter.
                        cameraTreeviewItem.IsUpdateStateRelateFlag = True
                        cameraTreeviewItem.IsChecked = statusChk
                        cameraTreeviewItem.IsUpdateStateRelateFlag = False
                    End If
                End If
            Next


            ' The filter states may now be a mix, so the all-checked value is derived again.
            AllCameraChecked()

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Pushes one value to every filter item; called from IsCheckedAll to check or uncheck all
    ''' filters at once.
    ''' </summary>
    Private Sub SupportedItemCameraChecked(ByVal state As Nullable(Of Boolean))
        Try
            If SupportedCameraList IsNot Nothing Then
                For Each supportedCamera In SupportedCameraList
                    supportedCamera.IsCheckedSupported = state
                Next
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The guard stops the StatusItemSelected setter from writing IsCheckedAll back while the
    ''' status choice is only being synced to it.
    ''' </summary>
    Private Sub SetSelectionAllCamera(ByVal isCheckedAll As Boolean)
        IsUpdateStatusAllCamera = False
        If isCheckedAll Then
            StatusItemSelected = StatusAllCameraItems.FirstOrDefault(Function(a) a.Name.Equals(My.Resources.DisplayTextSelectAllCamera))
        Else
            StatusItemSelected = StatusAllCameraItems.FirstOrDefault(Function(a) a.Name.Equals(My.Resources.DisplayTextDeselectAllCamera))
        End If
        IsUpdateStatusAllCamera = True
    End Sub

    ''' <summary>
    ''' Runs when a camera's check changes. For each filter type the camera has, it looks at every
    ''' available camera with that type: all checked gives True, none checked gives False, a mix
    ''' gives Nothing. Example: vehicle covers 3 cameras, 2 checked, so the vehicle filter shows
    ''' Nothing.
    ''' </summary>
    Private Sub SupportedCameraChecked(ByVal ai_capability As List(Of String), ByVal status As Boolean)
        If Me IsNot Nothing Then
            For Each supportedType In SupportedCameraList
                If ai_capability IsNot Nothing AndAlso ai_capability.ConvertAll(Function(d) d.ToLower).Contains(supportedType.SupportedValue) Then
                    ' Counts come from _CameraAvailableList, the cameras wired during the last
                    ' build, not from CameraInfoList.
                    Dim listCameraViewModelSelected = _CameraAvailableList.Where(Function(x) x.Capability IsNot Nothing AndAlso x.Capability.ConvertAll(Function(d) d.ToLower).Contains(supportedType.SupportedValue)).ToList
                    If listCameraViewModelSelected IsNot Nothing Then
                        supportedType.IsUpdateSupportCameraItem = True
                        ' IsUpdateSupportCameraItem is held True around the write and cleared
                        ' after it, so the item knows this value was derived from the cameras.
                        If listCameraViewModelSelected.Where(Function(a) a.IsChecked.Value).Count = listCameraViewModelSelected.Count Then
                            supportedType.IsCheckedSupported = True
                        ElseIf listCameraViewModelSelected.Where(Function(a) Not a.IsChecked).Count = listCameraViewModelSelected.Count Then
                            supportedType.IsCheckedSupported = False
                        Else
                            supportedType.IsCheckedSupported = Nothing
                        End If
                        supportedType.IsUpdateSupportCameraItem = False
                    End If
                End If
            Next
            ' The filter states may have changed, so the all-checked value is derived again and
            ' the selected total is recounted.
            AllCameraChecked()
            SetDisplayNumberCameraSelect(False)
        End If
    End Sub

    ''' <summary>
    ''' With isLoaded False, recounts the checked cameras in CameraInfoList from zero; with True it
    ''' does nothing. A camera whose IsChecked is Nothing is not counted.
    ''' </summary>
    Public Sub SetDisplayNumberCameraSelect(ByVal isLoaded As Boolean)
        Try
            If Not isLoaded Then
                TotalCameraSelected = 0
                If CameraInfoList Is Nothing Then Return
                For Each item In CameraInfoList
                    ' Each increment goes through the setter, so 3 checked cameras raise the
                    ' changed event 4 times (0, 1, 2, 3).
                    If item.IsChecked Then TotalCameraSelected += 1
                Next
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Derives the three-state IsCheckedAll from the filters with the cascade turned off, so the
    ''' derived value does not push back onto the filters or the status choice.
    ''' </summary>
    Private Sub AllCameraChecked()
        IsUpdateChkAllFlag = False
        ' Nothing counts as unchecked here. An empty filter list gives 0 = 0 and so yields True.
        If SupportedCameraList.Where(Function(a) a.IsCheckedSupported.GetValueOrDefault(False)).Count = SupportedCameraList.Count Then
            IsCheckedAll = True
        Else
            ' A Nothing filter counts neither as checked nor as unchecked, so any Nothing leads to
            ' the mixed state, Nothing.
            If SupportedCameraList.Where(Function(a) If(a.IsCheckedSupported.HasValue, Not a.IsCheckedSupported, False)).Count = SupportedCameraList.Count Then
                IsCheckedAll = False
            Else
                IsCheckedAll = Nothing
            End If
        End If
        IsUpdateChkAllFlag = True
    End Sub

    ''' <summary>
    ''' Turns a GDI bitmap into a frozen WPF image by encoding it as PNG into memory. The bitmap
    ''' passed in is disposed here. A Nothing bitmap, or any failure, returns Nothing.
    ''' </summary>
    Private Function BitmapToImageSource(ByVal bitmap As Bitmap) As BitmapImage
        If bitmap Is Nothing Then
            Return Nothing
        Else
            Try
                Dim bi As BitmapImage = Nothing
                Using ms As New IO.MemoryStream()
                    ' The copy is encoded so the passed bitmap can be disposed right away.
                    Using bmpCopy As New Bitmap(bitmap)
                        bitmap.Dispose()
                        bitmap = Nothing
                        bmpCopy.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                        ms.Position = 0
                        bi = New BitmapImage()
                        bi.BeginInit()
                        bi.StreamSource = ms
                        ' OnLoad makes EndInit read the whole stream, so the image stays valid
                        ' after the MemoryStream is disposed at End Using.
                        bi.CacheOption = BitmapCacheOption.OnLoad
                        bi.EndInit()
                    End Using
                End Using
                ' Freezing makes the image usable on the UI thread although it was built on the
                ' pool thread in CreateCameraSupportedList.
                bi.Freeze()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                Return bi
            Catch ex As Exception
                Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Mirrors a camera's new state into every map except the selected one, or into all maps when
    ''' none is selected. CameraId matching is case-sensitive here.
    ''' </summary>
    Public Sub HandleCameraChangeStatusInMap(ByVal cameraId As String, status As Boolean)
        If MaplocationItemList IsNot Nothing Then
            For Each mapItem In MaplocationItemList
                If MapItemSelected Is Nothing OrElse Not mapItem.MapItemID.Equals(MapItemSelected.MapItemID) Then
                    For Each cameraitem In mapItem.CameraItems
                        If cameraitem.CameraId.Equals(cameraId) Then
                            cameraitem.IsChecked = status
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors a map-side change into the camera tree, matching CameraId case-insensitively, unlike
    ''' the map-side update.
    ''' </summary>
    Public Sub HandleCameraChangeStatusInCameraTree(ByVal cameraId As String, status As Boolean)
        If CameraInfoList IsNot Nothing Then
            For Each camera In CameraInfoList
                If camera.CameraId.ToLower.Equals(cameraId.ToLower) Then
                    ' IsNotUpdateCameraInMapFlag is held True only while IsChecked changes,
                    ' marking this change as coming from the map side.
                    camera.IsNotUpdateCameraInMapFlag = True
                    camera.IsChecked = status
                    camera.IsNotUpdateCameraInMapFlag = False
                End If
            Next
        End If

    End Sub

#Region "Handle change selection for status item"

    ''' <summary>
    ''' Applies the status choice to IsCheckedAll, matched by resource text; a name that matches
    ''' neither entry changes nothing. The guard keeps the resulting sync in SetSelectionAllCamera
    ''' from running this again.
    ''' </summary>
    Private Sub SelectionChangeStatusAllCamera()
        If StatusItemSelected IsNot Nothing Then
            IsUpdateStatusAllCamera = False
            Select Case StatusItemSelected.Name
                Case My.Resources.DisplayTextSelectAllCamera
                    IsCheckedAll = True
                Case My.Resources.DisplayTextDeselectAllCamera
                    IsCheckedAll = False
            End Select
            IsUpdateStatusAllCamera = True
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Disposes, clears and nulls the remaining collections and selections. Each setter used here
    ''' also raises its change notification, and clearing MapItemSelected raises
    ''' OnHandleSelectedMapItem with Nothing.
    ''' </summary>
    Private Sub ReleaseMemoryProperties()
        If _CameraAvailableList IsNot Nothing Then
            For Each item As CameraViewModel In _CameraAvailableList
                item.Dispose()
            Next
            _CameraAvailableList.Clear()
            _CameraAvailableList = Nothing
        End If
        If Servers IsNot Nothing Then
            For Each item In Servers
                item.Dispose()
            Next
            Servers.Clear()
            Servers = Nothing
        End If
        If MaplocationItemList IsNot Nothing Then
            For Each item In MaplocationItemList
                item.Dispose()
            Next
            MaplocationItemList.Clear()
            MaplocationItemList = Nothing
        End If
        If MapItemSelected IsNot Nothing Then
            MapItemSelected.Dispose()
            MapItemSelected = Nothing
        End If
        AvailableCameraText = Nothing
        If StatusAllCameraItems IsNot Nothing Then
            For Each item In StatusAllCameraItems
                item.Dispose()
            Next
            StatusAllCameraItems.Clear()
            StatusAllCameraItems = Nothing
        End If
        ' The guard is True at this point, so setting Nothing goes into
        ' SelectionChangeStatusAllCamera, which returns at once for a Nothing selection.
        If StatusItemSelected IsNot Nothing Then
            StatusItemSelected.Dispose()
            StatusItemSelected = Nothing
        End If
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Runs only once; later calls do nothing because _DisposedValue is set at the end.
        If Not _DisposedValue Then
            If disposing Then
                ' Handlers are removed before each item is disposed, so this object is no longer
                ' referenced from the items' events.
                If SupportedCameraList IsNot Nothing Then
                    For Each item In SupportedCameraList
                        RemoveHandler item.OnHandleAllCameraChecked, AddressOf AllCameraChecked
                        RemoveHandler item.OnHandleSupportedCameraChecked, AddressOf SupportedCameraChecked
                        RemoveHandler item.OnHandleSetDislayNumberCameraSelect, AddressOf SetDisplayNumberCameraSelect
                        item.Dispose()
                    Next
                    SupportedCameraList.Clear()
                    SupportedCameraList = Nothing
                End If
                If CameraInfoList IsNot Nothing Then
                    For Each camera In CameraInfoList
                        RemoveHandler camera.OnHandleSupportedCameraChecked, AddressOf SupportedCameraChecked
                        RemoveHandler camera.OnHandleMapCameraItemChecked, AddressOf MapCameraItemChecked
                        camera.Dispose()
                    Next
                    CameraInfoList.Clear()
                    CameraInfoList = Nothing
                End If
                ' Runs after the filter items and the camera tree are gone, for the collections
                ' that have no handlers to remove.
                ReleaseMemoryProperties()
            End If
        End If
        _DisposedValue = True
    End Sub
    ''' <summary>
    ''' Standard dispose pattern: managed cleanup, then no finalizer run for this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
