' Runs the alarm list of the event-monitor workspace: it keeps the alarm results and a status
' filter over them, opens one alarm's detail view with an embedded playback player, and turns the
' player's registration requests into face, people or vehicle watchlist windows. The host answers
' permission checks and detail lookups by handling three events whose ByRef arguments it fills in;
' with no handler attached, those answers stay False or Nothing. AlarmItemSelected and
' _VideoController are the shared state: OpenDetailAlarmItem replaces both after calling
' CloseDetailAlarmItem, and the menu, research and action methods all work on whatever item is
' selected at the time. Status actions go to the server asynchronously, and only a confirmed
' change of status is copied onto the local item.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MediaControl
Imports Newtonsoft.Json

''' <summary>
''' View model bound by WPF through INotifyPropertyChanged; Dispose releases the selected item, both
''' result lists, the player and the menu model.
''' </summary>
Public Class AlarmParam
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' Raised by GetDetailPeopleAlarmItem; a handler must assign the ByRef item, otherwise the
    ''' caller gets Nothing back.
    ''' </summary>
    Public Event OnHandleGetDetailPeopleAlarmItem(ByRef peopleAlarmEventItem As PeopleAlarmEventItem, ByVal matchingListID As String)
    ''' <summary>
    ''' Vehicle counterpart of the people lookup, raised by GetDetailVehicleAlarmItem with the same
    ''' ByRef contract.
    ''' </summary>
    Public Event OnHandleGetDetailVehicleAlarmItem(ByRef vehicleAlarmEventItem As VehicleAlarmEventItem, ByVal matchingListID As String)
    ''' <summary>
    ''' Raised by SettingFaceRegistrationButton with three False flags; handlers set the ones the
    ''' logged-in user is allowed, and with no handler every flag stays False.
    ''' </summary>
    Public Event OnHandleValidPermissionWatchlist(ByRef permissionFaceWatchlist As Boolean, ByRef permissionPeopleWatchlist As Boolean, ByRef permissionVehicleWatchlist As Boolean)
#Region "Properties"


#Region "Current Login User"
    Private Property _CurrentLoginUser As String
#End Region

#Region "Thumbnail List Layout Resize"
    ''' <summary>
    ''' Player of the currently open detail alarm, created anew in each OpenDetailAlarmItem call and
    ''' disposed by CloseDetailAlarmItem or Dispose; the face registration button also hands it to
    ''' its window.
    ''' </summary>
    Private _VideoController As ASM300VideoPlayer
#End Region

#Region "Display message - processing"
    Private _IsDisplayMessageProcessing As Boolean = False
    Public Property IsDisplayMessageProcessing() As Boolean
        Get
            Return _IsDisplayMessageProcessing
        End Get
        Set(value As Boolean)
            _IsDisplayMessageProcessing = value
            OnPropertyChanged("IsDisplayMessageProcessing")
        End Set
    End Property
#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names are passed as plain strings, so each must match its property exactly or bound
    ''' controls will not refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Alarm List Result"
    ''' <summary>
    ''' Collection the alarm grid shows; FilterAlarmByStatus replaces it with a new filtered
    ''' collection, and the setter notifies so bindings pick up the new instance.
    ''' </summary>
    Private _ListAlarmItemResult As ObservableCollection(Of AlarmItemViewModel)
    Public Property ListAlarmItemResult() As ObservableCollection(Of AlarmItemViewModel)
        Get
            Return _ListAlarmItemResult
        End Get
        Set(value As ObservableCollection(Of AlarmItemViewModel))
            _ListAlarmItemResult = value
            OnPropertyChanged("ListAlarmItemResult")
        End Set
    End Property
#End Region
#Region "Filter By Status"
    ''' <summary>
    ''' The three status flags start False on construction; ResetFilterByStatus turns all of them
    ''' on, and GetStatusFilterConditions maps each one to a server status string.
    ''' </summary>
    Private _IsFilterByStatusNew As Boolean
    Public Property IsFilterByStatusNew() As Boolean
        Get
            Return _IsFilterByStatusNew
        End Get
        Set(value As Boolean)
            _IsFilterByStatusNew = value
            OnPropertyChanged("IsFilterByStatusNew")
        End Set
    End Property

    Private _IsFilterByStatusViewed As Boolean
    Public Property IsFilterByStatusViewed() As Boolean
        Get
            Return _IsFilterByStatusViewed
        End Get
        Set(value As Boolean)
            _IsFilterByStatusViewed = value
            OnPropertyChanged("IsFilterByStatusViewed")
        End Set
    End Property

    Private _IsFilterByStatusDismissed As Boolean
    Public Property IsFilterByStatusDismissed() As Boolean
        Get
            Return _IsFilterByStatusDismissed
        End Get
        Set(value As Boolean)
            _IsFilterByStatusDismissed = value
            OnPropertyChanged("IsFilterByStatusDismissed")
        End Set
    End Property

    ''' <summary>
    ''' Open state of the status-filter popup, kept here so the view can bind to it.
    ''' </summary>
    Private _IsOpenPopupStatusFilter As Boolean
    Public Property IsOpenPopupStatusFilter() As Boolean
        Get
            Return _IsOpenPopupStatusFilter
        End Get
        Set(value As Boolean)
            _IsOpenPopupStatusFilter = value
            OnPropertyChanged("IsOpenPopupStatusFilter")
        End Set
    End Property


    ''' <summary>
    ''' Unfiltered source list that FilterAlarmByStatus reads from; its setter raises no change
    ''' notification because nothing binds to it directly.
    ''' </summary>
    Private _ListAlarmItemResultToFilter As ObservableCollection(Of AlarmItemViewModel)
    Public Property ListAlarmItemResultToFilter() As ObservableCollection(Of AlarmItemViewModel)
        Get
            Return _ListAlarmItemResultToFilter
        End Get
        Set(value As ObservableCollection(Of AlarmItemViewModel))
            _ListAlarmItemResultToFilter = value
        End Set
    End Property

#End Region
#Region "Selected Alarm Item"
    ''' <summary>
    ''' Item whose detail view is open; the setter raises no notification, and the selection is
    ''' shown through the item's own IsSelect flag.
    ''' </summary>
    Private _AlarmItemSelected As AlarmItemViewModel
    Public Property AlarmItemSelected() As AlarmItemViewModel
        Get
            Return _AlarmItemSelected
        End Get
        Set(value As AlarmItemViewModel)
            _AlarmItemSelected = value
        End Set
    End Property
#End Region
#Region "Menu model"
    Public Property PluginMenuModel As PluginMenuViewModel
#End Region
#Region "CameraInfoList"
    ''' <summary>
    ''' Camera list passed to the people and vehicle watchlist windows; it starts empty in the
    ''' constructor.
    ''' </summary>
    Private _CameraInfoList As List(Of CameraViewModel)
    Protected Property CameraInfoList As List(Of CameraViewModel)
        Get
            Return _CameraInfoList
        End Get
        Set(value As List(Of CameraViewModel))
            _CameraInfoList = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Set by Dispose(Boolean) so that later Dispose calls skip the cleanup.
    ''' </summary>
    Public _DisposedValue As Boolean
