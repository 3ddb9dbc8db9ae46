' Loads and holds what the AI plugin's screens need from the AI server and the host video system.
' From that data it builds camera lists, map locations, app-support flags and watchlist
' permissions. OnRequestGetServers drives the flow: it retries GetSystemInfoAIServer, caches the
' host's ASM300 cameras, then fetches the AI servers and their cameras and flattens them into
' CameraServerItem.CameraInfoList. Map locations and LoadAuth come after that because both read
' that camera list. Much of the state is Shared, so all instances read and overwrite the same
' server data, and static changes are announced through StaticPropertyChanged.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Threading

Public Class AIPluginViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Last camera model built by CreateCameraListByServerConnected; the same object is also in the
    ''' list that method returns.
    ''' </summary>
    Private _CameraItem As CameraViewModel
    ''' <summary>
    ''' Last server model built by GetServerInfos; apart from that method only Dispose reads it.
    ''' </summary>
    Private _ServerItemModel As ServerViewModel
    ''' <summary>
    ''' Last map model built by GetMapLocationList, also held in the map list it publishes; Dispose
    ''' releases it.
    ''' </summary>
    Private _MapLocationItem As MapItemViewModel
    ''' <summary>
    ''' Screen the servers were requested for. OnRequestGetServers sets it before any camera list is
    ''' built, and CreateCameraListByServerConnected reads it to filter cameras and to name
    ''' capabilities.
    ''' </summary>
    Private _PluginScreenType As Constants.PluginWorkspaceType

    ''' <summary>
    ''' Raised only through OnPropertyChanged; the auto-implemented properties of this class do not
    ''' raise it themselves.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Shared counterpart of PropertyChanged, raised with a Nothing sender. WPF bindings use an
    ''' event with this name and signature to track changes to static properties such as
    ''' HasNotificationNewerVersion.
    ''' </summary>
    Public Shared Event StaticPropertyChanged As PropertyChangedEventHandler

    ''' <summary>
    ''' Both callers shown pass the property name explicitly; CallerMemberName fills it in only when
    ''' the argument is omitted.
    ''' </summary>
    Private Shared Sub OnStaticPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional name As String = Nothing)
        RaiseEvent StaticPropertyChanged(Nothing, New PropertyChangedEventArgs(name))
    End Sub

    Public Property CurrentLoginUser As String
    ''' <summary>
    ''' Must be set before OnRequestGetServers runs. That method replaces or refills its Servers,
    ''' CameraInfoList and MaplocationItemList, and the camera lookups below search CameraInfoList.
    ''' </summary>
    Public Property CameraServerItem As CameraSearchViewModel
    Public Property AlarmTypes As List(Of AlarmType)
    Public Property BestShotTypes As List(Of BestShotType)
    ''' <summary>
    ''' Shared and cleared in place by InitializeFaceCategoryList, so any code holding this list
    ''' sees the new categories.
    ''' </summary>
    Public Shared Property FaceCategorys As List(Of String)
    ''' <summary>
    ''' Countries offered by the licence-plate screens (ValueText the country code, DisplayText its
    ''' name), from the AI server's LPR app data (GetAIAppData).
    ''' </summary>
    Public Shared Property Countries As List(Of DataItem)
    ''' <summary>
    ''' The vehicle brands of the AI server's LPR app data, each with its models; AIAppDataChanged
    ''' hands a new list to the open LPR filters.
    ''' </summary>
    Public Shared Property AppDataItems As List(Of DataItem)
    ''' <summary>
    ''' Raised by GetAIAppData with the brand list and LPRDataType.Brand each time the AI server
    ''' returns app data items.
    ''' </summary>
    Public Shared Event AIAppDataChanged As LPRParam.DataLPRItem
    Public Shared FlagShowNotice As Boolean
    ''' <summary>
    ''' Maps from GetAllMapLocationFromASM, each with its camera items; GetMapLocationList turns
    ''' them into the list offered to the user.
    ''' </summary>
    Public Shared Property MapLocations As List(Of AIMapInfo)
    ''' <summary>
    ''' Set by LoadAuth. Each of these three is True only when the user has that permission and some
    ''' loaded camera offers the matching AI capability.
    ''' </summary>
    Public Property HasFacewatchlistPermission As Boolean
    Public Property HasPeoplewatchlistPermission As Boolean
    Public Property HasVehiclewatchlistPermission As Boolean

    ''' <summary>
    ''' Both are set from the last successful system-info answer. OnRequestGetServers stops unless
    ''' Destination is "g", in any letter case.
    ''' </summary>
    Public Shared OSInfo As OSInfo
    Public Shared Destination As String
    ''' <summary>
    ''' Host camera list cached by OnRequestGetServers. GetCameraInfo searches it, and fetches a
    ''' fresh list from ASM300Service when it is Nothing.
    ''' </summary>
    Public Property ASM300Cameras As List(Of ASM300Camera)
    ''' <summary>
    ''' Recomputed by CollectSupportedApp on each successful system-info answer.
    ''' </summary>
    Public Shared IsFaceAppSupported As Boolean
    Public Shared IsPeopleAppSupported As Boolean
    Public Shared IsVehicleAppSupported As Boolean

    ''' <summary>
    ''' Version overview from SettingNotificationUpgradeVersion; Nothing when no connected server
    ''' was found or the version check failed.
    ''' </summary>
    Public Shared Property VersionSettingItem As VersionSettingItem
    ''' <summary>
    ''' The people, vehicle and LPR attributes in use, as last saved by AttributeSettingViewModel.SaveData;
    ''' Nothing until then.
    ''' </summary>
    Public Shared Property AttributeSettings As List(Of AttributeSettingItem)
    ''' <summary>
    ''' The licence-plate watchlists of the AI server as the event monitor's LPR filter last loaded
    ''' them (SectionLPRAlarmViewModel.CreateLPRAlarmEvent); LPR alarm items take their list name and
    ''' plate group from here. Nothing until the filter is first opened.
    ''' </summary>
    Public Shared Property LPRAlarmEventItems As ObservableCollection(Of AlarmEventItem)

    ''' <summary>
    ''' The setter raises StaticPropertyChanged on every assignment, even when the value is
    ''' unchanged.
    ''' </summary>
    Public Shared Property HasNotificationNewerVersion As Boolean
        Get
            Return _HasNotificationNewerVersion
        End Get
        Set
            _HasNotificationNewerVersion = Value
            OnStaticPropertyChanged("HasNotificationNewerVersion")
        End Set
    End Property
    Private Shared _HasNotificationNewerVersion As Boolean
    ''' <summary>
    ''' Set True once the published version list could be requested without an exception, and False
    ''' when the version check throws.
    ''' </summary>
    Public Shared Property HasInternetConnection As Boolean
        Get
            Return _HasInternetConnection
        End Get
        Set
            _HasInternetConnection = Value
            OnStaticPropertyChanged("HasInternetConnection")
        End Set
    End Property
    Private Shared _HasInternetConnection As Boolean

    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Returns True only when the status is the exact text "true" and a result body is present; any
    ''' other answer, or an exception, yields False. The steps run in this order because each reads
    ''' what the one before stored: face categories come from AlarmTypes, supported apps from
    ''' BestShotTypes. An exception from GetAIAppData is logged and yields False, but the values
    ''' assigned before it stay updated.
    ''' </summary>
    Public Function GetSystemInfoAIServer() As Boolean
        Try
            Dim response = RequestAPI.GetInstance().GetSystemInfo()
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                If response.ResultBody IsNot Nothing Then
                    ' BestShotTypes is replaced only when the answer also carries alarm types;
                    ' otherwise both keep their earlier values.
                    If response.ResultBody.AlarmTypeList IsNot Nothing Then
                        AlarmTypes = response.ResultBody.AlarmTypeList
                        BestShotTypes = response.ResultBody.BestshotTypeList
                    End If
                    OSInfo = response.ResultBody.OSInfo
                    Destination = response.ResultBody.Destination

                    InitializeFaceCategoryList()
                    CollectSupportedApp()
                    ' Shared result; for a non-admin user this is an empty item.
                    VersionSettingItem = SettingNotificationUpgradeVersion()
                    GetAIAppData()
                Else
                    Return False
                End If
                Return True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the AI server's LPR app data: the country codes become Countries, and the brands (with
    ''' their models) become AppDataItems and reach every open LPR filter through AIAppDataChanged.
    ''' Without an answer both keep what they held.
    ''' </summary>
    Private Sub GetAIAppData()
        ' Requests only the LPR section. Exceptions are not caught here and reach the catch in
        ' GetSystemInfoAIServer.
        Dim response = RequestAPI.GetInstance().GetAIAppData(New AIAppRequest With {.SectionLPR = New AIAppSectionLPR()})
        If response Is Nothing OrElse response.ResultBody Is Nothing Then
            Exit Sub
        End If
        If response.ResultBody.AIAppDataResponseItem IsNot Nothing AndAlso response.ResultBody.AIAppDataResponseItem.Countries IsNot Nothing Then
            ' Each code becomes one entry, with the code as ValueText and the text from
            ' CountryName as DisplayText.
            Countries = response.ResultBody.AIAppDataResponseItem.Countries.Select(Function(code) New DataItem With {.ValueText = code, .DisplayText = CountryName(code)}).ToList()
        End If
        If response.ResultBody.AppDataItems IsNot Nothing Then
            AppDataItems = response.ResultBody.AppDataItems
            ' Raised after the assignment, so handlers can also read AppDataItems.
            RaiseEvent AIAppDataChanged(AppDataItems, Constants.LPRDataType.Brand)
        End If
    End Sub

    ''' <summary>
    ''' The country's name in the user's language; a code .NET does not know is shown as it is.
    ''' </summary>
    Private Shared Function CountryName(code As String) As String
        Try
            Return New Globalization.RegionInfo(code).DisplayName
        Catch ex As ArgumentException
            Return code
        End Try
    End Function

    ''' <summary>
    ''' All three flags are reset first, so an app the server no longer lists stops being reported.
    ''' Each best-shot section is compared with the lower-cased enum names, such as "face".
    ''' </summary>
    Private Sub CollectSupportedApp()
        IsFaceAppSupported = False
        IsPeopleAppSupported = False
        IsVehicleAppSupported = False

        ' With no best-shot types, all three apps stay unsupported.
        If BestShotTypes Is Nothing Then Return
        For Each item In BestShotTypes
            Dim section = item.Section
            If section = Constants.SystemType.Face.ToString().ToLower() Then
                IsFaceAppSupported = True
            ElseIf section = Constants.SystemType.People.ToString().ToLower() Then
                IsPeopleAppSupported = True
            ElseIf section = Constants.SystemType.Vehicle.ToString().ToLower() Then
                IsVehicleAppSupported = True
            End If
        Next
    End Sub


    Private Sub InitializeFaceCategoryList()
        If FaceCategorys Is Nothing Then
            FaceCategorys = New List(Of String)
        End If

        ' Clears the existing list rather than replacing it, so the shared reference stays valid.
        FaceCategorys.Clear()

        If AlarmTypes IsNot Nothing Then
            For Each alarm In AlarmTypes
                ' Only alarm types whose section equals the lower-cased Face name contribute.
                ' Empty or Nothing names are dropped; duplicates are kept.
                If (alarm.Section.Equals(Constants.SystemType.Face.ToString().ToLower())) Then
                    For Each category In alarm.AlarmTypeNames
                        If Not String.IsNullOrEmpty(category) Then
                            FaceCategorys.Add(category)
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole load for one workspace. Each step depends on the state left by the one before
    ''' it. Any exception is logged and ends the load, keeping whatever was assigned up to that
    ''' point.
    ''' </summary>
    Public Overridable Sub OnRequestGetServers(pluginWorkspaceType As Constants.PluginWorkspaceType)
        Dim serversResponse As ServerInfoResponse = Nothing
        Dim numberOfRequestSystemInfoFirst As Integer = 0
        Dim result As Boolean = False
        Try
            ' Stored before any camera list is built, because CreateCameraListByServerConnected
            ' filters by it.
            _PluginScreenType = pluginWorkspaceType

            ' Allows up to four attempts: the counter is 0, 1, 2 and 3 before each call, and the
            ' loop stops once it passes 3 or a call succeeds.
            Do Until result OrElse numberOfRequestSystemInfoFirst > 3
                result = GetSystemInfoAIServer()
                numberOfRequestSystemInfoFirst += 1
            Loop

            If Not result Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Exit Sub
            End If

            ' A Nothing Destination throws here and ends in the catch, which only logs and shows
            ' no message box.
            If Not "g".Equals(Destination.ToLower()) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Exit Sub
            End If

            ' Cached before the camera lists are built, so GetCameraInfo matches every AI camera
            ' against one host list instead of fetching it per camera.
            ASM300Cameras = ASM300Service.GetCameras()

            serversResponse = RequestAPI.GetInstance().GetServersList(New ServerInfoRequest())

            ' When the server list is missing, the earlier Servers, CameraInfoList and map list
            ' stay as they were.
            If serversResponse Is Nothing OrElse serversResponse.ResultBody Is Nothing _
                        OrElse serversResponse.ResultBody.SystemTypeList Is Nothing Then
                Exit Sub
            End If

            CameraServerItem.Servers = GetServerInfos(serversResponse.ResultBody.SystemTypeList)

            If CameraServerItem.Servers IsNot Nothing Then
                ' Flattens the cameras of every server into one list; the lookups and map building
                ' below search it.
                CameraServerItem.CameraInfoList.Clear()
                For Each serverItemModel As ServerViewModel In CameraServerItem.Servers
                    For Each cameraItem As CameraViewModel In serverItemModel.CameraInfo
                        CameraServerItem.CameraInfoList.Add(cameraItem)
                    Next
                Next
            End If

            ' Must follow the camera list: map items are kept only when
            ' ConvertMapCameraToCameraInfo finds their camera in CameraInfoList.
            MapLocations = GetAllMapLocationFromASM()
            GetMapLocationList()

            ' ToList passes a copy, so LoadAuth sees the cameras as they were loaded here.
            LoadAuth(CameraServerItem.CameraInfoList.ToList())
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            serversResponse = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds one ServerViewModel per server entry across all system types. Cameras for every
    ''' server come from a single GetCameraList request, and servers that end up with no cameras are
    ''' left out. Any exception yields an empty collection.
    ''' </summary>
    Public Function GetServerInfos(ByVal ServerInfoResultList As List(Of ServerInfoResult))

        Dim listServerModel As New ObservableCollection(Of ServerViewModel)

        Try
            Dim request As New CameraInfoRequest()
            Dim listServerID = New List(Of String)
            _ServerItemModel = Nothing

            ' Server IDs that are Nothing are not requested.
            For Each item As ServerInfoResult In ServerInfoResultList
                For Each objID As ServerItemResult In item.SrvIdList
                    If objID.ServerId IsNot Nothing Then
                        listServerID.Add(objID.ServerId)
                    End If
                Next
            Next

            request.SrvId = listServerID.ToList()
            Dim cameraInfoReponse As CameraInfoResponse = RequestAPI.GetInstance().GetCameraList(request)

            If cameraInfoReponse Is Nothing OrElse cameraInfoReponse.ResultBody Is Nothing _
                            OrElse cameraInfoReponse.ResultBody.SystemTypeList Is Nothing _
                            OrElse cameraInfoReponse.ResultBody.SystemTypeList.Count < 0 Then
                ' Without a camera answer, an empty collection is returned and the caller gets no
                ' servers.
                Return listServerModel
            End If

            ' A server listed under several system types gets one model per listing.
            For Each itemServers As ServerInfoResult In ServerInfoResultList
                For Each subItem As ServerItemResult In itemServers.SrvIdList
                    _ServerItemModel = New ServerViewModel()
                    _ServerItemModel.ServerId = subItem.ServerId
                    _ServerItemModel.ServerName = subItem.Hostname
                    _ServerItemModel.IsExpanded = True

                    If _ServerItemModel IsNot Nothing Then
                        Me.HandleServerConnected(subItem, cameraInfoReponse, _ServerItemModel)

                        If _ServerItemModel.CameraInfo IsNot Nothing AndAlso _ServerItemModel.CameraInfo.Count > 0 Then
                            listServerModel.Add(_ServerItemModel)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            listServerModel = New ObservableCollection(Of ServerViewModel)
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return listServerModel
    End Function

    ''' <summary>
    ''' Marks the server connected even if no cameras are found for it. Server IDs are matched
    ''' without regard to case by lower-casing both sides. Each system type with a match replaces
    ''' CameraInfo, so the last such type wins. For example, if the face type lists two camera
    ''' entries for the server and the vehicle type three, CameraInfo ends up holding what was built
    ''' from the vehicle's three.
    ''' </summary>
    Private Sub HandleServerConnected(serverItem As ServerItemResult, cameraResponse As CameraInfoResponse, ByRef serverItemModel As ServerViewModel)
        serverItemModel.IsConnected = True
        If serverItem.ServerId Is Nothing Then Return

        For Each cameraSysteType As CameraSystemType In cameraResponse.ResultBody.SystemTypeList
            Dim filteredItem As List(Of SrvIdItem) = cameraSysteType.SrvIdList.Where(Function(a) a.SrvId.ToLower().Equals(serverItem.ServerId.ToLower())).ToList()

            If filteredItem IsNot Nothing AndAlso filteredItem.Count > 0 Then
                Dim cameraListModel As New List(Of CameraViewModel)
                cameraListModel.AddRange(CreateCameraListByServerConnected(filteredItem, serverItem))
                serverItemModel.CameraInfo = New ObservableCollection(Of CameraViewModel)(cameraListModel)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns the server's camera entries into view models. A camera is kept only when it is
    ''' enabled, passes the screen filter and matches a host camera through GetCameraInfo, so every
    ''' item returned has Camera set.
    ''' </summary>
    Private Function CreateCameraListByServerConnected(srvIdItemList As List(Of SrvIdItem), serverItem As ServerItemResult) As List(Of CameraViewModel)
        Dim cameraListModel = New List(Of CameraViewModel)
        _CameraItem = Nothing
        Try
            For Each subItem As SrvIdItem In srvIdItemList
                For Each camera As CamerasInfoItem In subItem.Cameras
                    ' Only the recording search screen filters by capability: a camera with no
                    ' capability list, or one naming none of face, people and vehicle, is skipped.
                    ' AndAlso binds tighter than OrElse, so the three Not tests form one group.
                    Select Case _PluginScreenType
                        Case Constants.PluginWorkspaceType.RecordingSearch
                            If camera.AICapability Is Nothing OrElse Not camera.AICapability.Contains(Constants.SystemType.Face.ToString().ToLower()) AndAlso
                                Not camera.AICapability.Contains(Constants.SystemType.People.ToString().ToLower()) AndAlso
                                Not camera.AICapability.Contains(Constants.SystemType.Vehicle.ToString().ToLower()) Then

                                Continue For
                            End If
                    End Select

                    ' Only the exact text "false" disables a camera; Nothing or any other value
                    ' counts as enabled.
                    If Not "false".Equals(camera.IsEnabled) Then
                        _CameraItem = New CameraViewModel()
                        ' Unnamed cameras are listed by their IP.
                        _CameraItem.CameraName = IIf(String.IsNullOrEmpty(camera.CameraName), camera.CameraIP, camera.CameraName)
                        _CameraItem.CameraId = camera.CameraId
                        _CameraItem.SrvId = serverItem.ServerId
                        _CameraItem.CameraIP = camera.CameraIP
                        _CameraItem.CameraModel = camera.CameraModel
                        _CameraItem.HTTPPort = camera.HTTPPort
                        _CameraItem.MetaProtocol = camera.MetaProtocol
                        _CameraItem.Username = camera.Username

                        If camera.AICapability IsNot Nothing AndAlso camera.AICapability.Count > 0 Then
                            ' Renames the peopleAreaCount capability to peopleCount on the
                            ' response's own camera entry, so later readers of that entry also see
                            ' the new name.
                            camera.AICapability = camera.AICapability.Select(Function(x) x.Replace("peopleAreaCount", "peopleCount")).ToList()
                        End If

                        _CameraItem.Capability = camera.AICapability
                        _CameraItem.NXRChannel = camera.NXRChannel
                        _CameraItem.NXRIpAddr = camera.NXRIPAddr
                        _CameraItem.NXRPort = camera.NXRPort
                        _CameraItem.NXRUsername = camera.NXRUsername
                        _CameraItem.NXRPassword = camera.NXRPassword
                        _CameraItem.NotificationPort = camera.NotificationPort

                        ' Called once the fields are filled, with the screen type stored by
                        ' OnRequestGetServers.
                        _CameraItem.SetCapabilityName(_PluginScreenType)

                        Try
                            ' A failed lookup is logged and leaves Camera as Nothing. That drops
                            ' this camera below without stopping the others.
                            Dim cameraInfo = GetCameraInfo(camera.NXRChannel, camera.NXRIPAddr)
                            If Not cameraInfo Is Nothing Then
                                _CameraItem.Camera = New AICameraInfo() With {
                                    .CameraID = camera.CameraId,
                                    .CameraIP = cameraInfo.IPAddress.ToString(),
                                    .CameraName = IIf(String.IsNullOrEmpty(cameraInfo.CameraName), cameraInfo.IPAddress, cameraInfo.CameraName),
                                    .ChannelID = cameraInfo.ChannelID,
                                    .EquipmentIP = cameraInfo.EquipmentIP,
                                    .EquipmentName = cameraInfo.EquipmentName,
                                    .EquipmentType = cameraInfo.EquipmentType,
                                    .EquipmentID = cameraInfo.EquipmentID
                                }
                            End If
                        Catch ex As Exception
                            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        End Try

                        If _CameraItem.Camera IsNot Nothing Then
                            cameraListModel.Add(_CameraItem)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            cameraListModel = Nothing
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return cameraListModel
    End Function
    ''' <summary>
    ''' Converts every host map. If anything throws, the whole result is an empty list rather than
    ''' the maps read so far.
    ''' </summary>
    Public Function GetAllMapLocationFromASM() As List(Of AIMapInfo)
        Dim mapInfoModels = New List(Of AIMapInfo)
        Try
            Dim maps As List(Of FaciltyMap) = ASM300Service.GetMaps()
            If maps IsNot Nothing Then
                For Each mapItem As FaciltyMap In maps
                    Dim mapItemInfo = CreateMapInfoItem(mapItem)
                    mapItemInfo.FacilityMapItems = CreateFaciltyMapInfoItem(mapItem)
                    mapInfoModels.Add(mapItemInfo)
                Next
            End If
        Catch ex As Exception
            mapInfoModels = New List(Of AIMapInfo)
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Return mapInfoModels
    End Function

    ''' <summary>
    ''' FacilityMapItems starts empty, and GetAllMapLocationFromASM replaces it with the converted
    ''' items.
    ''' </summary>
    Private Function CreateMapInfoItem(mapItem As FaciltyMap) As AIMapInfo
        Return New AIMapInfo() With {
                .MapID = mapItem.MapID,
                .MapName = mapItem.Name,
                .MapData = mapItem.MapData,
                .MapImage = mapItem.MapImage,
                .Width = CInt(IIf(mapItem.MapImage IsNot Nothing, mapItem.MapImage.Width, mapItem.Width)),
                .Height = CInt(IIf(mapItem.MapImage IsNot Nothing, mapItem.MapImage.Height, mapItem.Height)),
                .ServerID = mapItem.ServerID,
                .FacilityMapItems = New ArrayList()
            }
    End Function

    ''' <summary>
    ''' Keeps only map items whose channel and camera IP match a loaded AI camera; each kept item
    ''' takes that camera's name. Null items are skipped, and any exception yields an empty list for
    ''' this map.
    ''' </summary>
    Private Function CreateFaciltyMapInfoItem(mapItem As FaciltyMap) As ArrayList
        Dim facilityItems = New ArrayList()
        Try
            For Each item As FacilityMapItem In mapItem.FacilityMapItems
                If item Is Nothing Then
                    Continue For
                End If

                Dim _SelectedCamera = ConvertMapCameraToCameraInfo(item.ChannelId, item.CameraIp)
                If _SelectedCamera IsNot Nothing Then
                    ' LinkId holds the AI camera ID, which GetMapLocationList later looks up in
                    ' CameraInfoList. Direction is always 1, and Data repeats the map ID.
                    Dim _FacilityMapItem = New FacilityMapItemInfo() With {
                                .ItemId = item.ItemID,
                                .LinkId = _SelectedCamera.CameraID,
                                .CameraIp = item.CameraIp,
                                .LinkType = Constants.FacilityMapItemTypes.CameraItem,
                                .Active = True,
                                .FacilityMapId = item.MapID,
                                .Data = item.MapID,
                                .Direction = 1,
                                .Length = item.Length,
                                .Range = item.Range,
                                .X_Percent = item.X_Percent,
                                .Y_Percent = item.Y_Percent,
                                .Name = _SelectedCamera.CameraName
                            }

                    facilityItems.Add(_FacilityMapItem)
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            facilityItems = New ArrayList()
        End Try

        Return facilityItems
    End Function
    ''' <summary>
    ''' Finds the host camera for an NXR channel and equipment IP, returning the first match. The
    ''' channel must be non-empty integer text: "3" is searched for, while "" or "A1" returns
    ''' Nothing at once. When ASM300Cameras is Nothing, a fresh host list is fetched on each call.
    ''' </summary>
    Public Function GetCameraInfo(channelId As String, nxrIp As String)
        Try
            If String.IsNullOrEmpty(channelId) Then
                Return Nothing
            End If

            Dim channelIdInt As Integer
            If Integer.TryParse(channelId, channelIdInt) Then
                If ASM300Cameras IsNot Nothing Then
                    Return ASM300Cameras.FirstOrDefault(Function(a) a.ChannelID = channelId AndAlso a.EquipmentIP.Equals(nxrIp))
                Else
                    Return ASM300Service.GetCameras().FirstOrDefault(Function(a) a.ChannelID = channelId AndAlso a.EquipmentIP.Equals(nxrIp))
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a full camera description from a CameraInfoList entry and its host camera. With
    ''' isAICameraId False, the ID is compared with each entry's host camera ID, so GetCameraInfo
    ''' runs once per entry until one matches. Host data supplies the IP, name and credentials, with
    ''' DispCatalogName filling both model and brand. The AI entry supplies the NXR fields and
    ''' capability. Returns Nothing for an empty ID, an unknown camera or no host match.
    ''' </summary>
    Public Function ConvertToCameraInfo(cameraId As String, Optional isAICameraId As Boolean = True) As AICameraInfo
        If Not String.IsNullOrEmpty(cameraId) Then
            ' The VI playback tab passes the host's camera ID (isAICameraId False), as ConvertToCameraId gives it.
            Dim cameraItem = CameraServerItem.CameraInfoList.FirstOrDefault(Function(a) If(isAICameraId, a.CameraId.Equals(cameraId), CStr(ConvertToCameraId(a.CameraId)) = cameraId))
            If cameraItem IsNot Nothing Then
                Dim cameraInfo = GetCameraInfo(cameraItem.Camera.ChannelID, cameraItem.NXRIpAddr)
                If Not cameraInfo Is Nothing Then
                    Return New AICameraInfo() With {
                                .CameraID = cameraItem.CameraId,
                                .CameraIP = cameraInfo.IPAddress.ToString(),
                                .CameraModel = cameraInfo.DispCatalogName,
                                .CameraBrand = cameraInfo.DispCatalogName,
                                .CameraName = cameraInfo.CameraName,
                                .HTTPPort = cameraInfo.HTTPPort,
                                .Username = cameraInfo.UserName,
                                .Password = cameraInfo.Password,
                                .ChannelID = cameraInfo.ChannelID,
                                .EquipmentIP = cameraInfo.EquipmentIP,
                                .EquipmentName = cameraInfo.EquipmentName,
                                .EquipmentType = cameraInfo.EquipmentType,
                                .EquipmentID = cameraInfo.EquipmentID,
                                .NXRIPAddr = cameraItem.NXRIpAddr,
                                .NXRPort = cameraItem.NXRPort,
                                .NXRChannel = cameraItem.NXRChannel,
                                .NXRUsername = cameraItem.NXRUsername,
                                .NXRPassword = cameraItem.NXRPassword,
                                .Capability = cameraItem.Capability
                            }
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps an AI camera ID to the host's integer camera ID, looking up the host camera by NXR
    ''' channel and IP. A result of 0 means empty input, an unknown camera or no host match.
    ''' </summary>
    Public Function ConvertToCameraId(cameraId As String) As Integer
        If Not String.IsNullOrEmpty(cameraId) Then
            Dim cameraItem = CameraServerItem.CameraInfoList.FirstOrDefault(Function(a) a.CameraId.Equals(cameraId))
            If cameraItem IsNot Nothing Then
                Dim cameraInfo = GetCameraInfo(cameraItem.NXRChannel, cameraItem.NXRIpAddr)
                If Not cameraInfo Is Nothing Then
                    Return cameraInfo.CameraID
                End If
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Resolves a map item from loaded data alone, with no host request. The channel is compared
    ''' with the entry's host camera and the IP with the AI camera's IP; entries built by
    ''' CreateCameraListByServerConnected always have Camera set. Returns Nothing when nothing
    ''' matches or on any exception.
    ''' </summary>
    Public Function ConvertMapCameraToCameraInfo(channelId As String, cameraIp As String) As AICameraInfo
        Try
            If CameraServerItem.CameraInfoList IsNot Nothing Then
                Dim cameraItem = CameraServerItem.CameraInfoList.FirstOrDefault(Function(a) a.Camera.ChannelID.Equals(channelId) AndAlso a.CameraIP.Equals(cameraIp))
                If cameraItem IsNot Nothing Then
                    Return New AICameraInfo() With {
                                .CameraID = cameraItem.CameraId,
                                .CameraIP = cameraItem.CameraIP,
                                .CameraModel = cameraItem.CameraModel,
                                .CameraName = cameraItem.CameraName,
                                .ChannelID = cameraItem.Camera.ChannelID,
                                .EquipmentIP = cameraItem.Camera.EquipmentIP,
                                .EquipmentName = cameraItem.Camera.EquipmentName,
                                .EquipmentType = cameraItem.Camera.EquipmentType,
                                .EquipmentID = cameraItem.Camera.EquipmentID
                            }
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds CameraServerItem.MaplocationItemList from MapLocations, keeping maps the user may
    ''' see that have at least one loaded camera, sorted by name. When MapLocations or the
    ''' map-permission answer is Nothing, the list is left unchanged.
    ''' </summary>
    Public Sub GetMapLocationList()
        _MapLocationItem = Nothing

        Try
            If MapLocations Is Nothing Then
                Return
            End If

            Dim maplocationItems As List(Of MapItemViewModel) = New List(Of MapItemViewModel)
            Dim maps = ASM300Service.GetUserAvailableMapLists()
            If maps IsNot Nothing Then
                For Each mapItem In MapLocations
                    For Each item In maps
                        ' Each entry of the permission answer is checked: one whose Key is True
                        ' admits the map, otherwise the map's numeric ID must be in its Value. Or
                        ' evaluates both sides, so Integer.Parse runs even when Key is True. A
                        ' non-numeric map ID throws, is logged, and leaves the list unchanged.
                        If item.Key Or item.Value.Contains(Integer.Parse(mapItem.MapID)) Then
                            _MapLocationItem = New MapItemViewModel() With {
                                .Name = mapItem.MapName,
                                .MapItemID = mapItem.MapID
                            }

                            For Each mapEntry As FacilityMapItemInfo In mapItem.FacilityMapItems
                                ' Only camera items become entries; facility items with other link
                                ' types are skipped.
                                Select Case mapEntry.LinkType
                                    Case Constants.FacilityMapItemTypes.CameraItem
                                        Dim camera As CameraViewModel = Nothing
                                        If CameraServerItem IsNot Nothing AndAlso CameraServerItem.CameraInfoList IsNot Nothing Then
                                            camera = CameraServerItem.CameraInfoList.FirstOrDefault(Function(a) a.CameraId.Equals(mapEntry.LinkId))
                                        End If
                                        If camera IsNot Nothing Then
                                            Dim cameraItem As MapCameraItem = New MapCameraItem() With {
                                                .CameraId = camera.CameraId,
                                                .CameraName = camera.CameraName,
                                                .ItemID = mapEntry.ItemId,
                                                .SrvIdCamera = camera.SrvId,
                                                .IsChecked = False
                                            }

                                            _MapLocationItem.CameraItems.Add(cameraItem)
                                        End If
                                End Select
                            Next

                            ' Maps with no camera the user can pick are not offered.
                            If _MapLocationItem.CameraItems.Count > 0 Then
                                maplocationItems.Add(_MapLocationItem)
                            End If
                        End If
                    Next
                Next

                CameraServerItem.MaplocationItemList = New ObservableCollection(Of MapItemViewModel)(maplocationItems.OrderBy(Function(a) a.Name).ToList())
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Each watchlist permission needs both the user's right from AuthenticateUser and at least one
    ''' camera whose capability list names that system type. For example, a face right with no
    ''' camera listing "face" gives HasFacewatchlistPermission False.
    ''' </summary>
    Public Sub LoadAuth(cameraInfoList As List(Of CameraViewModel))
        Dim authResult = PluginConfigUtils.AuthenticateUser()

        Dim facePermission = authResult.Item1
        Dim peoplePermission = authResult.Item2
        Dim vehiclePermission = authResult.Item3

        Dim hasFaceOnCamera As Boolean = False
        Dim hasPeopleOnCamera As Boolean = False
        Dim hasVehicleOnCamera As Boolean = False

        If cameraInfoList IsNot Nothing Then
            hasFaceOnCamera = cameraInfoList.Where(Function(a) a.Capability IsNot Nothing AndAlso a.Capability.Contains(Constants.SystemType.Face.ToString().ToLower())).Any()
            hasPeopleOnCamera = cameraInfoList.Where(Function(a) a.Capability IsNot Nothing AndAlso a.Capability.Contains(Constants.SystemType.People.ToString().ToLower())).Any()
            hasVehicleOnCamera = cameraInfoList.Where(Function(a) a.Capability IsNot Nothing AndAlso a.Capability.Contains(Constants.SystemType.Vehicle.ToString().ToLower())).Any()
        End If

        Me.HasFacewatchlistPermission = If(facePermission, hasFaceOnCamera, False)
        Me.HasPeoplewatchlistPermission = If(peoplePermission, hasPeopleOnCamera, False)
        Me.HasVehiclewatchlistPermission = If(vehiclePermission, hasVehicleOnCamera, False)
    End Sub

    ''' <summary>
    ''' For admins, returns the installed and published versions. A non-admin gets an empty
    ''' VersionSettingItem, and the two notice flags keep their values. Nothing is returned when
    ''' AIServerCheck is Nothing or no selected server is connected; if anything throws, it also
    ''' returns Nothing and sets both flags False.
    ''' </summary>
    Public Shared Function SettingNotificationUpgradeVersion() As VersionSettingItem
        Try
            Dim serverVersion = ""
            Dim localVersion = ""
            Dim result As New VersionSettingItem

            If UserPermissionUtils.IsAdminUser() Then
                localVersion = Utilities.GetCurrentServerOfPlugin()

                Dim connectedServerDisplay As AIConnectionSetting = Nothing
                Dim listServerConnection As List(Of AIConnectionSetting) = Nothing
                Dim listServerConnected As List(Of AIServerConnection) = Nothing
                If PluginConfigUtils.AIServerCheck IsNot Nothing Then
                    ' Only servers selected in the connection settings are considered. The first
                    ' whose status text reports a connection supplies the server version.
                    listServerConnected = PluginConfigUtils.AIServerCheck.Where(Function(x) x.IsSelected).ToList()
                    listServerConnection = listServerConnected.Where(Function(x) x.IsSelected).Select(Function(x) x.AIServer).ToList()
                End If

                If listServerConnection Is Nothing Then
                    Return Nothing
                End If

                connectedServerDisplay = listServerConnection.Where(Function(x) x.StatusConnection = "Connected" OrElse x.StatusConnection = "成功").FirstOrDefault()
                Dim selectedServer = listServerConnected.Where(Function(x) x.AIServer.Equals(connectedServerDisplay)).FirstOrDefault()

                If connectedServerDisplay IsNot Nothing Then
                    ' Asks that server directly for its system info; a missing ResultBody throws
                    ' and ends in the catch.
                    serverVersion = RequestAPI.GetSystemInfo(Utilities.GetClientRequest(selectedServer)).ResultBody.MultiAISoftVersion
                Else
                    HasNotificationNewerVersion = False
                    Return Nothing
                End If

                ' Vendor provides update request URL. The registry value LatestVersionUrl names
                ' another address.
                Dim latestVersionUrl = Utilities.VIGetRegistryValue(AppConstant.LatestVersionUrl)
                Dim request_V2 As New HttpWebRequestV2()
                ' Uses the built-in address when the registry value is empty.
                Dim result_V2 = request_V2.GetRequestWithQueryParameter(If(String.IsNullOrEmpty(latestVersionUrl), "https://updates.example/LatestVersion.xml", latestVersionUrl))
                ' Reaching this line means the request returned without an exception.
                HasInternetConnection = True
                ' An empty reply leaves the version fields empty and the notice flag as it was.
                If Not String.IsNullOrEmpty(result_V2) Then
                    Dim latest As LatestVersionItem = ExtractLatestVersionItem(result_V2)
                    Dim packageGlobal = latest.ASM300plugin_global
                    Dim serverGlobal = latest.ActiveGuardserver_ASM300
                    Dim ux100 = latest.ASA100UX
                    Dim ux335 = latest.ASE335WUX

                    Dim hasNewerVersionOfPluginGlobal = False
                    Dim hasNewerVersionOfServerGlobal = False
                    ' Compare package version on cam(in Vi-service folder of NVR) with version provided by vendor. If there is any newer version, notification icon will be showed to alert to user.
                    If Utilities.CompareVersion(localVersion, packageGlobal) Then
                        hasNewerVersionOfPluginGlobal = True
                    End If
                    If Utilities.CompareVersion(serverVersion, serverGlobal) Then
                        hasNewerVersionOfServerGlobal = True
                    End If
                    Utilities.CompareVersion(serverVersion, ux100)
                    Utilities.CompareVersion(localVersion, ux335)

                    ' The installed plugin and server versions are returned with the published
                    ' ones for display.
                    result.ActiveGuardPlugin = localVersion
                    result.ActiveGuardPluginLatest = packageGlobal
                    result.ASA100UXLatest = ux100
                    result.ASE335WUXLatest = ux335
                    result.ActiveGuardserver = serverVersion
                    result.ActiveGuardserverLatest = serverGlobal


                    ' Only the plugin and server comparisons decide the notice.
                    If hasNewerVersionOfPluginGlobal OrElse hasNewerVersionOfServerGlobal Then
                        HasNotificationNewerVersion = True
                    Else
                        HasNotificationNewerVersion = False
                    End If
                End If

            End If

            Return result
        Catch
            HasInternetConnection = False
            HasNotificationNewerVersion = False
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the published version list. XmlResolver is Nothing, so no external DTD or entity is
    ''' fetched while parsing. Values come from the children of the xml_data root, and a missing
    ''' child gives an empty string. Malformed XML or a missing root ends in the catch, which
    ''' returns an empty item.
    ''' </summary>
    Public Shared Function ExtractLatestVersionItem(xmlString As String) As LatestVersionItem
        Try
            Dim xmlDoc = New Xml.XmlDocument()
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(xmlString)
            Dim root As Xml.XmlNode = xmlDoc.DocumentElement.SelectSingleNode("/xml_data")

            Dim result As New LatestVersionItem() With {
                .LastUpdated = GetXMLNodeValue(root, "LastUpdated"),
                .ActiveGuardserver_VMS = GetXMLNodeValue(root, "ActiveGuardserver_VMS"),
                .ActiveGuardserver_ASM300 = GetXMLNodeValue(root, "ActiveGuardserver_ASM300"),
                .VIplugin = GetXMLNodeValue(root, "VIplugin"),
                .Genetecplugin = GetXMLNodeValue(root, "Genetecplugin"),
                .ASM300plugin_global = GetXMLNodeValue(root, "ASM300plugin_global"),
                .ASA100UX = GetXMLNodeValue(root, "ASA100UX"),
                .ASE335WUX = GetXMLNodeValue(root, "ASE335WUX")
            }

            Return result
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return New LatestVersionItem
        End Try
    End Function
    ''' <summary>
    ''' Takes the first node matching nodeName, relative to root, and returns its text; a missing
    ''' node gives String.Empty. root must not be Nothing.
    ''' </summary>
    Public Shared Function GetXMLNodeValue(ByVal root As Xml.XmlNode, ByVal nodeName As String) As String
        Dim detectNode As Xml.XmlNode = root.SelectSingleNode(nodeName)
        If detectNode IsNot Nothing Then
            Return detectNode.InnerText
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs its body once, guarded by _DisposedValue. It disposes only the last server, camera and
    ''' map models this instance built; the Shared lists and CameraServerItem are left as they are.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                If _ServerItemModel IsNot Nothing Then
                    _ServerItemModel.Dispose()
                    _ServerItemModel = Nothing
                End If

                If _CameraItem IsNot Nothing Then
                    _CameraItem.Dispose()
                    _CameraItem = Nothing
                End If

                If _MapLocationItem IsNot Nothing Then
                    _MapLocationItem.Dispose()
                    _MapLocationItem = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
