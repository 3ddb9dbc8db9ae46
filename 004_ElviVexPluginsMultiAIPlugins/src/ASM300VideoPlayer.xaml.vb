' Shows recorded video from one recorder channel. Playback starts a configured number of seconds
' before the event time, and the control's buttons map to the player's play/pause, speed step,
' frame step, snapshot, export and expanded-window calls. The player reports back through the four
' delegates wired in the constructor. OnPlayStatus moves that report onto the UI dispatcher,
' updates the bound PlaybackModel and, when drawing on pause is enabled, saves the current frame
' and lays an ASM300ImageAnalytic overlay over it. Research and registration events from that
' overlay or from the expanded window are raised again as this control's own events. The player is
' a window handle hosted in WPF, so size and scroll changes recompute its visible rectangle and
' clip its window region to it.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports ASM300MediaControl
Imports ASM300MediaControl.ASM300MediaPlayer
Imports Newtonsoft.Json
Imports System.IO
Imports System.Windows.Markup
Imports ElviVex.Plugins.FaceMatching.Common

''' <summary>
''' Implements IDisposable so the owner can release the media player it creates; Dispose(True) is
''' the only place the player is freed.
''' </summary>
Public Class ASM300VideoPlayer
    Implements IDisposable

#Region "Fields"
    ''' <summary>
    ''' Speed labels per device type, keyed by speed step 1 to 7. The fast forward and rewind
    ''' handlers clamp their steps to 7, so lookups stay inside these keys. The constructor picks
    ''' one table by the recorder's DeviceType; a type missing here makes Item throw, which the
    ''' constructor's catch logs.
    ''' </summary>
    Private ReadOnly _PlaySpeeds As New Dictionary(Of DeviceType, Dictionary(Of Integer, String)) From {
        {
            DeviceType.NWDR, New Dictionary(Of Integer, String) From
                       {{1, "1x"},
                        {2, "4x"},
                        {3, "8x"},
                        {4, "16x"},
                        {5, "32x"},
                        {6, "48x"},
                        {7, "96x"}}},
        {
            DeviceType.HD600_700, New Dictionary(Of Integer, String) From
                       {{1, "1x"},
                        {2, "2x"},
                        {3, "5x"},
                        {4, "10x"},
                        {5, "20x"},
                        {6, "50x"},
                        {7, "100x"}}},
        {
            DeviceType.NX_SERIES, New Dictionary(Of Integer, String) From
                       {{1, "1x"},
                        {2, "4x"},
                        {3, "8x"},
                        {4, "16x"},
                        {5, "32x"},
                        {6, "48x"},
                        {7, "96x"}}}
    }
    Private _PlaybackModel As PlaybackModel
    ''' <summary>
    ''' Starts at 1, so the first fast forward press moves to step 2 ("4x" on NWDR). Rewinding or
    ''' resuming from pause sets it to 0, and a pause outside rewind sets it back to 1.
    ''' </summary>
    Private _FastForwardStep As Integer = 1
    ''' <summary>
    ''' 0 means not rewinding; OnPlayStatus checks for a value above 0 to label a paused rewind as
    ''' "-1x".
    ''' </summary>
    Private _RewindStep As Integer = 0
    ''' <summary>
    ''' The speed table chosen for this recorder's device type in the constructor.
    ''' </summary>
    Private _PlaySpeed As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Together with the next three fields, holds the delegate instances handed to SetDelegate, so
    ''' they stay referenced for as long as the control lives.
    ''' </summary>
    Private _PlayStatus As PlaybackStatus
    Private _DeviceStatus As PlaybackStatus
    Private _FrameRender As FrameRender
    Private _ErrorStatus As ErrorStatus
    Private _MediaPlayer As ASM300MediaPlayer = Nothing
    Private _ParentScrollViewer As ScrollViewer = Nothing
    ''' <summary>
    ''' Playback start in recorder time: PlayDate converted, minus the pre-playback seconds. It is
    ''' also the seek target each time loop playback wraps around.
    ''' </summary>
    Private _FireDate As DateTime = DateTime.MinValue
    ''' <summary>
    ''' When True, the video area is sized as a square instead of 16:9.
    ''' </summary>
    Private _IsFisheyeCamera As Boolean = False
    Private _CurrentUser As ASM300UserInfo
    Private _Recorder As RecoderInfo
    ''' <summary>
    ''' Last status received in OnPlayStatus, -1 until the first callback arrives; it is compared
    ''' with the new status to pick labels and step resets.
    ''' </summary>
    Public _PrePlayStatus As Integer = -1
    ''' <summary>
    ''' Loop playback option read at construction; OnFrameRender only loops when it is True.
    ''' </summary>
    Private _PlayMode As Boolean
    Private _EndTimeLoopPlayback As DateTime
    ''' <summary>
    ''' Looping stays on until the user steps a frame either way, which sets this to False for the
    ''' rest of the control's life.
    ''' </summary>
    Private _IsRepeatPlay As Boolean = True
    ''' <summary>
    ''' Temp path of the frame saved for the overlay; it is Nothing when no snapshot is current or
    ''' saving failed.
    ''' </summary>
    Private _PausedImage As String
    ''' <summary>
    ''' One overlay instance, created once and reused: it is added to dockVideo and removed again as
    ''' the video pauses and plays.
    ''' </summary>
    Private _ASM300ImageAnalytic As ASM300ImageAnalytic = New ASM300ImageAnalytic
    Private _ExtendVideoController As ASM300ExtendPlayback
    Private _ExportClip As ASM300ExportClip = Nothing
    ''' <summary>
    ''' Backing field for CanChangeVideoStatus.
    ''' </summary>
    Private _CanChangeVideoStatus As Boolean = True
    Private _EnableDrawObjectWhenVideoPaused As Boolean = False
    Private _EnableResearchObjectWhenVideoPaused As Boolean = True
    Private _EnableFaceRegistration As Boolean = True
    Private _EnablePeopleRegistration As Boolean = True
    Private _EnableVehicleRegistration As Boolean = True
    ''' <summary>
    ''' Path of the file from the last GetImage call, which DeleteTemporary deletes.
    ''' </summary>
    Private _TemporaryImagePath As String

#End Region

    ''' <summary>
    ''' The four research events are raised by the relay methods below after any expanded window is
    ''' closed. The registration events are passed on without closing it.
    ''' </summary>
    Public Event OnResearchFaceFromPlaybackVideo(faceParam As FaceParam)
    Public Event OnResearchPeopleLessFalseResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnResearchPeopleLessMissingResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnResearchVehicleFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnOpenFaceRegistrationWindow(base64ThumbnailSelected As String)
    Public Event OnOpenPeopleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
    Public Event OnOpenVehicleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))

    ''' <summary>
    ''' Set to False by PlayPause when a command goes to the player, and back to True by
    ''' OnPlayStatus when the next status arrives. Callers can read it to tell whether a command is
    ''' still waiting for its status.
    ''' </summary>
    Public Property CanChangeVideoStatus As Boolean
        Set(value As Boolean)
            Me._CanChangeVideoStatus = value
        End Set
        Get
            Return Me._CanChangeVideoStatus
        End Get
    End Property

    ''' <summary>
    ''' When True, every status callback saves the current frame and loads the overlay.
    ''' btnPlay_Click sets it True only if the last status was Pause; frame stepping always sets it
    ''' True.
    ''' </summary>
    Public Property EnableDrawObjectWhenVideoPaused As Boolean
        Set(value As Boolean)
            Me._EnableDrawObjectWhenVideoPaused = value
        End Set
        Get
            Return Me._EnableDrawObjectWhenVideoPaused
        End Get
    End Property

    ''' <summary>
    ''' Passed to the overlay's LoadPausedImage and copied to the expanded window.
    ''' </summary>
    Public Property EnableResearchObjectWhenVideoPaused As Boolean
        Set(value As Boolean)
            Me._EnableResearchObjectWhenVideoPaused = value
        End Set
        Get
            Return Me._EnableResearchObjectWhenVideoPaused
        End Get
    End Property

    ''' <summary>
    ''' The three registration flags are passed to LoadPausedImage and copied to the expanded window
    ''' in btnExpand_Click.
    ''' </summary>
    Public Property EnableFaceRegistration As Boolean
        Set(value As Boolean)
            Me._EnableFaceRegistration = value
        End Set
        Get
            Return Me._EnableFaceRegistration
        End Get
    End Property

    Public Property EnablePeopleRegistration As Boolean
        Set(value As Boolean)
            Me._EnablePeopleRegistration = value
        End Set
        Get
            Return Me._EnablePeopleRegistration
        End Get
    End Property

    Public Property EnableVehicleRegistration As Boolean
        Set(value As Boolean)
            Me._EnableVehicleRegistration = value
        End Set
        Get
            Return Me._EnableVehicleRegistration
        End Get
    End Property

    ''' <summary>
    ''' The order of steps matters. The speed table and delegates come first, then the start time,
    ''' then the player, which is built with that start time, and only then SetDelegate and the loop
    ''' end. Any exception is logged and construction still completes, which can leave _MediaPlayer
    ''' as Nothing; the other methods check for that.
    ''' </summary>
    Sub New(parentScrollViewer As ScrollViewer, imageWidth As Integer, imageHeight As Integer, recorder As RecoderInfo)
        Try
            InitializeComponent()
            _PlaySpeed = _PlaySpeeds.Item(recorder.DeviceType)
            _PlayStatus = AddressOf OnPlayStatus
            _DeviceStatus = AddressOf OnDevStatus
            _FrameRender = AddressOf OnFrameRender
            _ErrorStatus = AddressOf OnErrorStatus
            Dim prePlaybackTime As Integer = Utilities.GetPrePlaybackTime()
            ' Example: with PlayDate converted to 10:00:00 and a pre-playback time of 10 seconds,
            ' playback starts at 09:59:50.
            _FireDate = Utilities.ConvertLocalToRecorderTime(recorder.PlayDate).AddSeconds(-prePlaybackTime)
            _CurrentUser = ASM300Service.GetCurrentUser
            _PlaybackModel = New PlaybackModel
            _Recorder = recorder
            _ParentScrollViewer = parentScrollViewer
            ' The invariant culture keeps "/" as the date separator in the start time string,
            ' whatever the machine's regional settings are.
            _MediaPlayer = New ASM300MediaPlayer(recorder.DeviceType, recorder.IPAddress, recorder.Port, recorder.UserName, recorder.Password, recorder.ChanelID, _FireDate.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), False)
            ' The player raises no callbacks into this control before this call.
            _MediaPlayer.SetDelegate(_PlayStatus, _DeviceStatus, _FrameRender, _ErrorStatus)
            _PlayMode = Utilities.GetPlaybackOptionMode()

            ' Loop end is the event time plus the repeat length. With a pre-playback time of 10, a
            ' repeat time of 30 and an event at 10:00:00, playback runs from 09:59:50 until a
            ' frame after 10:00:30 triggers a seek back.
            If _PlayMode Then
                Dim repeatEndTime As Integer = Utilities.GetRepeatEndTime()
                _EndTimeLoopPlayback = _FireDate.AddSeconds(prePlaybackTime).AddSeconds(repeatEndTime)
            End If

            ' Clears anything already in the dock, so it holds only the player and, later, the
            ' overlay.
            If dockVideo.Children.Count > 0 Then
                dockVideo.Children.Clear()
            End If

            dockVideo.Children.Add(_MediaPlayer)
            ' The XAML bindings for play state and speed label read from this model.
            DataContext = _PlaybackModel
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the player was never created, for example because the constructor failed.
    ''' </summary>
    Public Function IsNVRConnected() As Boolean
        If _MediaPlayer IsNot Nothing Then
            Return _MediaPlayer.IsNVRConnected
        End If
        Return False
    End Function

    Private Sub btnPlay_Click(sender As Object, e As RoutedEventArgs)
        ' Drawing on pause is enabled only if the video was paused before this click.
        EnableDrawObjectWhenVideoPaused = If(Me._PrePlayStatus = StatusCodeEnum.Pause, True, False)

        'If the video is playing then should remove the Controls for drawing
        If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
            RemoveASM300ImageAnalytic()
        End If

        ' The overlay must be gone before the state changes, so a stale frame isn't left over the
        ' moving video.
        Me.PlayPause()
    End Sub

    ''' <summary>
    ''' Play sends the command to the player only. The resulting state arrives through OnPlayStatus,
    ''' which sets CanChangeVideoStatus back to True.
    ''' </summary>
    Public Sub PlayPause()
        Try
            If _MediaPlayer IsNot Nothing Then
                Me.CanChangeVideoStatus = False
                _MediaPlayer.Play()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Public Function IsVideoPaused() As Boolean
        Return Me._PlaybackModel.PlayingStatus
    End Function

    Private Sub btnFastForward_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _MediaPlayer IsNot Nothing Then
                If IsVideoPaused() Then
                    ' Raising Click on btnPlay runs btnPlay_Click rather than calling PlayPause
                    ' directly, so its flag and overlay handling also run.
                    btnPlay.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
                End If

                'If the video is playing then should remove the Controls for drawing
                If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                    RemoveASM300ImageAnalytic()
                End If

                ' A change of direction resets the rewind counter, so a later rewind starts again
                ' at step 1.
                _RewindStep = 0
                _FastForwardStep += 1

                ' The clamp keeps the step a valid key of _PlaySpeed. On NWDR, pressing repeatedly
                ' stops at step 7, "96x".
                If _FastForwardStep > 7 Then
                    _FastForwardStep = 7
                End If

                ' The player gets the step number; the label shown comes from the table for this
                ' device.
                _MediaPlayer.FastForward(_FastForwardStep)
                _PlaybackModel.PlaybackSpeed = _PlaySpeed(_FastForwardStep)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnRewind_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _MediaPlayer IsNot Nothing Then
                If IsVideoPaused() Then
                    btnPlay.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
                End If

                'If the video is playing then should remove the Controls for drawing
                If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                    RemoveASM300ImageAnalytic()
                End If

                ' A change of direction resets the fast forward counter, so a later fast forward
                ' starts at step 1.
                _FastForwardStep = 0
                ' Example: the first rewind gives step 1, "-1x". A third press on HD600_700 gives
                ' step 3, "-5x".
                _RewindStep += 1

                If _RewindStep > 7 Then
                    _RewindStep = 7
                End If

                ' Rewind uses the same 1 to 7 step scale as fast forward; the label is the same
                ' speed with a minus sign.
                _MediaPlayer.Rewind(_RewindStep)
                _PlaybackModel.PlaybackSpeed = "-" & _PlaySpeed(_RewindStep)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _MediaPlayer IsNot Nothing Then
                ' Stepping back stops loop playback and enables drawing. The step is followed by a
                ' new snapshot for the overlay.
                _MediaPlayer.PreviousFrame()
                Me._IsRepeatPlay = False
                EnableDrawObjectWhenVideoPaused = True
                ' The new snapshot is saved before the old overlay is removed; removal calls
                ' ReleasePausedImage on the previous image.
                SavePausedImage()

                'If the video is playing then should remove the Controls for drawing
                If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                    RemoveASM300ImageAnalytic()
                End If

                ' _PausedImage is Nothing when SavePausedImage failed, and then no overlay is
                ' shown.
                If _PausedImage IsNot Nothing Then
                    If Me._ASM300ImageAnalytic.LoadPausedImage(_PausedImage, _MediaPlayer.GetImageWidth, _MediaPlayer.GetImageHeight, EnableResearchObjectWhenVideoPaused, EnableFaceRegistration, EnablePeopleRegistration, EnableVehicleRegistration) Then
                        AddASM300ImageAnalytic()
                    End If

                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Async Sub btnNext_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Dispatcher.Invoke runs the async lambda on the UI thread and returns its Task, which
            ' is awaited below. The button stays disabled while the frame is stepped and saved.
            Dim nextFrameTask As Task = Application.Current.Dispatcher.Invoke(Async Function()
                                                                                   btnNext.IsEnabled = False

                                                                                   If _MediaPlayer IsNot Nothing Then
                                                                                       _MediaPlayer.NextFrame()
                                                                                       Me._IsRepeatPlay = False
                                                                                       EnableDrawObjectWhenVideoPaused = True
                                                                                       SavePausedImage()

                                                                                       'If the video is playing then should remove the Controls for drawing
                                                                                       If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                                                                                           RemoveASM300ImageAnalytic()
                                                                                       End If

                                                                                       If _PausedImage IsNot Nothing Then
                                                                                           If Me._ASM300ImageAnalytic.LoadPausedImage(_PausedImage, _MediaPlayer.GetImageWidth, _MediaPlayer.GetImageHeight, EnableResearchObjectWhenVideoPaused, EnableFaceRegistration, EnablePeopleRegistration, EnableVehicleRegistration) Then
                                                                                               AddASM300ImageAnalytic()
                                                                                               ' Keeps the button disabled for one more second
                                                                                               ' after the overlay appears, so repeated clicks
                                                                                               ' can't queue frame steps faster than overlays load.
                                                                                               Await Task.Delay(1000)
                                                                                           End If

                                                                                           ' Focus goes back to the button so the keyboard can
                                                                                           ' keep stepping frames.
                                                                                           btnNext.IsEnabled = True
                                                                                           btnNext.Focus()
                                                                                       End If
                                                                                   End If
                                                                               End Function)
            ' WhenAll on a single task simply awaits it; this lets exceptions from the lambda
            ' reach the catch below.
            Await Task.WhenAll(nextFrameTask)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Users without export permission get a message dialog and no export.
            If Not _CurrentUser.AllowExport Then
                Dim warningMessage = New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout)
                Utilities.OpenSubWindowDialog(warningMessage)
            Else
                ' The export window, or in Genetec the archive export (see Utilities.ExportClip).
                Utilities.ExportClip(Me._Recorder)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnSnapShot_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Users without snapshot permission get a message dialog and the method returns before
            ' any file is written.
            If Not _CurrentUser.AllowSnapshot Then
                Dim warningMessage = New MessageBoxUI(My.Resources.SnapshotPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout)
                Utilities.OpenSubWindowDialog(warningMessage)
                Return
            End If

            ' File name from the current time to the second, in the temp folder.
            Dim snapshotImagePath As String = String.Format("{0}{1:yyyyMMddHHmmss}.jpg", Path.GetTempPath(), DateTime.Now)

            ' When PlayingStatus is set, the frame already saved in _PausedImage is used instead
            ' of taking a new snapshot.
            If _PlaybackModel.PlayingStatus Then
                snapshotImagePath = _PausedImage
            Else
                _MediaPlayer.SnapShot(True, snapshotImagePath)
            End If

            ' Reading the bytes into a MemoryStream means the Image doesn't keep the file open.
            ' The bitmap is disposed when the dialog call returns.
            Using bitmap As Drawing.Image = Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(snapshotImagePath)))
                Dim snapshotWindow = New ASM300Snapshot(bitmap)
                Utilities.OpenSubWindowDialog(snapshotWindow)
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnExpand_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Only one expanded window at a time: nothing happens while one is already active.
            If Not Utilities.IsWindowActivated(Of ASM300ExtendPlayback)() Then
                _ExtendVideoController = New ASM300ExtendPlayback(Me._Recorder)

                If _ExtendVideoController.IsNVRConnected Then
                    ' The expanded window gets this control's flags, and its events go to the same
                    ' relay methods. Its research events therefore close it and are raised again
                    ' from here.
                    _ExtendVideoController.EnableFaceRegistration = Me.EnableFaceRegistration
                    _ExtendVideoController.EnablePeopleRegistration = Me.EnablePeopleRegistration
                    _ExtendVideoController.EnableVehicleRegistration = Me.EnableVehicleRegistration
                    _ExtendVideoController.EnableResearchObjectWhenVideoPaused = EnableResearchObjectWhenVideoPaused
                    AddHandler _ExtendVideoController.OnResearchFaceFromPlaybackVideo, AddressOf ResearchFaceFromPlaybackVideo
                    AddHandler _ExtendVideoController.OnResearchPeopleLessFalseResultFromPlaybackVideo, AddressOf ResearchPeopleLessFalseResultFromPlaybackVideo
                    AddHandler _ExtendVideoController.OnResearchPeopleLessMissingResultFromPlaybackVideo, AddressOf ResearchPeopleLessMissingResultFromPlaybackVideo
                    AddHandler _ExtendVideoController.OnResearchVehicleFromPlaybackVideo, AddressOf ResearchVehicleFromPlaybackVideo
                    AddHandler _ExtendVideoController.OnOpenFaceRegistrationWindow, AddressOf OpenFaceRegistrationWindow
                    AddHandler _ExtendVideoController.OnOpenPeopleRegistrationWindow, AddressOf OpenPeopleRegistrationWindow
                    AddHandler _ExtendVideoController.OnOpenVehicleRegistrationWindow, AddressOf OpenVehicleRegistrationWindow
                    Utilities.OpenSubWindowDialog(_ExtendVideoController)
                Else
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.RecoderDisconnectMessage, String.Empty, Constants.MessageLayoutType.OKLayout), False)
                    ' The window created above is disposed and closed when its recorder isn't
                    ' connected.
                    Me.CloseExtendPlayer()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current frame to a temp file for the overlay. The file name is timestamped to the
    ''' second, so a second save within the same second deletes the earlier file and reuses the
    ''' name. On any exception the path is cleared, so callers skip the overlay.
    ''' </summary>
    Public Sub SavePausedImage()
        Try
            _PausedImage = String.Format("{0}\PausedImage{1:yyyyMMddHHmmss}.jpg", Path.GetTempPath(), DateTime.Now)

            If File.Exists(_PausedImage) Then
                File.Delete(_PausedImage)
            End If

            If _MediaPlayer IsNot Nothing Then
                _MediaPlayer.SnapShot(True, _PausedImage)
            End If
        Catch ex As Exception
            _PausedImage = Nothing
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the current frame, or Nothing when there is no player, no file was written, or an
    ''' error occurred. Image.FromFile keeps the file open until the image is disposed, so call
    ''' DeleteTemporary with the result before calling this again.
    ''' </summary>
    Public Function GetImage() As Drawing.Image
        Try
            If _MediaPlayer IsNot Nothing Then
                Dim imagePath As String = String.Format("{0}\{1:yyyyMMddHHmmss}.jpg", Path.GetTempPath(), DateTime.Now)
                ' Only the latest path is kept, so each GetImage should be matched by one
                ' DeleteTemporary.
                _TemporaryImagePath = imagePath
                _MediaPlayer.SnapShot(True, imagePath)

                If File.Exists(imagePath) Then
                    Return Drawing.Image.FromFile(imagePath)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Disposes the image first to release its hold on the file, then deletes the file from the
    ''' last GetImage. With Nothing it does nothing.
    ''' </summary>
    Public Sub DeleteTemporary(image As Drawing.Image)
        Try
            If image IsNot Nothing Then
                image.Dispose()
                Dim imagePath As String = _TemporaryImagePath

                If File.Exists(imagePath) Then
                    File.Delete(imagePath)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Tests a connection without creating a control; any exception is logged and reported as
    ''' False.
    ''' </summary>
    Public Shared Function TestDevice(deviceType As DeviceType, deviceIP As String, devicePort As Integer, userName As String, password As String) As Boolean
        Try
            Return ASM300MediaPlayer.TestDevice(deviceType, deviceIP, devicePort, userName, password)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps the full height and fits the width to 16:9, or to a square for fisheye, capped by the
    ''' available width. Example: a 1000 x 450 container gives a possible width of 800, so the video
    ''' is 800 wide with 100 on each side. In a 700 wide container the video fills the width and
    ''' gets a top margin of 25 instead.
    ''' </summary>
    Public Sub VideoContainerResizeChanged(controlSizeWidth As Integer, controlSizeHeight As Integer)
        Try
            Dim calulatedHeight As Integer = controlSizeHeight
            Dim possibleWidth = IIf(_IsFisheyeCamera = True, calulatedHeight, calulatedHeight * (16 / 9))
            dockVideo.Width = IIf(controlSizeWidth > possibleWidth, possibleWidth, controlSizeWidth)
            dockVideo.Height = calulatedHeight
            Dim margin As Double = (controlSizeWidth - dockVideo.Width) / 2

            If margin > 0 Then
                dockVideo.Margin = New Thickness(margin, 0, margin, 0)
            Else
                dockVideo.Margin = New Thickness(0, 25, 0, 0)
            End If

            ' The control strip is centred on its own measured width, separately from the video.
            margin = (controlSizeWidth - PlaybackGrid.ActualWidth) / 2

            If margin > 0 Then
                PlaybackGrid.Margin = New Thickness(margin, 0, margin, 0)
            Else
                PlaybackGrid.Margin = New Thickness(0)
            End If

            ' The player's display size follows the final size of dockVideo; the Double values are
            ' rounded to Integer on the way in.
            HandlePlaybackSizeChanged(dockVideo.Width, dockVideo.Height)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The player's status callback. The work is handed to a pool task, so the callback returns at
    ''' once; that task then blocks on Dispatcher.Invoke, so the model and controls are updated on
    ''' the UI thread.
    ''' </summary>
    Private Sub OnPlayStatus(channel As Integer, status As Integer)
        Try
            Task.Factory.StartNew(Sub()
                                      Application.Current.Dispatcher.Invoke(Sub()
                                                                                ' PlayingStatus is False for Pause and True for any
                                                                                ' other status code.
                                                                                _PlaybackModel.PlayingStatus = If(status = StatusCodeEnum.Pause, False, True)

                                                                                ' On pause the speed label reflects the direction.
                                                                                ' While rewinding it shows "-1x" if the previous
                                                                                ' status was Play, otherwise it is blank. Otherwise
                                                                                ' the fast forward step goes back to 1 and the label
                                                                                ' shows "1x" or blank by the same rule.
                                                                                If status = StatusCodeEnum.Pause Then
                                                                                    If _RewindStep > 0 Then
                                                                                        If _PrePlayStatus = StatusCodeEnum.Play Then
                                                                                            _PlaybackModel.PlaybackSpeed = "-1x"
                                                                                        Else
                                                                                            _PlaybackModel.PlaybackSpeed = ""
                                                                                        End If
                                                                                    Else
                                                                                        _FastForwardStep = 1
                                                                                        If _PrePlayStatus = StatusCodeEnum.Play Then
                                                                                            _PlaybackModel.PlaybackSpeed = "1x"
                                                                                        Else
                                                                                            _PlaybackModel.PlaybackSpeed = ""
                                                                                        End If
                                                                                    End If
                                                                                End If

                                                                                ' Resuming from pause clears both steps, so the next
                                                                                ' fast forward or rewind press starts at step 1.
                                                                                If _PrePlayStatus = StatusCodeEnum.Pause AndAlso status = StatusCodeEnum.Play Then
                                                                                    _RewindStep = 0
                                                                                    _FastForwardStep = 0
                                                                                End If

                                                                                ' Updated only after the label choices above, which
                                                                                ' compare against the previous status.
                                                                                _PrePlayStatus = status
                                                                                Me.CanChangeVideoStatus = True

                                                                                ' Each status callback either saves a fresh frame
                                                                                ' for the overlay or clears the path, so a stale
                                                                                ' image is never loaded.
                                                                                If Me.EnableDrawObjectWhenVideoPaused Then
                                                                                    Me.SavePausedImage
                                                                                Else
                                                                                    Me._PausedImage = Nothing
                                                                                End If

                                                                                ' The overlay is added only when LoadPausedImage
                                                                                ' reports success.
                                                                                If _PausedImage IsNot Nothing AndAlso _MediaPlayer IsNot Nothing Then
                                                                                    If Me._ASM300ImageAnalytic.LoadPausedImage(_PausedImage, _MediaPlayer.GetImageWidth, _MediaPlayer.GetImageHeight, EnableResearchObjectWhenVideoPaused, EnableFaceRegistration, EnablePeopleRegistration, EnableVehicleRegistration) Then
                                                                                        AddASM300ImageAnalytic()
                                                                                    End If

                                                                                End If
                                                                            End Sub)
                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the overlay and routes its events to the relay methods. Call it only when the overlay
    ''' is absent; each AddHandler adds another subscription, and a second one would raise every
    ''' event twice.
    ''' </summary>
    Public Sub AddASM300ImageAnalytic()
        dockVideo.Children.Add(_ASM300ImageAnalytic)
        AddHandler _ASM300ImageAnalytic.OnResearchFaceFromPlaybackVideo, AddressOf ResearchFaceFromPlaybackVideo
        AddHandler _ASM300ImageAnalytic.OnResearchPeopleLessFalseResultFromPlaybackVideo, AddressOf ResearchPeopleLessFalseResultFromPlaybackVideo
        AddHandler _ASM300ImageAnalytic.OnResearchPeopleLessMissingResultFromPlaybackVideo, AddressOf ResearchPeopleLessMissingResultFromPlaybackVideo
        AddHandler _ASM300ImageAnalytic.OnResearchVehicleFromPlaybackVideo, AddressOf ResearchVehicleFromPlaybackVideo
        AddHandler _ASM300ImageAnalytic.OnOpenFaceRegistrationWindow, AddressOf OpenFaceRegistrationWindow
        AddHandler _ASM300ImageAnalytic.OnOpenPeopleRegistrationWindow, AddressOf OpenPeopleRegistrationWindow
        AddHandler _ASM300ImageAnalytic.OnOpenVehicleRegistrationWindow, AddressOf OpenVehicleRegistrationWindow
    End Sub

    ''' <summary>
    ''' Releases the overlay's image, takes it off the dock and unsubscribes. It can be called when
    ''' the overlay isn't shown, because removing a handler that isn't attached has no effect.
    ''' </summary>
    Public Sub RemoveASM300ImageAnalytic()
        _ASM300ImageAnalytic.ReleasePausedImage()

        If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
            dockVideo.Children.Remove(_ASM300ImageAnalytic)
        End If

        RemoveHandler _ASM300ImageAnalytic.OnResearchFaceFromPlaybackVideo, AddressOf ResearchFaceFromPlaybackVideo
        RemoveHandler _ASM300ImageAnalytic.OnResearchPeopleLessFalseResultFromPlaybackVideo, AddressOf ResearchPeopleLessFalseResultFromPlaybackVideo
        RemoveHandler _ASM300ImageAnalytic.OnResearchPeopleLessMissingResultFromPlaybackVideo, AddressOf ResearchPeopleLessMissingResultFromPlaybackVideo
        RemoveHandler _ASM300ImageAnalytic.OnResearchVehicleFromPlaybackVideo, AddressOf ResearchVehicleFromPlaybackVideo
        RemoveHandler _ASM300ImageAnalytic.OnOpenFaceRegistrationWindow, AddressOf OpenFaceRegistrationWindow
        RemoveHandler _ASM300ImageAnalytic.OnOpenPeopleRegistrationWindow, AddressOf OpenPeopleRegistrationWindow
        RemoveHandler _ASM300ImageAnalytic.OnOpenVehicleRegistrationWindow, AddressOf OpenVehicleRegistrationWindow
    End Sub

    ''' <summary>
    ''' The field is cleared after Dispose and Close, so the next expand builds a new window.
    ''' </summary>
    Private Sub CloseExtendPlayer()
        Try
            If _ExtendVideoController IsNot Nothing Then
                _ExtendVideoController.Dispose()
                _ExtendVideoController.Close()
                _ExtendVideoController = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The research relays close the expanded window before raising, so handlers run with the
    ''' playback window gone.
    ''' </summary>
    Public Sub ResearchFaceFromPlaybackVideo(faceParam As FaceParam)
        Me.CloseExtendPlayer()
        RaiseEvent OnResearchFaceFromPlaybackVideo(faceParam)
    End Sub

    Public Sub ResearchPeopleLessFalseResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        Me.CloseExtendPlayer()
        RaiseEvent OnResearchPeopleLessFalseResultFromPlaybackVideo(attributes)
    End Sub

    Public Sub ResearchPeopleLessMissingResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        Me.CloseExtendPlayer()
        RaiseEvent OnResearchPeopleLessMissingResultFromPlaybackVideo(attributes)
    End Sub

    Public Sub ResearchVehicleFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        Me.CloseExtendPlayer()
        RaiseEvent OnResearchVehicleFromPlaybackVideo(attributes)
    End Sub

    ''' <summary>
    ''' The registration relays pass events on and leave the expanded window open.
    ''' </summary>
    Public Sub OpenFaceRegistrationWindow(base64ThumbnailSelected As String)
        RaiseEvent OnOpenFaceRegistrationWindow(base64ThumbnailSelected)
    End Sub

    Public Sub OpenPeopleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
        RaiseEvent OnOpenPeopleRegistrationWindow(base64ThumbnailSelected, attributes)
    End Sub

    Public Sub OpenVehicleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
        RaiseEvent OnOpenVehicleRegistrationWindow(base64ThumbnailSelected, attributes)
    End Sub

    ''' <summary>
    ''' Registered with the player through SetDelegate; device status reports need no action here.
    ''' </summary>
    Private Sub OnDevStatus(channel As Integer, status As Integer)

    End Sub

    ''' <summary>
    ''' Loop playback: when looping is on and not stopped by frame stepping, a frame later than the
    ''' loop end seeks back to _FireDate. Example: with a loop end of 10:00:30, a frame stamped
    ''' 10:00:30:040 triggers a seek to 09:59:50. ParseExact throws if the frame text isn't in this
    ''' exact format with milliseconds.
    ''' </summary>
    Private Sub OnFrameRender(timeZone As Integer, frame As String)
        If Me._PlayMode Then
            If Me._IsRepeatPlay Then
                If DateTime.Compare(DateTime.ParseExact(frame, "yyyy/MM/dd HH:mm:ss:fff", System.Globalization.CultureInfo.InvariantCulture), Me._EndTimeLoopPlayback) > 0 Then
                    _MediaPlayer.Seek(Me._FireDate.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registered with the player through SetDelegate; error reports need no action here.
    ''' </summary>
    Private Sub OnErrorStatus(status As Integer, errorStr As String)

    End Sub

    Private Sub ParentScrollviewer_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Marked handled so the size change doesn't bubble further before the player region is
        ' recomputed.
        e.Handled = True
        OnWindowPositionChanged()
    End Sub

    Private Sub ParentScrollViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        ' Only real scroll or extent changes trigger the region update.
        If e.VerticalChange <> 0 OrElse e.HorizontalChange <> 0 OrElse e.ExtentHeightChange <> 0 OrElse e.ExtentWidthChange <> 0 Then
            OnWindowPositionChanged()
        End If
    End Sub

    ''' <summary>
    ''' The first region update runs once the control is in the visual tree.
    ''' </summary>
    Private Sub VideoContainer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        OnWindowPositionChanged()
    End Sub

    ''' <summary>
    ''' The player is a separate window that would draw over the scroll viewer's edges. This method
    ''' finds the part of dockVideo that is inside the viewport and clips the player's window region
    ''' to it. It returns early when there is no scroll viewer or player.
    ''' </summary>
    Private Sub OnWindowPositionChanged()
        Try
            If _ParentScrollViewer Is Nothing Then
                Return
            End If

            If _MediaPlayer Is Nothing Then
                Return
            End If

            Dim dpiScale = VisualTreeHelper.GetDpi(_MediaPlayer)
            Dim realRectScaledByDpi As Rect
            ' Placement of dockVideo is in DPI-scaled units; it is brought back to
            ' device-independent units before the WPF transforms are applied.
            Dim absRectScaledByDpi = Utilities.GetAbsolutePlacement(dockVideo)
            ' Width and height are rounded to whole units before scaling.
            Dim absPixelRect = ScaleRectDownFromDPI(New Rect(absRectScaledByDpi.X, absRectScaledByDpi.Y, CInt(absRectScaledByDpi.Width), CInt(absRectScaledByDpi.Height)), dpiScale)
            ' The viewport rectangle starts at 0,0 in the scroll viewer's own coordinates,
            ' matching relPixelRect after the transform below.
            Dim visibleClientRect = New Rect(New Size(_ParentScrollViewer.ViewportWidth, _ParentScrollViewer.ViewportHeight))
            Dim relPixelRect = RootVisaul.TransformToDescendant(_ParentScrollViewer).TransformBounds(absPixelRect)
            ' Example: an 800 x 600 viewport with the video at y 500 and 300 high gives a clipped
            ' rectangle 100 high.
            Dim clippedRect = Rect.Intersect(visibleClientRect, relPixelRect)

            If Not clippedRect.IsEmpty Then
                ' The clipped area is converted into the player's own coordinates and scaled back
                ' to physical pixels for the Win32 region.
                clippedRect = _ParentScrollViewer.TransformToDescendant(_MediaPlayer).TransformBounds(clippedRect)
                realRectScaledByDpi = ScaleRectUpToDPI(clippedRect, dpiScale)
            Else
                ' When none of the video is inside the viewport, an empty rectangle produces a
                ' zero-size region and the player shows nothing.
                realRectScaledByDpi = New Rect()
            End If

            Dim left As Integer = CInt(realRectScaledByDpi.X)
            Dim top As Integer = CInt(realRectScaledByDpi.Y)
            Dim right As Integer = CInt(realRectScaledByDpi.Right)
            Dim bottom As Integer = CInt(realRectScaledByDpi.Bottom)
            SetRegion(left, top, right, bottom)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' For fisheye, the display is a square on the smaller side, and a zero size is skipped.
    ''' Example: 800 x 450 gives 450 x 450. Other cameras get the size unchanged.
    ''' </summary>
    Private Sub HandlePlaybackSizeChanged(w As Integer, h As Integer)
        Try
            If _IsFisheyeCamera Then
                If w > h Then
                    If h > 0 Then
                        _MediaPlayer.SetDisplaySize(h, h)
                    End If
                ElseIf w > 0 Then
                    _MediaPlayer.SetDisplaySize(w, w)
                End If
            Else
                _MediaPlayer.SetDisplaySize(w, h)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub SetRegion(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        ' The region coordinates are relative to the player window's top-left corner, and True
        ' makes the window redraw. Once SetWindowRgn succeeds, the system owns the region handle.
        SetWindowRgn(_MediaPlayer.Handle, CreateRectRgn(x1, y1, x2, y2), True)
        m_WndHdc = GetWindowDC(_MediaPlayer.Handle)
        ReleaseDC(_MediaPlayer.Handle, m_WndHdc)
    End Sub

    ''' <summary>
    ''' Divides by the DPI scale; at 150%, a width of 300 becomes 200.
    ''' </summary>
    Public Shared Function ScaleRectDownFromDPI(sourceRect As Rect, dpiScale As DpiScale) As Rect
        Dim xScale As Double = dpiScale.DpiScaleX
        Dim yScale As Double = dpiScale.DpiScaleY
        Return New Rect(New Point(sourceRect.X / xScale, sourceRect.Y / yScale), New Size(sourceRect.Width / xScale, sourceRect.Height / yScale))
    End Function

    ''' <summary>
    ''' Multiplies by the DPI scale, the reverse of ScaleRectDownFromDPI; at 150%, 200 becomes 300.
    ''' </summary>
    Public Shared Function ScaleRectUpToDPI(sourceRect As Rect, dpiScale As DpiScale)
        Dim xScale As Double = dpiScale.DpiScaleX
        Dim yScale As Double = dpiScale.DpiScaleY
        Return New Rect(New Point(sourceRect.X * xScale, sourceRect.Y * yScale), New Size(sourceRect.Width * xScale, sourceRect.Height * yScale))
    End Function

    ''' <summary>
    ''' Finds the screen holding the window through its Win32 handle.
    ''' </summary>
    Public Shared Function GetScreenFrom(window As Window) As System.Windows.Forms.Screen
        Dim windowInteropHelper = New Interop.WindowInteropHelper(window)
        Return System.Windows.Forms.Screen.FromHandle(windowInteropHelper.Handle)
    End Function

    ''' <summary>
    ''' Pixel height of the main window's screen divided by the primary screen height in WPF units.
    ''' Example: 1080 over 720 gives 1.5.
    ''' </summary>
    Public Shared Function GetScaleDPI() As Double
        Dim irect = GetScreenFrom(Application.Current.MainWindow).Bounds.Height
        Dim rect As Double = SystemParameters.PrimaryScreenHeight
        Return irect / rect
    End Function

    ''' <summary>
    ''' PresentationSource.FromVisual returns Nothing when the control isn't connected to a window.
    ''' Reading RootVisual then throws, and OnWindowPositionChanged catches and logs it.
    ''' </summary>
    Private ReadOnly Property RootVisaul() As System.Windows.Media.Visual
        Get
            _PresentationSorce = PresentationSource.FromVisual(Me)
            Return _PresentationSorce.RootVisual
        End Get
    End Property

#Region "Dispose Using This Control"
    ''' <summary>
    ''' Set on each read of RootVisaul.
    ''' </summary>
    Private _PresentationSorce As PresentationSource
    ''' <summary>
    ''' Win32 calls used by SetRegion to clip the player window.
    ''' </summary>
    <Runtime.InteropServices.DllImport("User32.dll", EntryPoint:="SetWindowRgn", SetLastError:=True)>
    Public Shared Function SetWindowRgn(hWnd As IntPtr, hRgn As IntPtr, bRedraw As Boolean) As Integer
    End Function
    <Runtime.InteropServices.DllImport("gdi32.dll")>
    Public Shared Function CreateRectRgn(nLeftRect As Integer, nTopRect As Integer, nRightRect As Integer, nBottomRect As Integer) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("User32.dll")>
    Public Shared Function GetWindowDC(hWnd As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("User32.dll")>
    Public Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Int32
    End Function

    Private m_WndHdc As IntPtr

    ''' <summary>
    ''' Set on the first Dispose call so any later calls do nothing.
    ''' </summary>
    Private _Disposing As Boolean = False
    <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Private Shared Function SetProcessWorkingSetSize(ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Integer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Fixed width that UserControl_SizeChanged uses as the available width, whatever the actual
    ''' control width is.
    ''' </summary>
    Private WIDTH_OF_WINDOW As Double = 922
    ''' <summary>
    ''' Disposes the player and clears the field. It then forces a full garbage collection, waits
    ''' for finalizers, and passes -1 for both limits to SetProcessWorkingSetSize, which asks
    ''' Windows to trim the process working set. The flag is set even when dispose is False.
    ''' </summary>
    Public Sub Dispose(dispose As Boolean)
        If Not _Disposing Then
            If dispose Then
                If Me._MediaPlayer IsNot Nothing Then
                    Me._MediaPlayer.Dispose()
                    Me._MediaPlayer = Nothing
                End If

                GC.Collect()
                GC.WaitForPendingFinalizers()
                SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
            End If
            _Disposing = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the size logic on demand; passing Nothing works because UserControl_SizeChanged never
    ''' reads its event arguments.
    ''' </summary>
    Public Sub CallChangeSizeEvent()
        UserControl_SizeChanged(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Sizes the video from the dock panel height less 80 for the controls, within the fixed width.
    ''' Example: an ActualHeight of 530 gives 450, a possible width of 800 and 61 on each side. The
    ''' player gets the size times the SDK's display magnification: at 1.25 that is 1000 x 562.5,
    ''' rounded to 1000 x 562.
    ''' </summary>
    Private Sub UserControl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            Dim PlaybackControlHeight As Integer = 80
            Dim scale As Double = 1
            Plugin.PluginSDK.GetDisplayMagnification(scale)
            Dim pluginWidth As Double = WIDTH_OF_WINDOW
            Dim controlSizeWidth As Double = pluginWidth
            Dim controlSizeHeight As Double = ControlDockPanel.ActualHeight - PlaybackControlHeight
            Dim calulatedHeight As Integer = CInt(controlSizeHeight)
            Dim possibleWidth = IIf(_IsFisheyeCamera = True, calulatedHeight, calulatedHeight * (16 / 9))
            dockVideo.Width = IIf(controlSizeWidth > possibleWidth, possibleWidth, controlSizeWidth)
            dockVideo.Height = calulatedHeight
            Dim margin As Double = (controlSizeWidth - dockVideo.Width) / 2

            If margin > 0 Then
                dockVideo.Margin = New Thickness(margin, 0, margin, 0)
            Else
                dockVideo.Margin = New Thickness(0)
                ' With no horizontal space left over, the video is centred vertically instead.
                dockVideo.VerticalAlignment = Windows.VerticalAlignment.Center
            End If

            margin = (controlSizeWidth - PlaybackGrid.ActualWidth) / 2

            If margin > 0 Then
                PlaybackGrid.Margin = New Thickness(margin, 0, margin, 0)
            Else
                PlaybackGrid.Margin = New Thickness(0)
            End If

            HandlePlaybackSizeChanged(dockVideo.Width * scale, dockVideo.Height * scale)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region
End Class