#End Region
    ''' <summary>
    ''' Both lists and the menu model exist from construction on, so the filter and dispose code can
    ''' use them without null checks until Dispose sets them to Nothing.
    ''' </summary>
    Public Sub New()
        ListAlarmItemResultToFilter = New ObservableCollection(Of AlarmItemViewModel)
        CameraInfoList = New List(Of CameraViewModel)

        If _ListAlarmItemResult Is Nothing Then
            _ListAlarmItemResult = New ObservableCollection(Of AlarmItemViewModel)
        End If
        AlarmItemSelected = Nothing
        PluginMenuModel = New PluginMenuViewModel
    End Sub
    ''' <summary>
    ''' Opens live video for the alarm's camera, or reuses the one live window if it already shows
    ''' the same channel; items with no CameraInfo only get the camera-not-configured message.
    ''' </summary>
    Public Sub OpenLiveVideoWindow(alarmItem As AlarmItemViewModel)
        Try
            If alarmItem.CameraInfo Is Nothing Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.CameraNotConfigMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Exit Sub
            End If
            ' Recorder address, port, channel and capability come from CameraInfo; the stored NXR
            ' user name and password pass through Utilities.AES256Decrypt with RequestAPI.Salt
            ' before use.
            Dim recorderInfo = New RecoderInfo With {
                .CameraTitle = alarmItem.CameraInfo.CameraName,
                .IPAddress = alarmItem.CameraInfo.NXRIPAddr,
                .Port = alarmItem.CameraInfo.NXRPort,
                .UserName = Utilities.AES256Decrypt(alarmItem.CameraInfo.NXRUsername, RequestAPI.Salt),
                .Password = Utilities.AES256Decrypt(alarmItem.CameraInfo.NXRPassword, RequestAPI.Salt),
                .ChanelID = alarmItem.CameraInfo.NXRChannel,
                .Capability = alarmItem.CameraInfo.Capability,
                .CameraID = alarmItem.CameraInfo.CameraID
            }
            ' Looks up the first open LiveVideoWindow among the application's windows, so at most
            ' one live window is reused or replaced.
            Dim liveVideoWindowOpening As LiveVideoWindow = (From w In Application.Current.Windows.OfType(Of LiveVideoWindow)() Where TypeOf w Is LiveVideoWindow).FirstOrDefault
            If liveVideoWindowOpening IsNot Nothing Then
                Dim playbackVideoModel = DirectCast(liveVideoWindowOpening.DataContext, PlaybackModel)
                ' Same channel as the open window: nothing happens and the existing live view
                ' stays up.
                If recorderInfo.ChanelID.Equals(playbackVideoModel.Recorder.ChanelID) Then
                Else
                    ' A window on another channel is disposed and closed before the new one opens,
                    ' so two live players never run side by side.
                    liveVideoWindowOpening.Dispose()
                    liveVideoWindowOpening.Close()
                    OpenLivePlayback(recorderInfo)
                End If
            Else
                OpenLivePlayback(recorderInfo)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The Using block disposes the window once the dialog call returns; when the NVR cannot be
    ''' reached, only the disconnected message is shown.
    ''' </summary>
    Private Sub OpenLivePlayback(recorder As RecoderInfo)
        Using videoPlayback = New LiveVideoWindow(recorder)
            If videoPlayback.IsNVRConnected() Then
                Utilities.OpenSubWindowDialog(videoPlayback)
            Else
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.RecoderDisconnectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Opening a detail runs in order: close the previous detail, select the new item, set its
    ''' flags and panel height, load the analysis view, force layout, size and connect a new player,
    ''' then mark an unchecked alarm as viewed.
    ''' </summary>
    Public Sub OpenDetailAlarmItem(newAlarmItem As AlarmItemViewModel, selectedTab As Constants.EventMonitorTabSelected, dataGridParent As DataGrid)
        Try
            If newAlarmItem.CameraInfo Is Nothing Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.CameraNotConfigMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Exit Sub
            End If
            ' Runs before the new selection is stored, so the previous item is deselected and the
            ' previous player is disposed.
            CloseDetailAlarmItem()
            ' Must be set before SettingDetailAlarmItem, because GetHighScoreAttributes reads
            ' AlarmItemSelected.MatchingListId.
            AlarmItemSelected = newAlarmItem
            AlarmItemSelected.IsSelect = True
            ' Filled through ByRef by SettingDetailAlarmItem with 269 or 199, then passed to
            ' LoadAnalysisInformation as the analysis height.
            Dim analyisActualHeight = 0.0
            SettingDetailAlarmItem(AlarmItemSelected, analyisActualHeight)

            If AlarmItemSelected.CameraInfo IsNot Nothing Then
                ' The analysis view is built on the UI dispatcher because it produces bound
                ' objects for the detail row.
                Application.Current.Dispatcher.Invoke(
                    Sub()
                        AlarmItemSelected.AnalysisItem = ResponseWrapper.LoadAnalysisInformation(AlarmItemSelected.CameraInfo, AlarmItemSelected.ThumbnailResponseData, AlarmItemSelected.EventType.ToString.ToLower(), analyisActualHeight)
                        AlarmItemSelected.AnalysisItem.SetDisplayDetectedInfoTab(Constants.PluginWorkspaceType.EventMonitor, selectedTab, AlarmItemSelected.EventType)
                    End Sub)
                ' Forcing arrange, measure and UpdateLayout lets the freshly expanded detail row
                ' get real sizes before GetPlaybackVideoSize measures the VideoWorkspaceGrid
                ' panel.
                dataGridParent.InvalidateArrange()
                dataGridParent.InvalidateMeasure()
                dataGridParent.InvalidateVisual()
                dataGridParent.UpdateLayout()
                ' Unlike the live recorder, this one carries PlayDate set to the alarm time, so
                ' playback starts at the alarm.
                Dim recorder = New RecoderInfo With {
                    .IPAddress = AlarmItemSelected.CameraInfo.NXRIPAddr,
                    .Port = AlarmItemSelected.CameraInfo.NXRPort,
                    .UserName = Utilities.AES256Decrypt(AlarmItemSelected.CameraInfo.NXRUsername, RequestAPI.Salt),
                    .Password = Utilities.AES256Decrypt(AlarmItemSelected.CameraInfo.NXRPassword, RequestAPI.Salt),
                    .ChanelID = AlarmItemSelected.CameraInfo.NXRChannel,
                    .CameraID = AlarmItemSelected.CameraInfo.CameraID,
                    .Capability = AlarmItemSelected.CameraInfo.Capability,
                    .PlayDate = AlarmItemSelected.DateItem,
                    .CameraTitle = AlarmItemSelected.CameraInfo.CameraName
                    }
                ' If the detail panel is not found, the returned Rect has zero width and height
                ' and the player is created at that size.
                Dim playbackSizeinfo = GetPlaybackVideoSize(AlarmItemSelected.AnalysisItem)
                'Init player controller
                Dim scrollViewer1 As ScrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(dataGridParent)
                _VideoController = New ASM300VideoPlayer(scrollViewer1, playbackSizeinfo.Width, playbackSizeinfo.Height, recorder)
                _VideoController.EnableResearchObjectWhenVideoPaused = False
                ' These handlers stay attached to the player until Dispose removes them; the face
                ' handler is the overload that takes a Base64 thumbnail.
                AddHandler _VideoController.OnOpenFaceRegistrationWindow, AddressOf OpenFaceRegistrationWindow
                AddHandler _VideoController.OnOpenPeopleRegistrationWindow, AddressOf OpenPeopleRegistrationWindow
                AddHandler _VideoController.OnOpenVehicleRegistrationWindow, AddressOf OpenVehicleRegistrationWindow

                ' The player is only attached to the item when the NVR answers; otherwise the item
                ' keeps no VideoWorkspaceItem and the disconnected message is shown.
                If _VideoController.IsNVRConnected() Then
                    ' Viewing an alarm moves it from "unchecked" to "viewed"; any other status is
                    ' left unchanged.
                    If newAlarmItem.ConfirmedStatus.Equals("unchecked") Then
                        newAlarmItem.UpdateAlarm("viewed")
                    End If

                    AlarmItemSelected.VideoWorkspaceItem = _VideoController
                Else
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.RecoderDisconnectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Handler for the player's face registration request, fed with a thumbnail the player picked;
    ''' the channel stays 0 when the selected item has no CameraInfo.
    ''' </summary>
    Private Sub OpenFaceRegistrationWindow(base64ThumbnailSelected As String)
        Try
            Dim chanel As Integer = 0
            If AlarmItemSelected.CameraInfo IsNot Nothing Then
                chanel = AlarmItemSelected.CameraInfo.NXRChannel
            End If
            ' No second face registration window opens while one is already active.
            If Not Utilities.IsWindowActivated(Of OSDFaceRegistrationWindow) Then
                Dim faceRegistrationWindow As New OSDFaceRegistrationWindow(chanel, base64ThumbnailSelected)
                If faceRegistrationWindow IsNot Nothing Then
                    Utilities.OpenSubWindowDialog(faceRegistrationWindow)
                End If
                ' Dispose runs after the dialog call returns, so the window's resources are freed
                ' when it closes.
                faceRegistrationWindow.Dispose()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Handler for the player's people registration request; it does nothing without attributes,
    ''' and otherwise asks the server for the existing people watchlists to choose a default name.
    ''' </summary>
    Private Sub OpenPeopleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
        Try
            If attributes Is Nothing OrElse attributes.Count = 0 Then
                Exit Sub
            End If
            'Checking through the API to see if there are already 10 Suspicious people watchlists
            Dim request As New GetMatchingRequest()
            ' Default name kept when the watchlist query fails or returns no list: the resource
            ' name followed by " 01".
            Dim defaultItemName = $"{My.Resources.Resources.SuspiciousPeopleWatchlistName} 01"
            Dim result As SectionPeopleGetResponse = RequestAPI.GetInstance().GetPeopleWatchlist(request)
            ' Status is compared case-sensitively with "true", and ResultBody must carry a
            ' MatchingList, or the default name stays unchanged.
            If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) AndAlso result.ResultBody.MatchingList IsNot Nothing Then
                If result.ResultBody.ResultCount > 11 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistItemExceedMessage, My.Resources.Resources.PeopleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                    Exit Sub
                End If
                'Create default Suspicious people watchlist name
                'In case having found no Suspicious people watchlists in the system, we will create the default name starting from 01
                'In case having found some Suspicious people watchlists in the system, we will increase the count by 1.
                'For example: The first Suspicious people watchlist is then named as "Suspicious People 01"
                'Then the second created name is named as "Suspicious People 02", etc; up to "Suspicious people 10".
                Dim watchlistNameIndex = $"{My.Resources.Resources.SuspiciousPeopleWatchlistName} {(result.ResultBody.ResultCount + 1).ToString().PadLeft(2, "0"c)}"
                ' Counts existing lists whose name contains the next index name; with ResultCount
                ' 3 the search text is the resource name plus " 04", since 3 + 1 is padded to two
                ' digits.
                Dim withoutSuspeciousSetupItemCount = result.ResultBody.MatchingList.Where(Function(a) a.MatchingListName.Contains(watchlistNameIndex)).Count()
                ' The final name comes from Utilities.GeneratePeopleWatchlistName, given the
                ' number of lists returned and the count above.
                defaultItemName = Utilities.GeneratePeopleWatchlistName(result.ResultBody.MatchingList.Count, withoutSuspeciousSetupItemCount)
            End If
            Dim vehicleColor As String = "color"

            ' The people window opens only when no RegistrationWatchlistControl is active, and it
            ' is disposed after the dialog call returns.
            If Not Utilities.IsWindowActivated(Of RegistrationWatchlistControl) Then
                Dim watchlistSetupWindow = New RegistrationWatchlistControl(Constants.ControlParmeterType.PeopleWatchlist, defaultItemName, CameraInfoList, base64ThumbnailSelected, attributes, vehicleColor)
                Utilities.OpenSubWindowDialog(watchlistSetupWindow)
                watchlistSetupWindow.Dispose()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the people handler, but it queries the vehicle watchlists and builds names from
    ''' the vehicle resource and Utilities.GenerateVehicleWatchlistName.
    ''' </summary>
    Private Sub OpenVehicleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
        Try
            If attributes Is Nothing OrElse attributes.Count = 0 Then
                Exit Sub
            End If
            'Checking through the API to see if there are already 10 Suspicious vehicles watchlists
            Dim request As New GetMatchingRequest()
            Dim defaultItemName = $"{My.Resources.Resources.SuspiciousVehicleWatchlistName} 01"
            Dim result As SectionVehicleGetResponse = RequestAPI.GetInstance().GetVehicleWatchlist(request)
            If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) AndAlso result.ResultBody.MatchingList IsNot Nothing Then
                If result.ResultBody.ResultCount > 11 Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistItemExceedMessage, My.Resources.Resources.VehicleWatchlistSetupTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                    Exit Sub
                End If
                'Create default Suspicious vehicle watchlist name
                'In case having found no Suspicious vehicles watchlists in the system, we will create the default name starting from 01
                'In case having found some Suspicious vehicles watchlists in the system, we will increase the count by 1.
                'For example: The first Suspicious vehicle watchlist is then named as "Suspicious Vehicle 01"
                'Then the second created name is named as "Suspicious Vehicle 02", etc; up to "Suspicious Vehicle 10".
                Dim watchlistNameIndex = $"{My.Resources.Resources.SuspiciousVehicleWatchlistName} {(result.ResultBody.ResultCount + 1).ToString().PadLeft(2, "0"c)}"
                Dim withoutSuspeciousSetupItemCount = result.ResultBody.MatchingList.Where(Function(a) a.MatchingListName.Contains(watchlistNameIndex)).Count()
                defaultItemName = Utilities.GenerateVehicleWatchlistName(result.ResultBody.MatchingList.Count, withoutSuspeciousSetupItemCount)
            End If

            Dim vehicleColor As String = "color"

            ' Shares the single-window check with the people flow, because both use
            ' RegistrationWatchlistControl.
            If Not Utilities.IsWindowActivated(Of RegistrationWatchlistControl) Then
                Dim watchlistSetupWindow = New RegistrationWatchlistControl(Constants.ControlParmeterType.VehicleWatchlist, defaultItemName, CameraInfoList, base64ThumbnailSelected, attributes, vehicleColor)
                Utilities.OpenSubWindowDialog(watchlistSetupWindow)
                watchlistSetupWindow.Dispose()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the "MainDetailItem" grid above obj, then its "VideoWorkspaceGrid" dock panel, and
    ''' returns that panel's absolute placement.
    ''' </summary>
    Private Function GetPlaybackVideoSize(obj As Object) As Rect
        Dim parentGrid As Grid = Utilities.FindVisualParent(Of Grid)(obj, "MainDetailItem")
        If parentGrid IsNot Nothing Then
            Dim playbackGrid As DockPanel = Utilities.FindChild(Of DockPanel)(parentGrid, "VideoWorkspaceGrid")
            If playbackGrid IsNot Nothing Then
                Return Utilities.GetAbsolutePlacement(playbackGrid, True)
            End If
        End If
        ' Nothing for a Rect is the default value, so callers get zero width and height instead of
        ' a null.
        Return Nothing
    End Function
    ''' <summary>
    ''' Resizes the player's video container to the current detail panel size; senders that are not
    ''' exactly ASM300VideoPlayer are ignored.
    ''' </summary>
    Private Sub ASM300VideoPlayer_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            If sender.GetType() = GetType(ASM300VideoPlayer) Then
                Dim playbackSizeinfo As Rect = GetPlaybackVideoSize(sender)
                CType(sender, ASM300VideoPlayer).VideoContainerResizeChanged(playbackSizeinfo.Width, playbackSizeinfo.Height)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the flags that choose which detail controls show, and picks the analysis height through
    ''' analyisActualHeight.
    ''' </summary>
    Private Sub SettingDetailAlarmItem(ByRef alarmItem As AlarmItemViewModel, ByRef analyisActualHeight As Double)
        alarmItem.IsPeopleAlarmItem = False
        alarmItem.IsVehicleAlarmItem = False
        ' The face flag needs both a Face event and the face permission granted by the host
        ' handler.
        alarmItem.IsFaceAlarmItem = SettingFaceRegistrationButton(alarmItem)
        If alarmItem.EventType.Equals(Constants.SystemType.People) Then
            alarmItem.IsPeopleAlarmItem = True
        End If
        If alarmItem.EventType.Equals(Constants.SystemType.Vehicle) Then
            alarmItem.IsVehicleAlarmItem = True
        End If
        alarmItem.IsMobileConnected = Utilities.GetStatusMobileConnected()
        ' The further-action area collapses only when every flag is False, mobile connection
        ' included, and the analysis then gets the taller 269; for example, a face alarm the user
        ' may register sets IsFaceAlarmItem, so the height is 199.
        If alarmItem.IsPeopleAlarmItem = False AndAlso alarmItem.IsFaceAlarmItem = False AndAlso alarmItem.IsAIVMDOrSoundItem = False AndAlso alarmItem.IsOccupancy = False AndAlso alarmItem.IsVehicleAlarmItem = False AndAlso alarmItem.IsAnomalyAlarmItem = False AndAlso alarmItem.IsMobileConnected = False Then
            alarmItem.IsCollapsedFurtherAction = True
            analyisActualHeight = 269
        Else
            alarmItem.IsCollapsedFurtherAction = False
            analyisActualHeight = 199
        End If
        ' People items also receive their high-score attributes, and the second research option is
        ' allowed only when the reduced subset of those attributes is not empty.
        If TypeOf (alarmItem) Is PeopleAlarmViewModel Then
            CType(alarmItem, PeopleAlarmViewModel).IsAllowResearchPeopleOption2 = False
            Dim peopleAttibutes As List(Of HighScoreAttribute) = GetHighScoreAttributes()
            Dim peopleAttributeSimilarResult = ResponseWrapper.GetAttributesSimilarLessMissResult(peopleAttibutes)
            If peopleAttributeSimilarResult.Count > 0 Then
                CType(alarmItem, PeopleAlarmViewModel).IsAllowResearchPeopleOption2 = True
            End If
            CType(alarmItem, PeopleAlarmViewModel).PeopleAttributes = peopleAttibutes
        End If
    End Sub
    ''' <summary>
    ''' Setting Face Registration button visible.
    ''' Condition
    ''' - Current execute module is Alarm Monitor.
    ''' - Current type of alarm item is Face.
    ''' - Login user has permission Face Watchlist.
    ''' </summary>
    ''' <param name="alarmItem"></param>
    ''' <returns></returns>
    Private Function SettingFaceRegistrationButton(alarmItem As AlarmItemViewModel) As Boolean
        ' Without a permission handler all flags stay False, so the face button stays hidden; the
        ' event type is compared case-insensitively with Face through its string form.
        Dim valueReuslt As Boolean = False
        Dim isPermissionFaceImportation As Boolean = False
        Dim isPermissionPeopleWatchlist As Boolean = False
        Dim isPermissionVehicleWatchlist As Boolean = False
        RaiseEvent OnHandleValidPermissionWatchlist(isPermissionFaceImportation, isPermissionPeopleWatchlist, isPermissionVehicleWatchlist)
        If isPermissionFaceImportation Then
            If alarmItem.EventType.ToString.ToLower.Equals(Constants.SystemType.Face.ToString.ToLower) Then
                valueReuslt = True
            End If
        End If
        Return valueReuslt
    End Function
    ''' <summary>
    ''' clearAllData True clears the result list and disposes and drops the selected item for a new
    ''' search; False only deselects, closes research popups and playback, and keeps the reference;
    ''' either way the player is disposed.
    ''' </summary>
    Public Sub CloseDetailAlarmItem(Optional clearAllData As Boolean = False)
        Try
            If clearAllData AndAlso ListAlarmItemResult IsNot Nothing Then 'New search alarm clear all data
                ListAlarmItemResult.Clear()
            End If
            If AlarmItemSelected IsNot Nothing Then
                ' The kept selection lets later calls still act on the last opened item after its
                ' detail is closed.
                If clearAllData = False Then
                    AlarmItemSelected.IsSelect = False
                    If TypeOf (AlarmItemSelected) Is PeopleAlarmViewModel Then
                        CType(AlarmItemSelected, PeopleAlarmViewModel).IsOpenResearchPopup = False
                    End If
                    If TypeOf (AlarmItemSelected) Is VehicleAlarmViewModel Then
                        CType(AlarmItemSelected, VehicleAlarmViewModel).IsOpenResearchPopup = False
                    End If
                    AlarmItemSelected.ClosePlaybackDetailAlarmItem()
                Else
                    AlarmItemSelected.Dispose()
                    AlarmItemSelected = Nothing
                End If
            End If
            ' Nulling the field lets a second call, or Dispose, skip the player.
            If _VideoController IsNot Nothing Then
                _VideoController.Dispose()
                _VideoController = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Open People search option
    ''' </summary>
    Public Sub OpenPeopleSearchOption()
        ' The open and close option methods only flip popup flags, and only when the selection is
        ' of the matching people or vehicle type.
        If AlarmItemSelected IsNot Nothing AndAlso TypeOf (AlarmItemSelected) Is PeopleAlarmViewModel Then
            CType(AlarmItemSelected, PeopleAlarmViewModel).IsOpenResearchPopup = True
        End If
    End Sub
    ''' <summary>
    ''' Open Vehicle search option
    ''' </summary>
    Public Sub OpenVehicleSearchOption()
        If AlarmItemSelected IsNot Nothing AndAlso TypeOf (AlarmItemSelected) Is VehicleAlarmViewModel Then
            CType(AlarmItemSelected, VehicleAlarmViewModel).IsOpenResearchPopup = True
        End If
    End Sub
    ''' <summary>
    ''' Open action alarm selection
    ''' </summary>
    Public Sub OpenActionAlarmSelect()
        If AlarmItemSelected IsNot Nothing Then
            AlarmItemSelected.IsOpenAlarmActionSelect = True
        End If
    End Sub
    ''' <summary>
    ''' Close People search option
    ''' </summary>
    Public Sub ClosePeopleSearchOption()
        If AlarmItemSelected IsNot Nothing AndAlso TypeOf (AlarmItemSelected) Is PeopleAlarmViewModel Then
            CType(AlarmItemSelected, PeopleAlarmViewModel).IsOpenResearchPopup = False
        End If
    End Sub
    ''' <summary>
    ''' Close Vehicle search option
    ''' </summary>
    Public Sub CloseVehicleSearchOption()
        If AlarmItemSelected IsNot Nothing AndAlso TypeOf (AlarmItemSelected) Is VehicleAlarmViewModel Then
            CType(AlarmItemSelected, VehicleAlarmViewModel).IsOpenResearchPopup = False
        End If
    End Sub
    ''' <summary>
    ''' Runs a recording search for the selected people alarm: the default uses all its attributes,
    ''' the other option the reduced subset; a missing or non-people selection does nothing.
    ''' </summary>
    Public Sub ResearchPeopleByOption(Optional isDefaultResearch As Boolean = True)
        Try
            If AlarmItemSelected Is Nothing Then
                Exit Sub
            End If
            Dim peopleAlarmItem As PeopleAlarmViewModel = Nothing
            If TypeOf (AlarmItemSelected) Is PeopleAlarmViewModel Then
                ' The TypeOf check above makes this implicit narrowing to PeopleAlarmViewModel
                ' hold at run time.
                peopleAlarmItem = AlarmItemSelected
            End If
            If peopleAlarmItem Is Nothing Then
                Exit Sub
            End If
            Dim peopleAttributes As New List(Of HighScoreAttribute)
            If isDefaultResearch Then
                peopleAttributes = peopleAlarmItem.PeopleAttributes
            Else
                peopleAttributes = ResponseWrapper.GetAttributesSimilarLessMissResult(peopleAlarmItem.PeopleAttributes)
            End If
            ' The reduced subset is the search for fewer missed results, so it runs at low similarity.
            OpenResearchWorkspace(peopleAttributes, Not isDefaultResearch)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the research on to a recording search of its own in a workspace of the VI host, as
    ''' PluginRecordingWorkspace opens one. ASM300 runs recording search as a sub-plug-in by name and
    ''' Genetec as a page, and neither can take the attributes: there the host has no window
    ''' controller and nothing opens.
    ''' </summary>
    Private Sub OpenResearchWorkspace(attributes As List(Of HighScoreAttribute), isSetSimilarityToLow As Boolean)
        Dim controller = ElviVex.PluginSDK.ClientPlugin.GetWindowController()
        If controller IsNot Nothing Then
            controller.OpenWorkspace(My.Resources.MultiAIRecordingSearch, String.Empty, New RecordingSearchControl(attributes, ResponseWrapper.GetCurrentLoginUser(), isSetSimilarityToLow), ElviVex.PluginSDK.WorkspaceOptions.WorkspaceOption.HideSidePanel)
        End If
    End Sub

    ''' <summary>
    ''' Turns the host's people detail into search attributes, picking for each attribute name the
    ''' text content, the color content or the exclude flag.
    ''' </summary>
    Private Function GetHighScoreAttributes() As List(Of HighScoreAttribute)
        Dim attributes As New List(Of HighScoreAttribute)
        Try
            ' Relies on AlarmItemSelected already being set; the detail itself comes from the host
            ' handler, and the result is empty if none answers.
            Dim detailAlarmItem As PeopleAlarmEventItem = GetDetailPeopleAlarmItem(AlarmItemSelected.MatchingListId)
            If detailAlarmItem IsNot Nothing Then
                If detailAlarmItem.ItemContentTooltips IsNot Nothing Then
                    For Each detailPeopleMatchingItem As DetailPeopleMatchingItem In detailAlarmItem.ItemContentTooltips
                        For Each itemType As String In detailPeopleMatchingItem.Attributes
                            ' Attribute names not listed in any case are skipped and add nothing.
                            Select Case itemType
                                Case "gender", "age", "hair_style", "upper_garment", "lower_garment", "belongings", "sunglasses", "beard", "face_mask"
                                    ConvertToHighScoreAttribute(attributes, itemType, detailPeopleMatchingItem.Content)
                                Case "hair_color", "upper_color", "lower_color"
                                    ConvertToHighScoreAttribute(attributes, itemType, detailPeopleMatchingItem.ColorContent)
                                Case "exclude_hair_color", "exclude_upper_color"
                                    SetExcludeColorAttribute(attributes, itemType, detailPeopleMatchingItem.IsExcludedItem)
                            End Select
                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' On any failure the partly filled list is emptied, so callers get either every
            ' attribute or none.
            attributes.Clear()
        End Try
        Return attributes
    End Function
    ''' <summary>
    ''' Returns whatever the host handler assigned to the ByRef item, or Nothing when no handler
    ''' sets it.
    ''' </summary>
    Public Function GetDetailPeopleAlarmItem(matchingListId As String) As PeopleAlarmEventItem
        Dim peopleAlarmEventItem As PeopleAlarmEventItem = Nothing
        RaiseEvent OnHandleGetDetailPeopleAlarmItem(peopleAlarmEventItem, matchingListId)
        Return peopleAlarmEventItem
    End Function
    Public Function GetDetailVehicleAlarmItem(matchingListId As String) As VehicleAlarmEventItem
        Dim vehicleAlarmEventItem As VehicleAlarmEventItem = Nothing
        RaiseEvent OnHandleGetDetailVehicleAlarmItem(vehicleAlarmEventItem, matchingListId)
        Return vehicleAlarmEventItem
    End Function
    ''' <summary>
    ''' Converts display text to the value form searches use: System.Drawing color names such as
    ''' "HotPink" become the matching Constants.ColorValue name, and localized belonging, glasses,
    ''' beard and mask texts become "bag", "backpack", "yes" or "none".
    ''' </summary>
    Private Sub ConvertToHighScoreAttribute(ByRef attributes As List(Of HighScoreAttribute), type As String, value As String)
        Select Case type
            Case "hair_color"
                ' For hair only SaddleBrown is renamed; other hair colors pass through unchanged.
                If value = Color.SaddleBrown.Name Then
                    value = [Enum].GetName(GetType(Constants.ColorValue), Constants.ColorValue.brown)
                End If
            Case "upper_color", "lower_color"
                Select Case value
                    Case Color.SaddleBrown.Name
                        value = [Enum].GetName(GetType(Constants.ColorValue), Constants.ColorValue.brown)
                    Case Color.DarkViolet.Name
                        value = [Enum].GetName(GetType(Constants.ColorValue), Constants.ColorValue.purple)
                    Case Color.HotPink.Name
                        value = [Enum].GetName(GetType(Constants.ColorValue), Constants.ColorValue.pink)
                    Case Color.OrangeRed.Name
                        value = [Enum].GetName(GetType(Constants.ColorValue), Constants.ColorValue.red)
                End Select

            ' Cases compare against localized resource texts, so the value must match the current
            ' UI language; text that matches no case is kept as is.
            Case "belongings"
                Select Case value
                    Case My.Resources.Resources.DisplayTextBag
                        value = "bag"
                    Case My.Resources.Resources.DisplayTextBackpacks
                        value = "backpack"
                    Case My.Resources.Resources.DisplayTextNoBag
                        value = "none"
                End Select
            Case "sunglasses"
                Select Case value
                    Case My.Resources.Resources.DisplayTextSungGlasses
                        value = "yes"
                    Case My.Resources.Resources.DisplayTextNoGlasses
                        value = "none"
                End Select
            Case "beard"
                Select Case value
                    Case My.Resources.Resources.DisplayTextBeard
                        value = "yes"
                    Case My.Resources.Resources.DisplayTextNoBeard
                        value = "none"
                End Select
            Case "face_mask"
                Select Case value
                    Case My.Resources.Resources.DisplayTextMask
                        value = "yes"
                    Case My.Resources.Resources.DisplayTextNoMask
                        value = "none"
                End Select
        End Select
        ' Every call adds exactly one attribute, with the original type and the converted or
        ' unchanged value.
        attributes.Add(New HighScoreAttribute With {.AttributeItem = type, .AttributeValue = value})
    End Sub

    ''' <summary>
    ''' Exclude attributes carry the item's exclude flag as their value instead of a text.
    ''' </summary>
    Private Sub SetExcludeColorAttribute(ByRef attributes As List(Of HighScoreAttribute), type As String, excludeValue As Boolean)
        attributes.Add(New HighScoreAttribute With {.AttributeItem = type, .AttributeValue = excludeValue})
    End Sub
