' Receives live alarms and server events, turns them into items for the live alarm list, and can
' raise a host popup alarm and open a live-video window for the alarm's camera.
' UpdateListAlarmResult and UpdateListServerEvent run on the UI dispatcher. They resolve camera
' and registered-match details through events that the owner handles, then put the newest item at
' the front of ListAlarmItemResult, capped at 100. While HasAnotherProgressing reports that the
' list must stay still, items are queued in AlarmItemCacheQueue instead, and
' UpdateListAlarmFromCache drains that queue later. Popup alarms write JPEG snapshots to a
' PopupAlarm folder under the temp path and delete the previous snapshot when a new path replaces
' it. The filter functions decide whether an item is visible, using per-type toggles and event
' lists supplied through the events.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Collections.ObjectModel
Imports ASM300PluginSDK
Imports MahApps.Metro
Imports System.IO
Imports System.Runtime.Caching
Imports System.Windows.Threading
Imports ElviVex.Plugins.FaceMatching.Common

''' <summary>
''' View model behind the live alarm tab. Camera lookups, registered-item details, filter lists and
''' tab state come from the owner by raising the events declared further down, so the owner must
''' handle those events for lookups and filters to return anything.
''' </summary>
Public Class LiveEventResultViewModel
    Inherits AlarmParam

    ''' <summary>
    ''' Holds alarms and server events that arrived while HasAnotherProgressing was True.
    ''' UpdateListAlarmFromCache moves them into the list in arrival order. Dispose disposes them
    ''' and sets the queue to Nothing.
    ''' </summary>
    Public Property AlarmItemCacheQueue As Queue(Of AlarmItemViewModel)
    ''' <summary>
    ''' The owning monitor view model; the constructor copies its camera list.
    ''' </summary>
    Public Property _EventMonitorViewModel As EventMonitorViewModel
    ''' <summary>
    ''' One popup view model is reused for every CreateAlarmPopup call, so CountAlarm keeps growing
    ''' while the popup window stays open.
    ''' </summary>
    Private _ASM300AlarmPopupViewModel As ASM300AlarmPopupViewModel
    ''' <summary>
    ''' Read only once, in the constructor; GetPopupAlarmStatus does not change it. When True,
    ''' alarms from other servers are built with that server's client, and the live-video window is
    ''' skipped.
    ''' </summary>
    Private _ShowMultiServerLiveAlarm As Boolean
    ''' <summary>
    ''' Gates the host popup in HandleReceiveAlarmPopup; kept current by GetPopupAlarmStatus.
    ''' </summary>
    Private _ShowPopupAlarm As Boolean
    ''' <summary>
    ''' Gates opening the live-video window in HandleReceiveAlarmPopup; kept current by
    ''' GetPopupAlarmStatus.
    ''' </summary>
    Private _ShowLiveMonitor As Boolean
    ''' <summary>
    ''' Folder that GetImageAlarmPopup writes snapshot files into.
    ''' </summary>
    Private _PopupAlarmFilePath As String
    ''' <summary>
    ''' Path of the last detected snapshot handed to the host popup, kept so it can be deleted once
    ''' a different path replaces it. Starting as empty means the first alarm has nothing to delete.
    ''' </summary>
    Private _OldDetectedImageUrl As String = String.Empty
    ''' <summary>
    ''' Same as the detected path, but for the registered snapshot.
    ''' </summary>
    Private _OldRegistedImageUrl As String = String.Empty
    ''' <summary>
    ''' The starting flag values come from Utilities. The camera list is copied with ToList, so
    ''' later changes to the server item's own list are not seen here.
    ''' </summary>
    Sub New(eventMonitorViewModel As EventMonitorViewModel)
        _EventMonitorViewModel = eventMonitorViewModel
        CameraInfoList = eventMonitorViewModel.CameraServerItem.CameraInfoList.ToList
        AlarmItemCacheQueue = New Queue(Of AlarmItemViewModel)
        _ASM300AlarmPopupViewModel = New ASM300AlarmPopupViewModel()
        _ShowPopupAlarm = Utilities.GetShowPopupAlarm()
        _ShowLiveMonitor = Utilities.GetShowLiveMonitorAlarm()
        _ShowMultiServerLiveAlarm = Utilities.GetShowMultiServerLiveAlarm()
        ' The preference singleton keeps this handler and so holds a reference to this instance
        ' until Dispose removes it.
        AddHandler PreferenceViewModel.GetInstance().OnGetPopupAlarmStatus, AddressOf GetPopupAlarmStatus
        _PopupAlarmFilePath = String.Format("{0}\PopupAlarm", System.IO.Path.GetTempPath())
        ' The folder must exist before GetImageAlarmPopup opens FileStreams in it, or
        ' FileMode.Create would fail with a missing-directory error.
        If Not Directory.Exists(_PopupAlarmFilePath) Then
            Directory.CreateDirectory(_PopupAlarmFilePath)
        End If


    End Sub
    ''' <summary>
    ''' Called by the preference view model when the user changes alarm settings. Only the
    ''' live-monitor and popup flags follow the change; the multi-server flag keeps its startup
    ''' value.
    ''' </summary>
    Private Sub GetPopupAlarmStatus(liveMonitor As Boolean, showPopup As Boolean)
        If liveMonitor <> _ShowLiveMonitor Then
            _ShowLiveMonitor = liveMonitor
        End If

        If showPopup <> _ShowPopupAlarm Then
            _ShowPopupAlarm = showPopup
        End If
    End Sub
    ''' <summary>
    ''' Saves the alarm's bitmaps as JPEG files and returns their paths through the ByRef arguments.
    ''' An argument stays as the caller passed it (empty in HandleReceiveAlarmPopup) when no bitmap
    ''' is written, so an empty string means "no image". A registered image is written only for Face
    ''' and Vehicle alarms. Any exception, such as a bitmap that is not a BitmapSource, is logged,
    ''' and the paths assigned so far are kept.
    ''' </summary>
    Private Sub GetImageAlarmPopup(ByVal alarm As AlarmItemViewModel, ByRef detectedImage As String, ByRef registedImage As String)
        Try
            If alarm.BitmapDetection IsNot Nothing Then
                ' The name is "detected" followed by the local time down to six fractional-second
                ' digits, so two alarms saved in the same second still get distinct files.
                ' FileMode.Create overwrites a file that already has the same name.
                detectedImage = String.Format("{0}\detected{1:yyyyMMddHHmmssffffff}.jpg", _PopupAlarmFilePath, DateTime.Now)

                Using stream As New FileStream(detectedImage, FileMode.Create)
                    Dim encoder = New JpegBitmapEncoder()
                    encoder.Frames.Add(BitmapFrame.Create(DirectCast(alarm.BitmapDetection, BitmapSource)))
                    encoder.Save(stream)
                End Using
            End If

            ' Face and Vehicle alarms use the same naming and encoding for the registered image;
            ' the two blocks differ only in the event type they test.
            If alarm.EventType = Constants.SystemType.Face AndAlso alarm.BitmapRegistered IsNot Nothing Then
                registedImage = String.Format("{0}\registered{1:yyyyMMddHHmmssffffff}.jpg", _PopupAlarmFilePath, DateTime.Now)

                Using stream As New FileStream(registedImage, FileMode.Create)
                    Dim encoder = New JpegBitmapEncoder()
                    encoder.Frames.Add(BitmapFrame.Create(DirectCast(alarm.BitmapRegistered, BitmapSource)))
                    encoder.Save(stream)
                End Using
            End If

            If alarm.EventType = Constants.SystemType.Vehicle AndAlso alarm.BitmapRegistered IsNot Nothing Then
                registedImage = String.Format("{0}\registered{1:yyyyMMddHHmmssffffff}.jpg", _PopupAlarmFilePath, DateTime.Now)

                Using stream As New FileStream(registedImage, FileMode.Create)
                    Dim encoder = New JpegBitmapEncoder()
                    encoder.Frames.Add(BitmapFrame.Create(DirectCast(alarm.BitmapRegistered, BitmapSource)))
                    encoder.Save(stream)
                End Using
            End If
            ' Counts image-writing calls that got through without an exception.
            _CountAlarm += 1
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Two independent steps. When _ShowPopupAlarm is set, it builds an AlarmDataModel and shows it
    ''' through the host SDK. When the live monitor is on and the showMultiServerLiveAlarm argument
    ''' is False, it opens or switches the live-video window to the alarm's recorder channel. Any
    ''' failure is logged, and the rest of the method is skipped.
    ''' </summary>
    Public Sub HandleReceiveAlarmPopup(ByVal alarm As AlarmItemViewModel, ByVal showMultiServerLiveAlarm As Boolean, ByVal isCameraOtherServer As Boolean, Optional faceRegisteredItem As SectionFaceGetResponseItem = Nothing)
        Try
            If _ShowPopupAlarm Then
                Dim popupAlarm As AlarmDataModel
                Dim detectImg As String = String.Empty
                Dim registedImg As String = String.Empty
                ' Snapshots are written before the model is built, because the model only carries
                ' file paths for the host to load.
                GetImageAlarmPopup(alarm, detectImg, registedImg)
                popupAlarm = New AlarmDataModel
                popupAlarm.Title = alarm.EventName
                ' The GMT field is derived from the alarm's own time. SummerTime checks the
                ' current time, not the alarm time. TimeZone is the base offset in minutes without
                ' daylight saving, for example 540 for UTC+9, with daylight saving reported
                ' separately in SummerTime.
                popupAlarm.GMT = Utilities.ConvertLocalToUTCTime2(alarm.DateItem)
                popupAlarm.SummerTime = TimeZoneInfo.Local.IsDaylightSavingTime(DateTime.Now)
                popupAlarm.TimeZone = TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes
                ' A camera from another server has no local mapping, so its ID string is converted
                ' directly. A local camera's integer ID is filled by the OnHandleGetCameraID
                ' handler; with no handler, camId stays 0. When CameraInfo is Nothing, both IDs
                ' keep their defaults.
                If isCameraOtherServer Then
                    If alarm.CameraInfo IsNot Nothing Then
                        popupAlarm.EquipmentId = alarm.CameraInfo.EquipmentID
                        popupAlarm.CameraId = Utilities.ConverToInteger(alarm.CameraInfo.CameraID)
                    End If
                Else
                    If alarm.CameraInfo IsNot Nothing Then
                        popupAlarm.EquipmentId = alarm.CameraInfo.EquipmentID
                        Dim camId As Integer
                        RaiseEvent OnHandleGetCameraID(camId, alarm.CameraInfo.CameraID)
                        popupAlarm.CameraId = camId
                    End If
                End If

                ' Chooses the caption of the first image by event type. SourceName comes from the
                ' registered person for Face and from RegisteredText for People and Vehicle. Only
                ' Face attaches a second image. Types not listed leave the titles and image paths
                ' empty.
                Select Case alarm.EventType
                    Case Constants.SystemType.Face
                        popupAlarm.InfoTitle1 = My.Resources.Resources.DisplayDetectedFaceText
                        popupAlarm.InfoImageUrl1 = detectImg
                        If faceRegisteredItem IsNot Nothing Then
                            popupAlarm.SourceName = String.Format("{0} {1}", faceRegisteredItem.FirstName, faceRegisteredItem.LastName)
                        End If
                        If Not String.IsNullOrEmpty(registedImg) Then
                            popupAlarm.InfoTitle2 = My.Resources.Resources.DisplayRegisteredFaceText
                            popupAlarm.InfoImageUrl2 = registedImg
                        End If
                    Case Constants.SystemType.People
                        popupAlarm.InfoTitle1 = My.Resources.Resources.DisplayDetectedPeopleText
                        popupAlarm.InfoImageUrl1 = detectImg
                        popupAlarm.SourceName = alarm.RegisteredText
                    Case Constants.SystemType.Aivmd, Constants.SystemType.Sound

                        popupAlarm.InfoTitle1 = My.Resources.Resources.DisplayDetectedSceneText
                        popupAlarm.InfoImageUrl1 = detectImg
                    Case Constants.SystemType.PeopleCount
                        popupAlarm.InfoTitle1 = My.Resources.Resources.DisplayDetectedSceneText
                        popupAlarm.InfoImageUrl1 = detectImg
                    Case Constants.SystemType.Vehicle
                        popupAlarm.InfoTitle1 = My.Resources.Resources.DisplayDetectedVehicleText
                        popupAlarm.InfoImageUrl1 = detectImg
                        popupAlarm.SourceName = alarm.RegisteredText
                    Case Constants.SystemType.Anomaly
                        popupAlarm.InfoTitle1 = My.Resources.Resources.DisplayDetectedSceneText
                        popupAlarm.InfoImageUrl1 = detectImg
                End Select
                ' Runs on the UI thread and blocks until the popup has been sent. The SDK instance
                ' is created here on first use when nothing has set Plugin.PluginSDK yet.
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, Sub()
                                                                                        If Plugin.PluginSDK Is Nothing Then
                                                                                            Dim plg As Plugin = New Plugin
                                                                                            Plugin.PluginSDK = New ASM300PluginSDK.PluginSDKAPI($"{plg.VendorName}_{plg.Name}", plg.VendorName)
                                                                                        End If
                                                                                        Plugin.PluginSDK.PopupAlarm(popupAlarm)
                                                                                    End Sub)
                ' Old snapshots are deleted only after PopupAlarm has returned, and only when the
                ' path changed. For example, if the previous alarm had a registered image and this
                ' one has none, registedImg is empty, so the old registered file is deleted and
                ' the stored path becomes empty.
                If Not _OldDetectedImageUrl.Equals(detectImg) Then
                    DeleteDetectTempFile()
                End If
                If Not _OldRegistedImageUrl.Equals(registedImg) Then
                    DeleteRegistedTempFile()
                End If
                _OldDetectedImageUrl = detectImg
                _OldRegistedImageUrl = registedImg
            End If
            ' The recorder record is built from the alarm's camera, with the NVR user name and
            ' password decrypted using RequestAPI.Salt. If CameraInfo is Nothing here, the
            ' property reads throw, and the exception is logged by the Catch below.
            If _ShowLiveMonitor AndAlso Not showMultiServerLiveAlarm Then
                Dim rec As New RecoderInfo() With {
                        .CameraTitle = alarm.CameraInfo.CameraName,
                           .IPAddress = alarm.CameraInfo.NXRIPAddr,
                           .Port = alarm.CameraInfo.NXRPort,
                           .UserName = Utilities.AES256Decrypt(alarm.CameraInfo.NXRUsername, RequestAPI.Salt),
                           .Password = Utilities.AES256Decrypt(alarm.CameraInfo.NXRPassword, RequestAPI.Salt),
                           .ChanelID = alarm.CameraInfo.NXRChannel,
                            .CameraID = alarm.CameraInfo.CameraID
                       }
                ' At most one live-video window is kept. If one is already open on the same
                ' channel it is left alone; if it shows another channel it is disposed, closed and
                ' replaced. Only the channel ID is compared.
                Dim wd = Application.Current.Windows.OfType(Of LiveVideoWindow).FirstOrDefault(Function(w) TypeOf w Is LiveVideoWindow)
                If wd IsNot Nothing Then

                    ' The open window's DataContext is read as a PlaybackModel to get the recorder
                    ' it currently shows.
                    Dim playbackModel As PlaybackModel = wd.DataContext
                    If Not rec.ChanelID.Equals(playbackModel.Recorder.ChanelID) Then
                        wd.Dispose()
                        wd.Close()
                        OpenLivePlayback(rec)
                    End If
                Else
                    OpenLivePlayback(rec)
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the previously shown detected snapshot, if it exists. An empty path is skipped, and
    ''' failures are only logged, so a locked file stays on disk.
    ''' </summary>
    Private Sub DeleteDetectTempFile()
        Try
            If Not String.IsNullOrEmpty(_OldDetectedImageUrl) AndAlso IO.File.Exists(_OldDetectedImageUrl) Then
                IO.File.Delete(_OldDetectedImageUrl)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Same as DeleteDetectTempFile, for the previous registered snapshot.
    ''' </summary>
    Private Sub DeleteRegistedTempFile()
        Try
            If Not String.IsNullOrEmpty(_OldRegistedImageUrl) AndAlso IO.File.Exists(_OldRegistedImageUrl) Then
                IO.File.Delete(_OldRegistedImageUrl)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Open LiveVideoWindow
    ''' </summary>
    ''' <param name="recorder">Recoder infor</param>
    ''' <remarks></remarks>
    Private Sub OpenLivePlayback(recorder As RecoderInfo)
        Using liveVideo As LiveVideoWindow = New LiveVideoWindow(recorder)
            ' When the NVR cannot be reached, one message box is shown instead of the video,
            ' unless a message box is already active, and no window is opened.
            Dim isConnectedVideo As Boolean = liveVideo.IsNVRConnected()
            If Not isConnectedVideo Then
                If Not Utilities.IsWindowActivated(Of MessageBoxUI)() Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.RecoderDisconnectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
                Exit Sub
            End If
            Utilities.OpenSubWindowDialog(liveVideo)
        End Using
    End Sub
    ''' <summary>
    ''' Fills the shared in-app popup view model and shows ASM300AlarmPopup. GMT is the raw local
    ''' alarm time and SummerTime is always False here. CameraInfo must not be Nothing, because
    ''' EquipmentId and CameraName are read from it directly.
    ''' </summary>
    Private Sub CreateAlarmPopup(ByVal alarm As AlarmItemViewModel, Optional faceRegisteredItem As SectionFaceGetResponseItem = Nothing)
        Dim detectImg As String = String.Empty
        Dim registedImg As String = String.Empty
        GetImageAlarmPopup(alarm, detectImg, registedImg)
        _ASM300AlarmPopupViewModel.Title = alarm.EventName
        _ASM300AlarmPopupViewModel.GMT = alarm.DateItem
        _ASM300AlarmPopupViewModel.SummerTime = False
        _ASM300AlarmPopupViewModel.SourceName = My.Resources.Resources.CameraTitle
        _ASM300AlarmPopupViewModel.EquipmentId = alarm.CameraInfo.EquipmentID
        _ASM300AlarmPopupViewModel.InfoTitle1 = alarm.Img1Name
        _ASM300AlarmPopupViewModel.InfoImageUrl1 = detectImg
        _ASM300AlarmPopupViewModel.InfoTitle2 = alarm.Img2Name
        _ASM300AlarmPopupViewModel.InfoImageUrl2 = registedImg
        _ASM300AlarmPopupViewModel.CameraName = alarm.CameraInfo.CameraName
        Select Case alarm.EventType
            Case Constants.SystemType.Face
                If (faceRegisteredItem IsNot Nothing) Then
                    _ASM300AlarmPopupViewModel.RegisterDetailName = String.Format("{0} {1}", faceRegisteredItem.FirstName, faceRegisteredItem.LastName)
                End If
            Case Constants.SystemType.People
                _ASM300AlarmPopupViewModel.RegisterDetailName = alarm.RegisteredText
        End Select
        ' A new popup window starts the count at 1. While a popup is already active, only the
        ' counter of the shared view model is raised, so the open window shows how many alarms
        ' arrived.
        If Not Utilities.IsWindowActivated(Of ASM300AlarmPopup)() Then
            _ASM300AlarmPopupViewModel.CountAlarm = 1
            Dim popupFace = New ASM300AlarmPopup(_ASM300AlarmPopupViewModel)
            popupFace.Show()
        Else
            _ASM300AlarmPopupViewModel.CountAlarm += 1
        End If
    End Sub
    ''' <summary>
    ''' Get special client by server ip address
    ''' </summary>
    ''' <param name="ipAddress">Server ip address</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetClientByIPAddress(ByVal ipAddress As String) As DefaultClientApi
        Try
            Dim aiServers = PluginConfigUtils.AIServerConnections
            If aiServers IsNot Nothing Then
                Return Utilities.GetClientRequest(aiServers.Where(Function(x) x.AIServer.IPAddress = ipAddress).FirstOrDefault())
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Entry point for a live alarm. Everything runs synchronously on the UI dispatcher, because
    ''' the list and the queue are bound to or shared with the UI.
    ''' </summary>
    Public Sub UpdateListAlarmResult(ByVal alarmEvent As AlarmEvent)
        Try
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim client As DefaultClientApi
                                                      Dim currentIP = RequestAPI.ClientAPI.ServerIPAddress
                                                      Dim alarm As AlarmItemViewModel
                                                      ' This condition is True when multi-server mode is
                                                      ' off, or when the event came from the server this
                                                      ' client is connected to. In that case the alarm is
                                                      ' built without a remote client. Otherwise the
                                                      ' client of the event's own server is used.
                                                      If Not _ShowMultiServerLiveAlarm OrElse (_ShowMultiServerLiveAlarm AndAlso alarmEvent.ServerIPAddress.Equals(currentIP)) Then
                                                          alarm = EventNotifyConvertor.CreateAlarmItem(alarmEvent, Nothing)
                                                      Else
                                                          client = GetClientByIPAddress(alarmEvent.ServerIPAddress)
                                                          alarm = EventNotifyConvertor.CreateAlarmItem(alarmEvent, client)
                                                      End If

                                                      Dim isCameraOtherServer As Boolean = False
                                                      Dim faceRegisteredItem As SectionFaceGetResponseItem = Nothing
                                                      ' If the converter returns Nothing, the alarm is
                                                      ' dropped with no list change and no popup.
                                                      If alarm IsNot Nothing Then
                                                          Dim cameraAIInfo As AICameraInfo = Nothing
                                                          ' The owner first resolves the camera by ID. If it
                                                          ' is not found and multi-server mode is off, the
                                                          ' alarm is dropped (Exit Sub leaves only this
                                                          ' lambda). In multi-server mode, the ASM300 camera
                                                          ' list is searched by the device IP. A match makes
                                                          ' the alarm an other-server alarm; no match lets it
                                                          ' continue with whatever CameraInfo the converter
                                                          ' set.
                                                          RaiseEvent OnHandleGetCameraByCameraID(cameraAIInfo, alarmEvent.CameraID)
                                                          If cameraAIInfo IsNot Nothing Then
                                                              alarm.CameraInfo = cameraAIInfo
                                                          Else
                                                              If _ShowMultiServerLiveAlarm Then
                                                                  Dim cameras As List(Of ASM300Camera) = ASM300Service.GetCameras()

                                                                  If cameras IsNot Nothing Then
                                                                      Dim otherServerCamera As ASM300Camera = cameras.FirstOrDefault(Function(x) x.IPAddress = alarmEvent.DeviceIp)
                                                                      If otherServerCamera IsNot Nothing Then
                                                                          Dim cai = New AICameraInfo With {
                                                                                         .CameraID = otherServerCamera.CameraID,
                                                                                         .CameraIP = otherServerCamera.IPAddress,
                                                                                         .CameraName = otherServerCamera.CameraName,
                                                                                         .ChannelID = otherServerCamera.ChannelID,
                                                                                         .EquipmentIP = otherServerCamera.EquipmentIP,
                                                                                         .EquipmentName = otherServerCamera.EquipmentName,
                                                                                         .EquipmentType = otherServerCamera.EquipmentType,
                                                                                        .EquipmentID = otherServerCamera.EquipmentID
                                                                                         }
                                                                          alarm.CameraInfo = cai
                                                                          isCameraOtherServer = True
                                                                      End If
                                                                  End If
                                                              Else
                                                                  Exit Sub
                                                              End If
                                                          End If
                                                          ' Registered-item details are looked up only for
                                                          ' alarms from the current server. The type test is
                                                          ' exact, so subclasses of these view models are not
                                                          ' matched. For anything other than a face alarm,
                                                          ' faceRegisteredItem stays Nothing when it is passed
                                                          ' to the popup.
                                                          If Not _ShowMultiServerLiveAlarm OrElse (_ShowMultiServerLiveAlarm AndAlso alarmEvent.ServerIPAddress.Equals(currentIP)) Then
                                                              Dim type As Type
                                                              type = alarm.[GetType]()
                                                              If type Is GetType(FaceAlarmViewModel) Then
                                                                  RaiseEvent OnHandleGetDetailFaceAlarmItem(faceRegisteredItem, alarm.MatchingListId)
                                                                  DirectCast(alarm, FaceAlarmViewModel).SetDetailFaceAlarmItem(alarm, faceRegisteredItem, False)
                                                              ElseIf type Is GetType(PeopleAlarmViewModel) Then
                                                                  Dim peopleRegistered As AlarmEventItem = Nothing
                                                                  RaiseEvent OnHandleGetDetailPeopleAlarmItem(peopleRegistered, alarm.MatchingListId)
                                                                  DirectCast(alarm, PeopleAlarmViewModel).SetDetailPeopleAlarmItem(alarm, peopleRegistered)
                                                              ElseIf type Is GetType(VehicleAlarmViewModel) Then
                                                                  Dim vehicleRegistered As AlarmEventItem = Nothing
                                                                  RaiseEvent OnHandleGetDetailVehicleAlarmItem(vehicleRegistered, alarm.MatchingListId)
                                                                  DirectCast(alarm, VehicleAlarmViewModel).SetDetailVehicleAlarmItem(alarm, vehicleRegistered)
                                                              End If
                                                          End If
                                                          alarm.IsVisibleReceiveAllAlarm = _ShowMultiServerLiveAlarm
                                                          ' Newest first, capped at 100. With 100 items,
                                                          ' inserting makes 101 and the oldest, at the end, is
                                                          ' removed. While a row is selected or a search is
                                                          ' running, the item is queued instead, so the
                                                          ' visible list does not shift under the user.
                                                          If Not HasAnotherProgressing() Then
                                                              ListAlarmItemResult.Insert(0, alarm)
                                                              If ListAlarmItemResult.Count > 100 Then
                                                                  ListAlarmItemResult.RemoveAt(ListAlarmItemResult.Count - 1)
                                                              End If
                                                          Else
                                                              AlarmItemCacheQueue.Enqueue(alarm)
                                                          End If

                                                          ' A new collection is built from the list each time,
                                                          ' so the filtered view gets a fresh snapshot rather
                                                          ' than sharing the list object.
                                                          ListAlarmItemResultToFilter = New ObservableCollection(Of AlarmItemViewModel)(ListAlarmItemResult)
                                                          ' The popup and live-video step runs only once the
                                                          ' plugin reports it is ready. It is queued at
                                                          ' Background priority, so list updates are handled
                                                          ' first.
                                                          If Plugin.IsReadyReceivedAlarm Then
                                                              Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, Sub()
                                                                                                                                       HandleReceiveAlarmPopup(alarm, Me._ShowMultiServerLiveAlarm, isCameraOtherServer, faceRegisteredItem)
                                                                                                                                   End Sub)
                                                          End If
                                                      End If

                                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' VI access-control, LPR and VCA events (EventMonitorAgent.ServerEventNotification): listed
    ''' like alarms, newest first, at most 100, or queued while the list must not change.
    ''' </summary>
    Public Sub UpdateListServerEvent(ByVal serverEvent As Object)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim item As AlarmItemViewModel = Nothing
                                                  ' Picks the factory by the runtime type of the
                                                  ' event. Any other type leaves item as Nothing, and
                                                  ' the event is ignored.
                                                  If TypeOf serverEvent Is AccessControlEvent Then
                                                      item = AccessControlEventViewModel.CreateAccessControlEventForLiveTab(serverEvent)
                                                  ElseIf TypeOf serverEvent Is Elvivex.LIB.LPREvent Then
                                                      item = LPREventViewModel.CreateLPREventForLiveTab(serverEvent)
                                                  ElseIf TypeOf serverEvent Is VCAEvent Then
                                                      item = VCAEventViewModel.CreateVCAEventForLiveTab(serverEvent)
                                                  End If
                                                  If item Is Nothing Then Return
                                                  ' Uses the same rules as alarms: insert at the front
                                                  ' with a cap of 100, or queue while
                                                  ' HasAnotherProgressing is True. Server events never
                                                  ' trigger popups.
                                                  If Not HasAnotherProgressing() Then
                                                      ListAlarmItemResult.Insert(0, item)
                                                      If ListAlarmItemResult.Count > 100 Then
                                                          ListAlarmItemResult.RemoveAt(ListAlarmItemResult.Count - 1)
                                                      End If
                                                  Else
                                                      AlarmItemCacheQueue.Enqueue(item)
                                                  End If
                                                  ListAlarmItemResultToFilter = New ObservableCollection(Of AlarmItemViewModel)(ListAlarmItemResult)
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Every lookup in this class goes through these events. Handlers fill the ByRef arguments.
    ''' With no handler attached, RaiseEvent does nothing and the arguments keep their initial
    ''' values, such as Nothing, False, 0 or -1.
    ''' </summary>
    Public Event OnHandleGetMatchingID(ByVal matchingId As String, ByVal category As String, ByRef isMatchingId As Boolean)
    Public Event OnHandleGetAlarmEventList(ByVal alarmEventType As Constants.SystemType, ByRef alarmEventList As List(Of AlarmEventItem))
    Public Event OnHandleGetFaceControlTabSelected(ByRef selectedTab As Integer)
    Public Event OnHandleGetStatusCameraByCameraID(ByRef isChecked As Boolean, ByVal cameraId As String, eventType As Constants.SystemType)
    Public Event OnHandleGetCameraByCameraID(ByRef aiCameraInfo As AICameraInfo, ByVal cameraId As String)
    Public Event OnHandleGetCameraID(ByRef aiCameraId As Integer, cameraId As String)
    Public Event OnHandleValidSearchingAlarm(ByRef IsSearchingLatest As Boolean)
    Public Event OnHandleGetDetailFaceAlarmItem(ByRef faceRegisteredItem As SectionFaceGetResponseItem, ByVal matchingListId As String)
    Public Event OnHandleGetDetailPeopleAlarmItem(ByRef peopleRegisteredItem As AlarmEventItem, ByVal matchingListId As String)
    Public Event OnHandleGetDetailVehicleAlarmItem(ByRef vehicleRegisteredItem As AlarmEventItem, ByVal matchingListId As String)

    ''' <summary>
    ''' Incremented by GetImageAlarmPopup after each call that completes without an exception.
    ''' </summary>
    Private _CountAlarm As Integer = 0
    ''' <summary>
    ''' True when the list must not change: a row is selected, or the owner reports through
    ''' OnHandleValidSearchingAlarm that a latest-alarm search is running. An empty list returns
    ''' False at once, without raising the event.
    ''' </summary>
    Public Function HasAnotherProgressing() As Boolean
        If ListAlarmItemResult IsNot Nothing AndAlso ListAlarmItemResult.Count < 1 Then
            Return False
        End If
        Dim isSearchLatest As Boolean = False
        RaiseEvent OnHandleValidSearchingAlarm(isSearchLatest)
        If ListAlarmItemResult.Where(Function(a) a.IsSelect).Any OrElse isSearchLatest Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Drains the queue from oldest to newest, inserting each at the front, so the list ends up
    ''' newest first. For example, queued A, B, C gives C, B, A at the top. Each insert trims one
    ''' item beyond 100. The lock is taken on the queue object, while the enqueue paths run inside
    ''' Dispatcher.Invoke without a lock.
    ''' </summary>
    Public Sub UpdateListAlarmFromCache()
        Try
            SyncLock AlarmItemCacheQueue
                While AlarmItemCacheQueue.Count > 0
                    ListAlarmItemResult.Insert(0, AlarmItemCacheQueue.Dequeue())
                    If ListAlarmItemResult.Count > 100 Then
                        ListAlarmItemResult.RemoveAt(ListAlarmItemResult.Count - 1)
                    End If
                End While

                ListAlarmItemResultToFilter = New ObservableCollection(Of AlarmItemViewModel)(ListAlarmItemResult)
            End SyncLock
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' The latest alarms found on the server (EventMonitorViewModel, from a worker thread): put in
    ''' front of the list in their order, on the UI thread, with the same cap of 100.
    ''' </summary>
    Public Sub AddFirstRange(alarmItems As List(Of AlarmItemViewModel))
        Try
            Application.Current.Dispatcher.Invoke(Sub()
                                                      ' Walking backwards keeps the incoming order at the
                                                      ' top: X, Y, Z are inserted as Z, then Y, then X,
                                                      ' leaving X, Y, Z first. This path ignores
                                                      ' HasAnotherProgressing and goes straight into the
                                                      ' list.
                                                      For i = alarmItems.Count - 1 To 0 Step -1
                                                          ListAlarmItemResult.Insert(0, alarmItems(i))
                                                      Next
                                                      ' A loop is used because a batch can push the count
                                                      ' many items over 100, unlike the single inserts
                                                      ' that need only one removal.
                                                      While ListAlarmItemResult.Count > 100
                                                          ListAlarmItemResult.RemoveAt(ListAlarmItemResult.Count - 1)
                                                      End While
                                                      ListAlarmItemResultToFilter = New ObservableCollection(Of AlarmItemViewModel)(ListAlarmItemResult)
                                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether an item passes the type filters. Toggle keys missing from the dictionary
    ''' read as False. An item reaches its type's filter when its own toggle is on, or when all
    ''' seven type toggles other than Other are off. The all-on clause is already covered by the
    ''' own-toggle test. For example, with Face off and People on, a Face alarm returns False. With
    ''' everything off, it goes to FilterAlarmByFaceCondition with the toggle False. Types not
    ''' handled here return False.
    ''' </summary>
    Public Function FilterAlarmItemByCondition(alarmItem As AlarmItemViewModel, filterControlStatusList As Dictionary(Of Constants.SystemType, Boolean)) As Boolean
        Try
            If alarmItem Is Nothing Then
                Return False
            End If
            Dim alarmEventItems As List(Of AlarmEventItem) = Nothing
            ' The owner supplies the configured event items for this alarm's type. If it does not,
            ' the list stays Nothing, and each type filter returns False.
            RaiseEvent OnHandleGetAlarmEventList(alarmItem.EventType, alarmEventItems)
            Dim filterFaceTurnOn As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.Face, filterFaceTurnOn)
            Dim filterPeopleTurnOn As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.People, filterPeopleTurnOn)
            Dim filteAIVMDTurnOn As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.Aivmd, filteAIVMDTurnOn)
            Dim filterSoundTurnOn As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.Sound, filterSoundTurnOn)
            Dim filterOtherTurnON As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.Other, filterOtherTurnON)
            Dim filterOccupancyTurnOn As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.PeopleCount, filterOccupancyTurnOn)
            Dim filterVehicleTurnOn As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.Vehicle, filterVehicleTurnOn)
            Dim filterAnomalyTurnOn As Boolean
            filterControlStatusList.TryGetValue(Constants.SystemType.Anomaly, filterAnomalyTurnOn)
            Select Case alarmItem.EventType
                Case Constants.SystemType.Face
                    ' Other is not part of the all-off test, so turning on only Other still counts
                    ' as "all off" for the listed types.
                    If filterFaceTurnOn OrElse (filterFaceTurnOn AndAlso filterPeopleTurnOn AndAlso filteAIVMDTurnOn AndAlso filterSoundTurnOn AndAlso filterOccupancyTurnOn AndAlso filterVehicleTurnOn AndAlso filterAnomalyTurnOn) OrElse (Not filterFaceTurnOn AndAlso Not filterPeopleTurnOn AndAlso Not filteAIVMDTurnOn AndAlso Not filterSoundTurnOn AndAlso Not filterOccupancyTurnOn AndAlso Not filterVehicleTurnOn AndAlso Not filterAnomalyTurnOn) Then
                        Return FilterAlarmByFaceCondition(alarmEventItems, alarmItem, filterFaceTurnOn)
                    End If
                Case Constants.SystemType.People
                    If filterPeopleTurnOn OrElse (filterFaceTurnOn AndAlso filterPeopleTurnOn AndAlso filteAIVMDTurnOn AndAlso filterSoundTurnOn AndAlso filterOccupancyTurnOn AndAlso filterVehicleTurnOn AndAlso filterAnomalyTurnOn) OrElse (Not filterFaceTurnOn AndAlso Not filterPeopleTurnOn AndAlso Not filteAIVMDTurnOn AndAlso Not filterSoundTurnOn AndAlso Not filterOccupancyTurnOn AndAlso Not filterVehicleTurnOn AndAlso Not filterAnomalyTurnOn) Then
                        Return FilterAlarmByPeopleCondition(alarmEventItems, alarmItem, filterPeopleTurnOn)
                    End If
                Case Constants.SystemType.Aivmd
                    If filteAIVMDTurnOn OrElse (filterFaceTurnOn AndAlso filterPeopleTurnOn AndAlso filteAIVMDTurnOn AndAlso filterSoundTurnOn AndAlso filterOccupancyTurnOn AndAlso filterVehicleTurnOn AndAlso filterAnomalyTurnOn) OrElse (Not filterFaceTurnOn AndAlso Not filterPeopleTurnOn AndAlso Not filteAIVMDTurnOn AndAlso Not filterSoundTurnOn AndAlso Not filterOccupancyTurnOn AndAlso Not filterVehicleTurnOn AndAlso Not filterAnomalyTurnOn) Then
                        Return FilterAlarmByAIVMDCondition(alarmEventItems, alarmItem, filteAIVMDTurnOn)

                    End If
                Case Constants.SystemType.Sound
                    If filterSoundTurnOn OrElse (filterFaceTurnOn AndAlso filterPeopleTurnOn AndAlso filteAIVMDTurnOn AndAlso filterSoundTurnOn AndAlso filterOccupancyTurnOn AndAlso filterVehicleTurnOn AndAlso filterAnomalyTurnOn) OrElse (Not filterFaceTurnOn AndAlso Not filterPeopleTurnOn AndAlso Not filteAIVMDTurnOn AndAlso Not filterSoundTurnOn AndAlso Not filterOccupancyTurnOn AndAlso Not filterVehicleTurnOn AndAlso Not filterAnomalyTurnOn) Then
                        Return FilterAlarmBySoundCondition(alarmEventItems, alarmItem, filterSoundTurnOn)
                    End If
                Case Constants.SystemType.PeopleCount
                    If filterOccupancyTurnOn OrElse (filterFaceTurnOn AndAlso filterPeopleTurnOn AndAlso filteAIVMDTurnOn AndAlso filterSoundTurnOn AndAlso filterOccupancyTurnOn AndAlso filterVehicleTurnOn AndAlso filterAnomalyTurnOn) OrElse (Not filterFaceTurnOn AndAlso Not filterPeopleTurnOn AndAlso Not filteAIVMDTurnOn AndAlso Not filterSoundTurnOn AndAlso Not filterOccupancyTurnOn AndAlso Not filterVehicleTurnOn AndAlso Not filterAnomalyTurnOn) Then
                        Return FilterAlarmByOccupancyCondition(alarmEventItems, alarmItem, filterOccupancyTurnOn)
                    End If
                Case Constants.SystemType.Vehicle
                    If filterVehicleTurnOn OrElse (filterFaceTurnOn AndAlso filterPeopleTurnOn AndAlso filteAIVMDTurnOn AndAlso filterSoundTurnOn AndAlso filterOccupancyTurnOn AndAlso filterVehicleTurnOn AndAlso filterAnomalyTurnOn) OrElse (Not filterFaceTurnOn AndAlso Not filterPeopleTurnOn AndAlso Not filteAIVMDTurnOn AndAlso Not filterSoundTurnOn AndAlso Not filterOccupancyTurnOn AndAlso Not filterVehicleTurnOn AndAlso Not filterAnomalyTurnOn) Then
                        Return FilterAlarmByVehicleCondition(alarmEventItems, alarmItem, filterVehicleTurnOn)
                    End If

                Case Constants.SystemType.Anomaly
                    If filterAnomalyTurnOn OrElse (filterFaceTurnOn AndAlso filterPeopleTurnOn AndAlso filteAIVMDTurnOn AndAlso filterSoundTurnOn AndAlso filterOccupancyTurnOn AndAlso filterVehicleTurnOn AndAlso filterAnomalyTurnOn) OrElse (Not filterFaceTurnOn AndAlso Not filterPeopleTurnOn AndAlso Not filteAIVMDTurnOn AndAlso Not filterSoundTurnOn AndAlso Not filterOccupancyTurnOn AndAlso Not filterVehicleTurnOn AndAlso Not filterAnomalyTurnOn) Then
                        Return FilterAlarmByAnomalyCondition(alarmEventItems, alarmItem, filterAnomalyTurnOn)
                    End If

                ' Other skips the gate and always goes to its own filter.
                Case Constants.SystemType.Other
                    Return FilterAlarmByOtherCondition(alarmEventItems, alarmItem, filterOtherTurnON)
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the owner whether the alarm's camera is checked for this event type. A missing
    ''' CameraInfo throws, which is logged, and the result is False.
    ''' </summary>
    Public Function FilterAlarmByCameraSelect(alarmItem As AlarmItemViewModel) As Boolean
        Try
            Dim isSelected As Boolean = False
            RaiseEvent OnHandleGetStatusCameraByCameraID(isSelected, alarmItem.CameraInfo.CameraID, alarmItem.EventType)

            Return isSelected
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Result depends on the face control tab the owner reports. Tab 0 filters by matching list ID;
    ''' tab 1 filters by checked categories. Any other value, including -1 when no handler answers,
    ''' returns False. With the toggle off, both tabs return True.
    ''' </summary>
    Private Function FilterAlarmByFaceCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filterFaceTurnOn As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            Dim selectedTab As Integer = -1
            RaiseEvent OnHandleGetFaceControlTabSelected(selectedTab)
            Select Case selectedTab

                Case 0
                    ' On tab 0 the ID check applies only when the toggle is on and at least one
                    ' event item has a matching list ID; otherwise every face alarm passes. An
                    ' item with a Nothing MatchingListId reached by the loop throws on Equals, and
                    ' the alarm is then filtered out through the Catch.
                    Dim isAlarmFaceMatchlist = alarmEventItems.Any(Function(a) Not String.IsNullOrEmpty(a.MatchingListId))
                    If filterFaceTurnOn Then
                        If isAlarmFaceMatchlist Then
                            'Check if chosen alarm matching id in matchinglist then valid
                            Dim isMatchingId As Boolean = False
                            For Each alarmEvent In alarmEventItems
                                If alarmEvent.MatchingListId.Equals(alarmItem.MatchingListId) Then
                                    isMatchingId = True
                                    Exit For
                                End If
                            Next
                            Return isMatchingId
                        End If
                    End If
                    Return True
                Case 1

                    If filterFaceTurnOn Then
                        ' No checked items means no restriction, so the alarm passes. This
                        ' includes an empty list, where 0 equals 0.
                        If alarmEventItems.Where(Function(a) Not a.IsCheckedEvent).Count = alarmEventItems.Count Then
                            Return True
                        End If
                        For Each eventItem In alarmEventItems
                            If eventItem.IsCheckedEvent Then
                                Dim isMatchingId As Boolean
                                ' The owner decides whether the alarm's matching list belongs to
                                ' the checked category, identified by its display name. The first
                                ' confirmed category accepts the alarm; if none is confirmed, the
                                ' function falls through to False.
                                RaiseEvent OnHandleGetMatchingID(alarmItem.MatchingListId, eventItem.EventItemName, isMatchingId)
                                If isMatchingId Then
                                    Logger.WriteInfo($"Alarm filter, Category selected: {eventItem.EventItemName}, Alarm category: {alarmItem.AlarmCategory}, return: True")
                                    Return True
                                End If
                            End If
                        Next
                    Else
                        Return True
                    End If
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same shape as the other type filters. Toggle off returns True; no checked items returns
    ''' True. Otherwise the alarm passes only if a checked item has the same matching list ID.
    ''' </summary>
    Private Function FilterAlarmByPeopleCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filterPeopleTurnOn As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            If filterPeopleTurnOn Then
                If alarmEventItems.Where(Function(a) Not a.IsCheckedEvent).Count = alarmEventItems.Count Then
                    Return True
                End If
                For Each eventItem In alarmEventItems

                    If eventItem.MatchingListId.Equals(alarmItem.MatchingListId) AndAlso eventItem.IsCheckedEvent Then
                        Return True
                    End If
                Next
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' AI-VMD items are matched by event name with an invariant-culture, case-sensitive comparison.
    ''' Only checked items count, and the first match returns True.
    ''' </summary>
    Private Function FilterAlarmByAIVMDCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filteAIVMDTurnOn As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            If filteAIVMDTurnOn Then
                If alarmEventItems.Where(Function(a) Not a.IsCheckedEvent).Count = alarmEventItems.Count Then
                    Return True
                End If
                For Each eventItem In alarmEventItems

                    Dim nameResult As Boolean = eventItem.EventItemName.Equals(alarmItem.EventName, StringComparison.InvariantCulture)
                    If nameResult AndAlso eventItem.IsCheckedEvent Then
                        Logger.WriteInfo($"Alarm filter, AI-VMD selected: {eventItem.EventItemName}, Alarm name: {alarmItem.EventName}, return: {nameResult}")
                        Return True
                    End If
                Next
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sound items use the same name match as AI-VMD: invariant culture, case-sensitive, checked
    ''' items only.
    ''' </summary>
    Private Function FilterAlarmBySoundCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filterSoundTurnOn As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            If filterSoundTurnOn Then
                If alarmEventItems.Where(Function(a) Not a.IsCheckedEvent).Count = alarmEventItems.Count Then
                    Return True
                End If
                For Each eventItem In alarmEventItems
                    Dim nameResult As Boolean = eventItem.EventItemName.Equals(alarmItem.EventName, StringComparison.InvariantCulture)
                    If nameResult AndAlso eventItem.IsCheckedEvent Then
                        Logger.WriteInfo($"Alarm filter, Sound selected: {eventItem.EventItemName}, Alarm name: {alarmItem.EventName}, return: {nameResult}")
                        Return True
                    End If
                Next
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Occupancy items are matched on EventItemValue against the alarm name in lower case, so the
    ''' configured values must be lower case. For example, an event named "Crowd" matches a value of
    ''' "crowd" but not "Crowd".
    ''' </summary>
    Private Function FilterAlarmByOccupancyCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filterOccupancyTurnOn As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            If filterOccupancyTurnOn Then
                If alarmEventItems.Where(Function(a) Not a.IsCheckedEvent).Count = alarmEventItems.Count Then
                    Return True
                End If
                For Each eventItem In alarmEventItems

                    If eventItem.EventItemValue.Equals(alarmItem.EventName.ToLower) AndAlso eventItem.IsCheckedEvent Then
                        Return True
                    End If
                Next
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Unlike the other type filters, Other has no "nothing checked" shortcut. With the toggle on,
    ''' an empty list or a list with no checked items returns False. Items are matched by name
    ''' against the alarm category.
    ''' </summary>
    Private Function FilterAlarmByOtherCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filterOtherTurnON As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            If filterOtherTurnON Then
                For Each eventItem In alarmEventItems

                    If eventItem.EventItemName.Equals(alarmItem.AlarmCategory) AndAlso eventItem.IsCheckedEvent Then
                        Return True
                    End If
                Next
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Vehicle items are matched by matching list ID, like People.
    ''' </summary>
    Private Function FilterAlarmByVehicleCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filterVehicleTurnOn As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            If filterVehicleTurnOn Then
                If alarmEventItems.Where(Function(a) Not a.IsCheckedEvent).Count = alarmEventItems.Count Then
                    Return True
                End If
                For Each eventItem In alarmEventItems

                    If eventItem.MatchingListId.Equals(alarmItem.MatchingListId) AndAlso eventItem.IsCheckedEvent Then
                        Return True
                    End If
                Next
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Anomaly items use the same lower-case value match as occupancy.
    ''' </summary>
    Private Function FilterAlarmByAnomalyCondition(alarmEventItems As List(Of AlarmEventItem), alarmItem As AlarmItemViewModel, filterAnomalyTurnOn As Boolean)
        Try
            If alarmEventItems Is Nothing Then
                Return False
            End If
            If filterAnomalyTurnOn Then
                If alarmEventItems.Where(Function(a) Not a.IsCheckedEvent).Count = alarmEventItems.Count Then
                    Return True
                End If
                For Each eventItem In alarmEventItems

                    If eventItem.EventItemValue.Equals(alarmItem.EventName.ToLower) AndAlso eventItem.IsCheckedEvent Then
                        Return True
                    End If
                Next
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Icon up Camera 
    ''' </summary>
    ''' <remarks></remarks>
    Dim _IsOpenIconArrowUpCamera As Boolean = False
    ''' <summary>
    ''' This and the following arrow properties record which sort direction icon is shown for each
    ''' column. Each setter raises PropertyChanged even when the value does not change.
    ''' </summary>
    Public Property IsOpenIconArrowUpCamera() As Boolean
        Get
            Return _IsOpenIconArrowUpCamera
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowUpCamera = value
            OnPropertyChanged("IsOpenIconArrowUpCamera")
        End Set
    End Property
    ''' <summary>
    ''' Icon down Camera
    ''' </summary>
    ''' <remarks></remarks>
    Dim _IsOpenIconArrowDownCamera As Boolean = False
    Public Property IsOpenIconArrowDownCamera() As Boolean
        Get
            Return _IsOpenIconArrowDownCamera
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowDownCamera = value
            OnPropertyChanged("IsOpenIconArrowDownCamera")
        End Set
    End Property
    ''' <summary>
    ''' Icon up Event
    ''' </summary>
    ''' <remarks></remarks>
    Dim _IsOpenIconArrowUpEvent As Boolean = False
    Public Property IsOpenIconArrowUpEvent() As Boolean
        Get
            Return _IsOpenIconArrowUpEvent
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowUpEvent = value
            OnPropertyChanged("IsOpenIconArrowUpEvent")
        End Set
    End Property
    ''' <summary>
    ''' Icon down Event
    ''' </summary>
    ''' <remarks></remarks>
    Dim _IsOpenIconArrowDownEvent As Boolean = False
    Public Property IsOpenIconArrowDownEvent() As Boolean
        Get
            Return _IsOpenIconArrowDownEvent
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowDownEvent = value
            OnPropertyChanged("IsOpenIconArrowDownEvent")
        End Set
    End Property
    ''' <summary>
    ''' Icon up Date
    ''' </summary>
    ''' <remarks></remarks>
    Dim _IsOpenIconArrowUpDate As Boolean = False
    Public Property IsOpenIconArrowUpDate() As Boolean
        Get
            Return _IsOpenIconArrowUpDate
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowUpDate = value
            OnPropertyChanged("IsOpenIconArrowUpDate")
        End Set
    End Property
    ''' <summary>
    ''' Icon down Date
    ''' </summary>
    ''' <remarks></remarks>
    Dim _IsOpenIconArrowDownDate As Boolean = False
    Public Property IsOpenIconArrowDownDate() As Boolean
        Get
            Return _IsOpenIconArrowDownDate
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowDownDate = value
            OnPropertyChanged("IsOpenIconArrowDownDate")
        End Set
    End Property
    ''' <summary>
    ''' Backing field for the up arrow on the similarity column.
    ''' </summary>
    Dim _IsOpenIconArrowUpSimilarity As Boolean = False

    ''' <summary>
    ''' Sort-direction icon for the similarity column, raising change notification like the others.
    ''' </summary>
    Public Property IsOpenIconArrowUpSimilarity() As Boolean
        Get
            Return _IsOpenIconArrowUpSimilarity
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowUpSimilarity = value
            OnPropertyChanged("IsOpenIconArrowUpSimilarity")
        End Set
    End Property
    ''' <summary>
    ''' Backing field for the down arrow on the similarity column.
    ''' </summary>
    Dim _IsOpenIconArrowDownSimilarity As Boolean = False

    Public Property IsOpenIconArrowDownSimilarity() As Boolean
        Get
            Return _IsOpenIconArrowDownSimilarity
        End Get
        Set(ByVal value As Boolean)
            _IsOpenIconArrowDownSimilarity = value
            OnPropertyChanged("IsOpenIconArrowDownSimilarity")
        End Set
    End Property
    ''' <summary>
    ''' The preference handler is removed first, so no settings callback reaches a disposed
    ''' instance. Items still in the queue never reached the list and are disposed here. Items
    ''' already in the list are not disposed by this method. The queue is then set to Nothing before
    ''' the base class disposes.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler PreferenceViewModel.GetInstance().OnGetPopupAlarmStatus, AddressOf GetPopupAlarmStatus
        If AlarmItemCacheQueue IsNot Nothing Then
            For Each item In AlarmItemCacheQueue
                item.Dispose()
            Next
            AlarmItemCacheQueue.Clear()
            AlarmItemCacheQueue = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
