' Lets the user tick which configured AI server connections to use, and builds server and camera
' trees from server-info results for those connections. The constructor fills a checkable
' collection from the plugin configuration, passing True for each entry. AIServerSelect reads back
' the ticked entries, and IsSelectAll writes one value to every entry. GetServerInfos makes a
' single camera-list request for all collected server IDs. It then passes each server through
' HandleServerConnected and CreateCameraListByServerConnected, which keep only cameras that
' GetCameraInfo can match by IP. The fields _CameraItem and _ServerItemModel hold objects still
' being built, and Dispose releases whichever of them remains set.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Net.Sockets
Imports System.Net
Imports System.Linq
Imports MediaControl
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Public Class ServerSelectViewModel
    Implements INotifyPropertyChanged, IDisposable
    Private _CameraItem As CameraViewModel
    Private _ServerItemModel As ServerViewModel
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public ReadOnly Property AIServerSelect As List(Of AIServerConnection)
        Get
            Dim result As New List(Of AIServerConnection)
            ' Builds a new list on every read by unwrapping the DataItem of each checked wrapper.
            ' ToList gives an empty list rather than Nothing when nothing is ticked, so callers
            ' get an empty result in that case.
            Dim selectedList As List(Of CheckWrapper(Of AIServerConnection)) = Items.Where(Function(x) x.IsChecked = True).ToList
            If Not selectedList Is Nothing Then
                For Each item As CheckWrapper(Of AIServerConnection) In selectedList
                    result.Add(item.DataItem)
                Next
            End If
            Return result
        End Get
    End Property
    Private _Items As CheckableObservableCollection(Of AIServerConnection)
    Public Property Items As CheckableObservableCollection(Of AIServerConnection)
        Get
            Return _Items
        End Get
        Set(value As CheckableObservableCollection(Of AIServerConnection))
            _Items = value
            OnPropertyChanged("Items")
        End Set
    End Property
    ''' <summary>
    ''' Starts True to match the True passed for every entry the constructor adds.
    ''' </summary>
    Private _IsSelectAll As Boolean = True
    Public Property IsSelectAll As Boolean
        Get
            Return _IsSelectAll
        End Get
        Set(value As Boolean)
            ' The change notification is raised before the loop. The loop then overwrites every
            ' wrapper's IsChecked, so individual ticks are lost whenever this property is set.
            _IsSelectAll = value
            OnPropertyChanged("IsSelectAll")
            For Each item As CheckWrapper(Of AIServerConnection) In Items
                item.IsChecked = value
            Next
        End Set
    End Property
    Private _Cameras As List(Of CameraViewModel)
    Public Property Cameras As List(Of CameraViewModel)
        Get
            Return _Cameras
        End Get
        Set(value As List(Of CameraViewModel))
            _Cameras = value
            OnPropertyChanged("Cameras")
        End Set
    End Property
    Private _WindowScreenType As Constants.PluginWorkspaceType
    Public Property WindowScreenType As Constants.PluginWorkspaceType
        Get
            Return _WindowScreenType
        End Get
        Set(value As Constants.PluginWorkspaceType)
            _WindowScreenType = value
            OnPropertyChanged("WindowScreenType")
        End Set
    End Property
    ''' <summary>
    ''' Raises no change notification. Once set, even to an empty list, GetCameraInfo searches only
    ''' this list and never asks ASM300Service.
    ''' </summary>
    Private _ASM300Cameras As List(Of ASM300Camera)
    Public Property ASM300Cameras As List(Of ASM300Camera)
        Get
            Return _ASM300Cameras
        End Get
        Set(value As List(Of ASM300Camera))
            _ASM300Cameras = value
        End Set
    End Property

    ''' <summary>
    ''' Entries that are Nothing are skipped. If reading the configuration throws, the exception is
    ''' logged and the collection may be partly filled or never created.
    ''' </summary>
    Public Sub New()
        Try
            Dim serversCollections = PluginConfigUtils.AIServerConnections
            Items = New CheckableObservableCollection(Of AIServerConnection)
            If serversCollections IsNot Nothing Then
                For Each item As AIServerConnection In serversCollections
                    If item IsNot Nothing Then
                        Items.AddItem(item, True)
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Returns at the first camera whose Capability list holds an element exactly equal to the
    ''' lower-cased Face system type name. The result variable is returned only when no camera
    ''' matches. A camera with a Nothing Capability makes the loop throw, and the caller's handler
    ''' logs it.
    ''' </summary>
    Private Function CheckServerHasCameraSupportFace(ByVal CameraServers As ObservableCollection(Of ServerViewModel)) As Boolean
        Dim result As Boolean = False
        For Each item As ServerViewModel In CameraServers
            For Each itemCamera As CameraViewModel In item.CameraInfo
                If itemCamera.Capability.Contains(SystemType.Face.ToString.ToLower) Then
                    Return True
                End If
            Next
        Next
        Return result
    End Function
    Public Function GetServerInfos(ByVal ServerInfoResultList As List(Of ServerInfoResult)) As ObservableCollection(Of ServerViewModel)
        Dim serverInfos As New ObservableCollection(Of ServerViewModel)
        Try
            ' First pass: gathers every non-Nothing server ID across all results into one request,
            ' so the camera list is fetched once rather than once per server.
            Dim itemValue As New CameraInfoRequest
            Dim srvIdList As New List(Of String)
            For Each ItemServerInfor As ServerInfoResult In ServerInfoResultList
                For Each item As ServerItemResult In ItemServerInfor.SrvIdList
                    If Not item.ServerId Is Nothing Then
                        srvIdList.Add(item.ServerId)
                    End If
                Next
            Next
            itemValue.SrvId = srvIdList.ToList
            Dim cameraInfos = RequestAPI.GetInstance.GetCameraList(itemValue)
            If cameraInfos Is Nothing OrElse cameraInfos.ResultBody Is Nothing OrElse cameraInfos.ResultBody.SystemTypeList Is Nothing OrElse cameraInfos.ResultBody.SystemTypeList.Count < 0 Then
                Return serverInfos
            End If
            ' The field keeps the last server built and not returned so Dispose can release it.
            _ServerItemModel = Nothing
            ' Second pass: builds one view model per server item, including items whose ServerId
            ' is Nothing. For those items the ID comparison in HandleServerConnected throws. Any
            ' exception lands in the handler below, which discards every server built so far and
            ' returns an empty collection.
            For Each ItemServerInfor As ServerInfoResult In ServerInfoResultList
                For Each item As ServerItemResult In ItemServerInfor.SrvIdList
                    _ServerItemModel = New ServerViewModel With {
                        .ServerId = item.ServerId,
                        .ServerName = item.Hostname,
                        .IsExpanded = True
                        }
                    If _ServerItemModel IsNot Nothing Then
                        HandleServerConnected(item, cameraInfos, _ServerItemModel)
                        ' Servers left with no usable cameras are dropped. For example, a server
                        ' whose cameras are all disabled or unmatched by IP never reaches the
                        ' returned collection.
                        If _ServerItemModel.CameraInfo IsNot Nothing AndAlso _ServerItemModel.CameraInfo.Count > 0 Then
                            serverInfos.Add(_ServerItemModel)
                            _ServerItemModel = Nothing
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            serverInfos = New ObservableCollection(Of ServerViewModel)
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return serverInfos
    End Function
    ''' <summary>
    ''' Marks the model connected before looking at cameras. For each system type in the response it
    ''' keeps the entries whose SrvId equals this server's ID, ignoring case. Each matching system
    ''' type assigns a fresh CameraInfo, so the last match wins. If two system types both list
    ''' server S1, S1 ends with only the cameras from the later one, not the two sets merged.
    ''' </summary>
    Private Sub HandleServerConnected(ByVal serverItemResult As ServerItemResult, ByVal cameraInfoResponse As CameraInfoResponse, ByRef serverItemModel As ServerViewModel)
        serverItemModel.IsConnected = True
        For Each ItemCameraSystemType As CameraSystemType In cameraInfoResponse.ResultBody.SystemTypeList
            Dim SrvIdItemList As List(Of SrvIdItem) = ItemCameraSystemType.SrvIdList.Where(Function(x)
                                                                                               Return x.SrvId.ToLower.Equals(serverItemResult.ServerId.ToLower())
                                                                                           End Function).ToList()
            If Not SrvIdItemList Is Nothing AndAlso SrvIdItemList.Count > 0 Then
                Dim CamerasInfoItemList As New List(Of CameraViewModel)
                CamerasInfoItemList.AddRange(CreateCameraListByServerConnected(SrvIdItemList, serverItemResult))
                serverItemModel.CameraInfo = New ObservableCollection(Of CameraViewModel)(CamerasInfoItemList)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Flattens the cameras of the matched entries into view models. It returns Nothing if an
    ''' unexpected exception occurs, and AddRange in HandleServerConnected rejects Nothing with an
    ''' ArgumentNullException, which GetServerInfos then handles.
    ''' </summary>
    Private Function CreateCameraListByServerConnected(ByVal srvIdItemList As List(Of SrvIdItem), serverItemResult As ServerItemResult) As List(Of CameraViewModel)
        Dim cameraViewModels As New List(Of CameraViewModel)
        _CameraItem = Nothing
        Try
            For Each ItemCamerasInfo As SrvIdItem In srvIdItemList
                For Each item As CamerasInfoItem In ItemCamerasInfo.Cameras
                    ' The comparison is exact and case-sensitive. "false" skips the camera, but
                    ' "False", Nothing or any other text lets it through.
                    If "false".Equals(item.IsEnabled) Then
                        Continue For
                    End If
                    _CameraItem = New CameraViewModel
                    _CameraItem.CameraName = item.CameraName
                    _CameraItem.CameraId = item.CameraId
                    _CameraItem.SrvId = serverItemResult.ServerId
                    _CameraItem.CameraIP = item.CameraIP
                    _CameraItem.CameraModel = item.CameraModel
                    _CameraItem.HTTPPort = item.HTTPPort
                    _CameraItem.MetaProtocol = item.MetaProtocol
                    _CameraItem.Username = item.Username
                    If item.AICapability IsNot Nothing AndAlso item.AICapability.Count > 0 Then
                        ' Replaces the substring in every capability string, so "peopleAreaCount"
                        ' becomes "peopleCount". The source item's list is reassigned too, so the
                        ' renamed list is what Capability receives.
                        item.AICapability = item.AICapability.Select(Function(x) x.Replace("peopleAreaCount", "peopleCount")).ToList()
                    End If
                    _CameraItem.Capability = item.AICapability
                    _CameraItem.NXRChannel = item.NXRChannel
                    _CameraItem.NXRIpAddr = item.NXRIPAddr
                    _CameraItem.NXRPort = item.NXRPort
                    _CameraItem.NXRUsername = item.NXRUsername
                    _CameraItem.NXRPassword = item.NXRPassword
                    _CameraItem.NotificationPort = item.NotificationPort
                    _CameraItem.SetCapabilityName(PluginWorkspaceType.EventMonitor)
                    Try
                        Dim objCamera = GetCameraInfo(item.CameraIP)
                        If Not objCamera Is Nothing Then
                            ' CameraID comes from the AI server's item, while the other fields
                            ' come from the matched camera record. The member access here is
                            ' late-bound because GetCameraInfo returns Object.
                            _CameraItem.Camera = New AICameraInfo With {.CameraID = item.CameraId, .CameraIP = objCamera.IPAddress.ToString, .CameraName = objCamera.CameraName, .ChannelID = objCamera.ChannelID, .EquipmentIP = objCamera.EquipmentIP, .EquipmentName = objCamera.EquipmentName, .EquipmentType = objCamera.EquipmentType, .EquipmentID = objCamera.EquipmentID}
                        End If
                    Catch ex As Exception
                        Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                    End Try
                    ' A camera whose IP lookup found nothing, or whose lookup threw and was logged
                    ' above, is left out of the result.
                    If Not _CameraItem.Camera Is Nothing Then
                        cameraViewModels.Add(_CameraItem)
                    End If
                Next
            Next
        Catch ex As Exception
            cameraViewModels = Nothing
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            ' Runs on every exit path, so after this method returns the field no longer refers to
            ' a camera built here.
            If _CameraItem IsNot Nothing Then
                _CameraItem = Nothing
            End If
        End Try
        Return cameraViewModels
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns Object. An empty or Nothing IP returns Nothing
    ''' straight away. Otherwise it gives the first camera whose IPAddress.Equals accepts the given
    ''' text, or Nothing if none does.
    ''' </summary>
    Public Function GetCameraInfo(ByVal cameraIp As String)
        If String.IsNullOrEmpty(cameraIp) Then
            Return Nothing
        End If
        If ASM300Cameras IsNot Nothing Then

            Return ASM300Cameras.FirstOrDefault(Function(a)
                                                    Return a.IPAddress.Equals(cameraIp)
                                                End Function)
        End If
        Return ASM300Service.GetCameras.FirstOrDefault(Function(a)
                                                           Return a.IPAddress.Equals(cameraIp)
                                                       End Function)
    End Function
    ''' <summary>
    ''' Each field is cleared after disposal, so a second call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _CameraItem IsNot Nothing Then
            _CameraItem.Dispose()
            _CameraItem = Nothing
        End If
        If _ServerItemModel IsNot Nothing Then
            _ServerItemModel.Dispose()
            _ServerItemModel = Nothing
        End If
    End Sub
    ''' <summary>
    ''' An Async Sub, so callers cannot await it or see its failures; exceptions are only logged.
    ''' Servers are probed one after another, and a server is kept only if one of its cameras
    ''' reports the Face capability. After the loop, the setting cached under
    ''' "CurrentAIServerConnecting" is passed back to InitAIServerConnection.
    ''' </summary>
    Private Async Sub GetPluginAIConnectionSetting()
        Try
            Dim serversCollections = PluginConfigUtils.AIServerConnections
            Items = New CheckableObservableCollection(Of AIServerConnection)
            If serversCollections IsNot Nothing Then
                For Each item As AIServerConnection In serversCollections
                    ' Each await switches the connection through GetListCamera before the next
                    ' server is probed, so the servers are never queried in parallel.
                    Dim ServerFaceViewModels As ObservableCollection(Of ServerViewModel) = Await GetListCamera(item)
                    Dim isCheckServer As Boolean = CheckServerHasCameraSupportFace(ServerFaceViewModels)
                    If item IsNot Nothing AndAlso isCheckServer Then
                        Items.AddItem(item, True)
                    End If
                Next
            End If
            Dim aiConnectionSetting = PluginCacheProvider.Get(Of AIConnectionSetting)("CurrentAIServerConnecting")
            Await ResponseWrapper.InitAIServerConnection(aiConnectionSetting)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Async Function GetListCamera(ByVal server As AIServerConnection) As Task(Of ObservableCollection(Of ServerViewModel))
        Dim serverInfos As New ObservableCollection(Of ServerViewModel)
        ' Only a successful InitAIServerConnection leads to a server-list request. On failure, or
        ' when the response lacks a SystemTypeList, an empty collection is returned.
        If Await ResponseWrapper.InitAIServerConnection(server.AIServer) Then
            Dim serverInfoResponse = RequestAPI.GetInstance().GetServersList(New ServerInfoRequest())
            If serverInfoResponse Is Nothing OrElse serverInfoResponse.ResultBody Is Nothing OrElse serverInfoResponse.ResultBody.SystemTypeList Is Nothing Then
                Return serverInfos
            End If
            serverInfos = GetServerInfos(serverInfoResponse.ResultBody.SystemTypeList)
        End If
        Return serverInfos
    End Function

End Class