#Region "Button Functions"

    ''' <summary>
    ''' Face registration button: uses the selected item's detection image and the current player,
    ''' and keeps the channel at 0 when there is no CameraInfo.
    ''' </summary>
    Public Sub OpenFaceRegistrationWindow()
        Try
            Dim chanel As Integer = 0
            If AlarmItemSelected.CameraInfo IsNot Nothing Then
                chanel = AlarmItemSelected.CameraInfo.NXRChannel
            End If

            ' The Using block disposes the thumbnail once the dialog call returns.
            Using faceThumb As FaceThumbnail = New FaceThumbnail() With {.ThumbnailBase64 = AlarmItemSelected.Base64Detection}
                If Not Utilities.IsWindowActivated(Of OSDFaceRegistrationWindow) Then
                    Dim faceRegistrationWindow As New OSDFaceRegistrationWindow(_VideoController, chanel, faceThumb)
                    If faceRegistrationWindow IsNot Nothing Then
                        Utilities.OpenSubWindowDialog(faceRegistrationWindow)
                    End If
                End If
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Exports a clip from the alarm camera's recorder starting at the alarm time; items without
    ''' CameraInfo are ignored.
    ''' </summary>
    Public Sub ExportVideoPlayerFromMenu(alarmItem As AlarmItemViewModel)
        If alarmItem IsNot Nothing AndAlso alarmItem.CameraInfo IsNot Nothing Then
            Dim recorder = New RecoderInfo With {
                .IPAddress = alarmItem.CameraInfo.NXRIPAddr,
                .Port = alarmItem.CameraInfo.NXRPort,
                .UserName = Utilities.AES256Decrypt(alarmItem.CameraInfo.NXRUsername, RequestAPI.Salt),
                .Password = Utilities.AES256Decrypt(alarmItem.CameraInfo.NXRPassword, RequestAPI.Salt),
                .ChanelID = alarmItem.CameraInfo.NXRChannel,
                .CameraID = alarmItem.CameraInfo.CameraID,
                .PlayDate = alarmItem.DateItem
                }
            Utilities.ExportClip(recorder)
        End If
    End Sub

    ''' <summary>
    ''' Saves the detection bitmap under the alarm time; items without a bitmap are ignored.
    ''' </summary>
    Public Sub SaveThumbnailFromMenu(alarmItem As AlarmItemViewModel)
        If alarmItem IsNot Nothing AndAlso alarmItem.BitmapDetection IsNot Nothing Then
            Utilities.SaveImage(alarmItem.DateItem, alarmItem.BitmapDetection)
        End If
    End Sub
    ''' <summary>
    ''' Drags a thumbnail out as a file: the registered or detected Base64 image is written to a
    ''' temporary .bmp, offered as a file drop list, and deleted afterwards.
    ''' </summary>
    Public Sub DragDropThumbnail(dragSource As Object, isRegisteredImage As Boolean)
        If dragSource IsNot Nothing Then
            ' dragSource is typed Object, so DataContext is resolved late-bound at run time.
            If TypeOf dragSource.DataContext Is AlarmItemViewModel Then
                Dim oAlarmItem As AlarmItemViewModel = dragSource.DataContext
                Dim base64Image As String  'Base64 image
                If isRegisteredImage Then
                    base64Image = oAlarmItem.Base64Registered
                Else
                    base64Image = oAlarmItem.Base64Detection
                End If
                Dim imageName As String 'Image Name saved to desktop
                ' Nothing is written or dragged when the chosen image is empty or fails
                ' Utilities.ValidBase64String.
                If Not String.IsNullOrEmpty(base64Image) AndAlso Utilities.ValidBase64String(base64Image) Then
                    ' The file name is the alarm time in yyyyMMdd_HH_mm_ss form with a .bmp
                    ' extension.
                    imageName = $"{oAlarmItem.DateItem.ToString("yyyyMMdd_HH_mm_ss")}.bmp"
                    Dim imagePath As String = Utilities.WriteBase64ImgToFile(base64Image, imageName)  'Writing image to file
                    If Not String.IsNullOrEmpty(imagePath) AndAlso IO.File.Exists(imagePath) Then
                        Dim dataObj As DataObject = New DataObject()
                        dataObj.SetFileDropList(New Specialized.StringCollection From {imagePath})
                        ' WPF's DoDragDrop blocks until the drop ends, so the delete below runs
                        ' only after the target has had the file.
                        DragDrop.DoDragDrop(dragSource, dataObj, DragDropEffects.Move)
                        ' The file is deleted only if it is still at its path once the drag is
                        ' over.
                        If IO.File.Exists(imagePath) Then
                            IO.File.Delete(imagePath)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Maps the checked filters to server statuses: New to "unchecked", Viewed to "viewed",
    ''' Dismissed to "checked"; with nothing checked the list is empty.
    ''' </summary>
    Public Function GetStatusFilterConditions() As List(Of String)
        Dim items As New List(Of String)
        If IsFilterByStatusNew Then
            items.Add("unchecked")
        End If
        If IsFilterByStatusViewed Then
            items.Add("viewed")
        End If
        If IsFilterByStatusDismissed Then
            items.Add("checked")
        End If
        Return items
    End Function

    ''' <summary>
    ''' Rebuilds the shown list from the unfiltered source; server event types are kept whatever
    ''' their status, so with only Viewed checked an "unchecked" alarm disappears unless it is a
    ''' server event.
    ''' </summary>
    Public Sub FilterAlarmByStatus()
        ListAlarmItemResult = ListAlarmItemResultToFilter
        ListAlarmItemResult = New ObservableCollection(Of AlarmItemViewModel)(From x In ListAlarmItemResultToFilter Where GetStatusFilterConditions().Contains(x.ConfirmedStatus) OrElse EventMonitorAgent.IsServerEventType(x.EventType))
    End Sub

    ''' <summary>
    ''' Turning on all three flags means every status passes the filter.
    ''' </summary>
    Public Sub ResetFilterByStatus()
        IsFilterByStatusNew = True
        IsFilterByStatusViewed = True
        IsFilterByStatusDismissed = True
    End Sub
    ''' <summary>
    ''' Returns False only when all three statuses are on; for example, with Dismissed off it
    ''' returns True.
    ''' </summary>
    Public Function IsFilterByStatus() As Boolean
        If IsFilterByStatusNew AndAlso IsFilterByStatusViewed AndAlso IsFilterByStatusDismissed Then
            Return False
        End If
        Return True
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Frees the selected item, both lists, the player and the menu model once; the flag is set
    ''' even when disposing is False, so later calls skip all cleanup.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                If AlarmItemSelected IsNot Nothing Then
                    AlarmItemSelected.Dispose()
                    AlarmItemSelected = Nothing
                End If
                If ListAlarmItemResult IsNot Nothing Then
                    ListAlarmItemResult.Clear()
                    ListAlarmItemResult = Nothing
                End If
                If ListAlarmItemResultToFilter IsNot Nothing Then
                    ListAlarmItemResultToFilter.Clear()
                    ListAlarmItemResultToFilter = Nothing
                End If
                If _VideoController IsNot Nothing Then
                    ' These remove the handlers added in OpenDetailAlarmItem before the player is
                    ' disposed.
                    RemoveHandler _VideoController.OnOpenFaceRegistrationWindow, AddressOf OpenFaceRegistrationWindow
                    RemoveHandler _VideoController.OnOpenPeopleRegistrationWindow, AddressOf OpenPeopleRegistrationWindow
                    RemoveHandler _VideoController.OnOpenVehicleRegistrationWindow, AddressOf OpenVehicleRegistrationWindow
                    _VideoController.Dispose()
                    _VideoController = Nothing
                End If
                If PluginMenuModel IsNot Nothing Then
                    PluginMenuModel.Dispose()
                    PluginMenuModel = Nothing
                End If
                _CurrentLoginUser = Nothing
            End If
        End If
        _DisposedValue = True
    End Sub

    ''' <summary>
    ''' Public entry point that runs the full cleanup and tells the garbage collector not to
    ''' finalize this object.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Sends one action command for the alarm's camera and time; it returns True only when the
    ''' server status is exactly "true", and False on any other reply or on an exception, which is
    ''' logged.
    ''' </summary>
    Private Async Function SendActionAlarmRequest(command As String, alarmItem As AlarmItemViewModel) As Task(Of Boolean)
        Try
            ' The alarm time is converted to server time, then formatted with the en-US culture so
            ' the date and number format do not depend on the user's locale.
            Dim alarmDateLocal = Utilities.ConvertLocalToServerTime(alarmItem.DateItem)
            Dim request As AlarmActionRequest = New AlarmActionRequest With {
                .CameraID = alarmItem.CameraInfo.CameraID,
                .AlarmDateTime = alarmDateLocal.ToString("yyyy-MM-dd HH:mm:ss.fff", New Globalization.CultureInfo("en-US")),
                .Command = command
            }
            Dim result As AlarmActionResponse = Await RequestAPI.SendAlarmActionAsync(request)
            If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
                Return True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Closes the action popup, then maps the action name to a server command; unknown names, or no
    ''' selection, give False.
    ''' </summary>
    Public Async Function ActionAlarmRequest(alarmAction As String) As Task(Of Boolean)
        Dim result As Boolean = False
        If AlarmItemSelected IsNot Nothing Then
            AlarmItemSelected.IsOpenAlarmActionSelect = False
            Select Case alarmAction
                Case "ActionAlarmChangeStatus"
                    result = Await SendActionAlarmRequest("checked", AlarmItemSelected)
                    ' Only the status change updates the local item, and only after the server
                    ' confirms; the aux and reset commands leave ConfirmedStatus unchanged.
                    If result = True Then
                        AlarmItemSelected.ConfirmedStatus = "checked"
                    End If
                Case "ActionAlarmSendCGIOpen"
                    result = Await SendActionAlarmRequest("aux-open", AlarmItemSelected)
                Case "ActionAlarmSendCGIClose"
                    result = Await SendActionAlarmRequest("aux-close", AlarmItemSelected)
                Case "ActionAlarmSendCGISuspend"
                    result = Await SendActionAlarmRequest("alarm-rst", AlarmItemSelected)
            End Select
        End If


        Return result
    End Function
End Class
