' Wraps the ASM300 plugin SDK in shared methods for playback, live view, camera images, camera and
' command lists, users and facility maps. Each method logs exceptions through Logger and returns
' Nothing or an empty string instead of throwing. The SDK client is created lazily on first use.
' Camera, equipment, available-camera and command lists are cached in PluginCacheProvider under
' fixed keys, so calls after a successful first load skip the SDK. The user and map methods build
' on GetUsers, GetAvailableCommands and GetCameras, and each Async variant runs its synchronous
' counterpart on a separate task.
Imports System.Drawing
Imports System.Reflection
Imports Newtonsoft.Json


Public Class ASM300Service
    ''' <summary>
    ''' Guards the one-time creation of the shared SDK client stored in Plugin.PluginSDK.
    ''' </summary>
    Private Shared ReadOnly PluginSDKLock As New Object
    Protected Shared ReadOnly Property PluginSDK() As ASM300PluginSDK.PluginSDKAPI
        Get
            ' Double-checked locking: the outer test avoids taking the lock once the client
            ' exists, and the inner test stops two threads that both saw Nothing from each
            ' creating a client.
            If Plugin.PluginSDK Is Nothing Then
                SyncLock PluginSDKLock
                    If Plugin.PluginSDK Is Nothing Then
                        Dim spi As New Plugin
                        ' The client name joins the vendor name and plugin name with an
                        ' underscore, so vendor "V" and name "N" give "V_N". A temporary Plugin
                        ' instance is created only to read these two values.
                        Plugin.PluginSDK = New ASM300PluginSDK.PluginSDKAPI($"{spi.VendorName}_{spi.Name}", spi.VendorName)
                    End If
                End SyncLock
            End If

            Return Plugin.PluginSDK

        End Get
    End Property

    Public Shared Sub Play(cameraId As Integer, playTime As Date)

        Try
            ' Any failure, including one raised while the SDK client is first created, is only
            ' logged, so the caller gets no sign that playback did not start.
            PluginSDK.Play(cameraId, playTime)




        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    Public Shared Sub Live(cameraId As Integer, monitor As Integer)
        Try
            PluginSDK.Live(cameraId, monitor)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' 取得cameras  包含裝置代號,img,ftp port, http port
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetCameras() As List(Of ASM300Camera)

        Try

            ' A cached camera list is returned at once. Later changes to equipment or availability
            ' are not seen until that cache entry is replaced.
            Dim cameras = PluginCacheProvider.Get(Of List(Of ASM300Camera))(key:="ASM300CameraList")
            If cameras IsNot Nothing Then
                Return cameras
            End If

            ' The equipment list and the available camera ids are cached under their own keys, so
            ' rebuilding the camera list can reuse them without calling the SDK again.
            Dim equipments = PluginCacheProvider.Get(Of System.Collections.ObjectModel.Collection(Of ASM300PluginSDK.PluginSDKEquipmentModel))(key:="ASM300EquipmentList")
            If equipments Is Nothing Then
                PluginSDK.GetEquipmentList(equipments)
                PluginCacheProvider.Set(key:="ASM300EquipmentList", data:=equipments)
            End If

            Dim available = PluginCacheProvider.Get(Of System.Collections.ObjectModel.Collection(Of Integer))(key:="ASM300AvailableCameras")
            If available Is Nothing Then
                PluginSDK.GetAvailableCameras(True, available)
                PluginCacheProvider.Set(key:="ASM300AvailableCameras", data:=available)
            End If


            ' If either source list is missing, cameras stays Nothing. That Nothing is then stored
            ' under the camera cache key and returned.
            If equipments IsNot Nothing AndAlso available IsNot Nothing Then
                cameras = New List(Of ASM300Camera)
                For Each eq In equipments
                    ' Only equipment of Camera type contributes entries, and each camera is read
                    ' through the Value of its CameraList entry.
                    If eq.EquipmentType = ELVIVEXPLUGIN.EquipmentType.Camera Then
                        For Each camera In eq.CameraList

                            ' A camera is kept only if its id is in the available list. For
                            ' example, with available ids {3, 5}, a camera with id 4 is skipped.
                            If available.Any(Function(id) id = camera.Value.CameraId) Then
                                ' MacAddress is always blank. CameraName falls back to the IP
                                ' address when the SDK gives no name.
                                cameras.Add(New ASM300Camera With {
                               .GetTarget = camera.Value.GetTarget,
                               .FtpPortNo = camera.Value.FtpPortNo,
                               .HTTPPort = camera.Value.HttpPortNo,
                               .IPAddress = camera.Value.IPAddress,
                               .EncChannelID = camera.Value.EncChannelId,
                               .MacAddress = "",
                               .DispCatalogName = camera.Value.DispCatalogName,
                               .ChannelID = camera.Value.ChannelId,
                               .TimeZone = camera.Value.TimeZone,
                               .CameraName = IIf(String.IsNullOrEmpty(camera.Value.CameraName), camera.Value.IPAddress, camera.Value.CameraName),
                               .CameraID = camera.Value.CameraId,
                               .EquipmentID = eq.EquipmentId,
                               .EquipmentIP = eq.IPAddress,
                               .AIPrivacyGuard = camera.Value.AIPrivacyGuard,
                               .EquipmentType = eq.EquipmentType
                           })
                            End If
                        Next
                    End If
                Next
            End If


            PluginCacheProvider.Set(key:="ASM300CameraList", data:=cameras)
            ' The serialized list is logged only when it is rebuilt, not when it comes from the
            ' cache.
            Logger.WriteInfo($"GetCameras {JsonConvert.SerializeObject(cameras)}")
            Return cameras
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try

    End Function

    Public Shared Function GetImage(cameraId As Integer) As Image

        Try
            Dim image As Image = Nothing
            ' The SDK hands the image back through its argument, so image stays Nothing if nothing
            ' is set.
            PluginSDK.GetImage(cameraId, image)

            Return image

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try

    End Function

    Private Shared Function GetCameraName(cameras As List(Of ASM300Camera), CameraID As Integer) As String

        Try
            ' The first camera with a matching id supplies the name, and an empty string is
            ' returned when none matches.
            Dim cam = cameras.Where(Function(c) c.CameraID = CameraID).FirstOrDefault
            If cam IsNot Nothing Then
                Return cam.CameraName
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            Return String.Empty
        End Try

    End Function

    Public Shared Function GetAvailableCommands() As Collections.ObjectModel.Collection(Of String)

        Try
            ' Uses the same cache-or-fetch pattern as the camera lists, under its own key.
            Dim commands = PluginCacheProvider.Get(Of Collections.ObjectModel.Collection(Of String))(key:="ASM300AvailableCommands")

            If commands Is Nothing Then
                PluginSDK.GetAvailableCommands(commands)
                PluginCacheProvider.Set(key:="ASM300AvailableCommands", data:=commands)
            End If

            Return commands
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

    Public Shared Function CurrentUser() As String

        Try
            ' Returns an empty string both when no user is found and when the lookup fails.
            Dim user = GetCurrentUser()
            If user IsNot Nothing Then
                Return user.UserName
            End If

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' 取得使用者目前角色及權限
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetCurrentUser() As ASM300UserInfo

        Try
            Dim users = GetUsers()
            If users IsNot Nothing Then
                ' Ordering by IsAdmin descending puts True first, so an admin is chosen if any
                ' exists; otherwise the first user is chosen. An empty list leaves user Nothing,
                ' so reading UserName throws, and the exception is logged and Nothing is returned.
                Dim user = users.OrderByDescending(Function(x) x.IsAdmin).FirstOrDefault
                ' Only this returned user carries the available commands; users built in GetUsers
                ' are given Nothing instead.
                Return New ASM300UserInfo(GetAvailableCommands) With {.UserName = user.UserName, .IsAdmin = user.IsAdmin}
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' 取得登入過的角色資料
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetUsers() As List(Of ASM300UserInfo)

        Try
            Dim data = PluginSDK.GetUserList()
            If data IsNot Nothing Then
                ' Each SDK user's UserId becomes UserName and its AdminFlag becomes IsAdmin.
                Return data.Select(Function(c) New ASM300UserInfo(Nothing) With {.UserName = c.UserId, .IsAdmin = c.AdminFlag}).ToList
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' 取得地圖
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetMaps() As List(Of FaciltyMap)

        Try
            Dim maps = New List(Of FaciltyMap)
            ' The cameras are loaded once and used to match every map item. If they are Nothing,
            ' the null-conditional lookup below finds no camera and every map comes out without
            ' items.
            Dim cameras = GetCameras()

            Dim data = PluginSDK.GetMapList()
            If data IsNot Nothing Then
                maps = New List(Of FaciltyMap)

                For Each f In data

                    '建立攝影機圖示
                    Dim mapitems As New List(Of FacilityMapItem)
                    If f.CameraData IsNot Nothing Then
                        For Each c In f.CameraData

                            ' Camera entries on a map with no matching available camera are
                            ' dropped from that map.
                            Dim cam As ASM300Camera = cameras?.FirstOrDefault(Function(x) x.CameraID.Equals(c.CameraId))

                            If cam IsNot Nothing Then
                                ' Positions are stored in ten-thousandths, so an XPosition of 2500
                                ' becomes 0.25. Name is looked up again by id and resolves to the
                                ' same value as cam.CameraName.
                                mapitems.Add(New FacilityMapItem With {
                                    .ItemID = c.CameraId,
                                    .MapID = f.MapSeq,
                                    .Name = GetCameraName(cameras, c.CameraId),
                                    .LinkID = c.CameraId,
                                    .ChannelId = cam.ChannelID.ToString(),
                                    .CameraIp = cam.IPAddress,
                                    .Y_Percent = c.YPosition / 10000,
                                    .X_Percent = c.XPosition / 10000
                                })
                            End If

                        Next
                    End If

                    '建立地圖 
                    Dim map As New FaciltyMap With {
                        .MapID = f.MapSeq,
                        .Name = f.MapName,
                        .MapData = f.MapImage,
                        .FacilityMapItems = mapitems
                    }
                    maps.Add(map)
                Next
            End If
            ' When the SDK returns no maps the result is an empty list; Nothing is returned only
            ' after an exception.
            Return maps
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' 取得現在登入角色可使用的Map   Bool 代表是否為Admin
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetUserAvailableMapLists() As Dictionary(Of Boolean, Collections.ObjectModel.Collection(Of Integer))

        Try
            Dim user = GetCurrentUser()

            If user IsNot Nothing Then
                Dim maplist = PluginSDK.GetAvailableMapList(user.UserName)
                If maplist IsNot Nothing AndAlso maplist.Count > 0 Then
                    ' The dictionary holds exactly one entry, keyed by the current user's admin
                    ' flag. A missing or empty map list, or a missing user, gives Nothing.
                    Return New Dictionary(Of Boolean, Collections.ObjectModel.Collection(Of Integer)) From {{user.IsAdmin, maplist}}
                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try

        Return Nothing

    End Function

    Public Shared Async Function GetAvailableCommandsAsync() As Task(Of Collections.ObjectModel.Collection(Of String))
        Try
            ' The synchronous methods log and swallow their own exceptions, so these wrappers
            ' mostly pass their Nothing results through. The work runs through
            ' Task.Factory.StartNew so the awaiting caller is not blocked.
            Return Await Task.Factory.StartNew(Function() GetAvailableCommands)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

    Public Shared Async Function GetCurrentUserAsync() As Task(Of ASM300UserInfo)
        Try
            Return Await Task.Factory.StartNew(Function() GetCurrentUser)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

    Public Shared Async Function GetUsersAsync() As Task(Of List(Of ASM300UserInfo))
        Try
            Return Await Task.Factory.StartNew(Function() GetUsers())
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

    Public Shared Async Function GetMapsAsync() As Task(Of List(Of FaciltyMap))
        Try
            Return Await Task.Factory.StartNew(Function() GetMaps())
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try

    End Function

    Public Shared Async Function GetUserAvailableMapListsAsync() As Task(Of Dictionary(Of Boolean, Collections.ObjectModel.Collection(Of Integer)))
        Try
            Return Await Task.Factory.StartNew(Function() GetUserAvailableMapLists())
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
        Return Nothing
    End Function

    Public Shared Async Function GetCamerasAsync() As Task(Of List(Of ASM300Camera))

        Try
            Return Await Task.Factory.StartNew(Function() GetCameras())

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try

    End Function

    Public Shared Async Function GetImageAsync(cameraId As Integer) As Task(Of Image)

        Try
            ' cameraId is captured by the lambda, so the task uses the value passed to this call.
            Return Await Task.Factory.StartNew(Function() GetImage(cameraId))

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try

    End Function

End Class
