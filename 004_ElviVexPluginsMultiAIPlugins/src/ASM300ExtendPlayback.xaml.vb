' Plays back one recorder channel in a WPF window through an ASM300MediaPlayer, starting a
' configured number of seconds before the recorder's play date and, in loop mode, seeking back to
' that start once frames pass a configured end time. The constructor builds the player, hands it
' this class's status, frame and error callbacks, and sizes its display area; the play,
' fast-forward, rewind and frame-step buttons drive the player and keep the speed steps and the
' bound PlaybackModel in step. When a frame is held, a snapshot of it is written to a temp file
' and loaded into a single reused ASM300ImageAnalytic overlay inside dockVideo, whose research and
' registration events this window raises again as its own. The overlay is removed before each
' playback change and rebuilt after status or window-state changes. Dispose releases the player
' once and then trims the process working set.
Imports System.IO
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ASM300MediaControl
Imports ASM300MediaControl.ASM300MediaPlayer
Imports Microsoft.VisualBasic
Imports System.Threading.Tasks
Imports ElviVex.Plugins.FaceMatching.Common

Partial Public Class ASM300ExtendPlayback
    Inherits Window
    Implements System.IDisposable

    ''' <summary>
    ''' Dispose passes -1 for both sizes, which asks Windows to trim as many pages as it can from
    ''' the current process's working set.
    ''' </summary>
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (hProcess As IntPtr, dwMinimumWorkingSetSize As IntPtr, dwMaximumWorkingSetSize As IntPtr) As Integer
    ''' <summary>
    ''' These events carry the overlay's own events outward; they fire only while
    ''' AddASM300ImageAnalytic has subscribed the forwarding methods below.
    ''' </summary>
    Public Event OnResearchFaceFromPlaybackVideo(faceParam As FaceParam)
    Public Event OnResearchPeopleLessFalseResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnResearchPeopleLessMissingResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnResearchVehicleFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnOpenFaceRegistrationWindow(base64ThumbnailSelected As String)
    Public Event OnOpenPeopleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
    Public Event OnOpenVehicleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
    ''' <summary>
    ''' Speed labels per device type, keyed by the step number sent to the player (1 to 7). The
    ''' player gets only the step; the label is shown. For example, step 3 shows "8x" on NWDR and
    ''' "5x" on HD600_700. A device type missing here makes the constructor's lookup throw, and
    ''' setup stops at that point.
    ''' </summary>
    Private ReadOnly _PlaySpeeds As New Dictionary(Of DeviceType, Dictionary(Of Integer, String)) From {
        {DeviceType.NWDR, New Dictionary(Of Integer, String) From {
                                                                    {1, "1x"},
                                                                    {2, "4x"},
                                                                    {3, "8x"},
                                                                    {4, "16x"},
                                                                    {5, "32x"},
                                                                    {6, "48x"},
                                                                    {7, "96x"}}},
        {DeviceType.HD600_700, New Dictionary(Of Integer, String) From {
                                                                    {1, "1x"},
                                                                    {2, "2x"},
                                                                    {3, "5x"},
                                                                    {4, "10x"},
                                                                    {5, "20x"},
                                                                    {6, "50x"},
                                                                    {7, "100x"}}},
        {DeviceType.NX_SERIES, New Dictionary(Of Integer, String) From {
                                                                    {1, "1x"},
                                                                    {2, "4x"},
                                                                    {3, "8x"},
                                                                    {4, "16x"},
                                                                    {5, "32x"},
                                                                    {6, "48x"},
                                                                    {7, "96x"}}}
    }
    ''' <summary>
    ''' Becomes the window's DataContext, so the title, speed label and PlayingStatus shown in the
    ''' UI are read from it.
    ''' </summary>
    Private _PlaybackModel As PlaybackModel
    ''' <summary>
    ''' Fast-forward and rewind steps. Each button zeroes the other's counter before advancing its
    ''' own, so after a click only one of them is nonzero. Fast-forward starts at 1, so the first
    ''' click sends step 2.
    ''' </summary>
    Private _FastForwardStep As Integer = 1
    Private _RewindStep As Integer = 0

    ''' <summary>
    ''' The row of _PlaySpeeds chosen for this recorder's device type; indexed by the current step
    ''' to get the label.
    ''' </summary>
    Private _PlaySpeed As Dictionary(Of Integer, String)
    ''' <summary>
    ''' The four callback delegates are kept in fields, so the delegates passed to SetDelegate stay
    ''' referenced for as long as this window exists.
    ''' </summary>
    Private _PlayStatus As PlaybackStatus
    Private _DeviceStatus As PlaybackStatus
    Private _FrameRender As FrameRender
    Private _ErrorStatus As ErrorStatus
    Private _MediaPlayer As ASM300MediaPlayer = Nothing
    Private _ParentScrollViewer As ScrollViewer = Nothing
    ''' <summary>
    ''' Start position in recorder time: the play date minus the pre-playback seconds. It is also
    ''' the target of every loop-mode seek.
    ''' </summary>
    Private _FireDate As DateTime = DateTime.MinValue
    Private _CameraIp As String
    ''' <summary>
    ''' When True, the display area is sized as a square on the shorter side instead of at 16:9.
    ''' </summary>
    Private _IsFisheyeCamera As Boolean = False
    Private _CurrentUser As ASM300UserInfo
    Private _Recorder As RecoderInfo
    ''' <summary>
    ''' Last status reported to OnPlayStatus; -1 until the first callback arrives, which is how that
    ''' callback recognises the initial report.
    ''' </summary>
    Private _PrePlayStatus As Integer = -1
    ''' <summary>
    ''' Loop-playback option read at construction; when False, OnFrameRender never seeks.
    ''' </summary>
    Private _PlayMode As Boolean
    ''' <summary>
    ''' Loop boundary in recorder time; only set when _PlayMode is True.
    ''' </summary>
    Private _EndTimeLoopPlayback As DateTime
    ''' <summary>
    ''' Cleared by frame stepping and never set again here, so stepping once ends looping for this
    ''' window.
    ''' </summary>
    Private _IsRepeatPlay As Boolean = True
    ''' <summary>
    ''' Path of the temp snapshot of the held frame, or Nothing when no frame is captured or the
    ''' capture failed.
    ''' </summary>
    Private _PausedImage As String
    ''' <summary>
    ''' Path of the last snapshot taken by the snapshot button while a new capture was needed;
    ''' DeleteTemporary deletes this file.
    ''' </summary>
    Private _SnapshotFile As String
    ''' <summary>
    ''' One overlay instance is reused for the window's lifetime; it is detached and reloaded rather
    ''' than recreated.
    ''' </summary>
    Private _ASM300ImageAnalytic As New ASM300ImageAnalytic


    'This is using to disable to click between elements
    Public Property CanChangeVideoStatus As Boolean = True

    'This is using to disable draw the objects on image
    Public Property EnableDrawObjectWhenVideoPaused As Boolean = False

    'This is using to disable the research function
    Public Property EnableResearchObjectWhenVideoPaused As Boolean = True

    'This is using to disable the face registration function
    Public Property EnableFaceRegistration As Boolean = True

    'This is using to disable the people registration function
    Public Property EnablePeopleRegistration As Boolean = True

    'This is using to disable the vehicle registration function
    Public Property EnableVehicleRegistration As Boolean = True

    ''' <summary>
    ''' Display magnification, default 1.0, set from the plugin SDK. It scales the maximized border
    ''' thickness, the height kept back from the video and the margin in the 16:9 sizing.
    ''' </summary>
    Public Shared ReadOnly ScaleValueProperty As DependencyProperty = DependencyProperty.RegisterAttached("ScaleValue", GetType(Double), GetType(ASM300ExtendPlayback), New UIPropertyMetadata(1.0, New PropertyChangedCallback(AddressOf ScaleValueChanged)))
    Public Property ScaleValue() As Double
        Get
            Return CDbl(GetValue(ScaleValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(ScaleValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Last window size the display area was computed from; updated by the constructor and
    ''' WindowSizeChanged.
    ''' </summary>
    Public Property CurrentWidth As Double
    Public Property CurrentHeight As Double
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Builds the player for the recorder and does the initial sizing. Any exception is logged and
    ''' the window is left as far as it got, possibly without a player, which the button handlers
    ''' check for.
    ''' </summary>
    Public Sub New(recorder As RecoderInfo)
        Try
            InitializeComponent()
            AddHandler StateChanged, AddressOf MainWindowStateChangeRaised
            Me.MaxHeight = SystemParameters.MaximizedPrimaryScreenHeight
            ' Throws KeyNotFoundException when the device type is not in _PlaySpeeds; the Catch
            ' below logs it and the rest of the setup is skipped.
            _PlaySpeed = _PlaySpeeds.Item(recorder.DeviceType)
            _PlayStatus = New PlaybackStatus(AddressOf OnPlayStatus)
            _DeviceStatus = New PlaybackStatus(AddressOf OnDevStatus)
            _FrameRender = New FrameRender(AddressOf OnFrameRender)
            _ErrorStatus = New ErrorStatus(AddressOf OnErrorStatus)
            Dim prePlaybackTime As Integer = Utilities.GetPrePlaybackTime()
            ' Example: with a play date that converts to 10:00:00 recorder time and a pre-playback
            ' time of 5 seconds, playback starts at 09:59:55.
            _FireDate = Utilities.ConvertLocalToRecorderTime(recorder.PlayDate).AddSeconds(-1 * prePlaybackTime)
            _CurrentUser = ASM300Service.GetCurrentUser()
            _PlaybackModel = New PlaybackModel()
            _PlaybackModel.PlayTitle = recorder.CameraTitle
            _Recorder = recorder
            ' The start time uses the invariant "yyyy/MM/dd HH:mm:ss" format, the same format used
            ' for Seek in OnFrameRender.
            _MediaPlayer = New ASM300MediaPlayer(CInt(recorder.DeviceType), recorder.IPAddress, CInt(recorder.Port), recorder.UserName, recorder.Password, CInt(recorder.ChanelID), _FireDate.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture), False, True)
            _MediaPlayer.SetDelegate(Me._PlayStatus, _DeviceStatus, Me._FrameRender, Me._ErrorStatus)
            _PlayMode = Utilities.GetPlaybackOptionMode()
            If _PlayMode Then
                Dim repeatEndTime As Integer = Utilities.GetRepeatEndTime()
                ' Adding the pre-playback seconds back gives the play date itself, and the repeat
                ' time is added on top. Example: start 09:59:55, pre-playback 5, repeat 10, so
                ' looping starts again after 10:00:10.
                _EndTimeLoopPlayback = _FireDate.AddSeconds(prePlaybackTime) 'Find out the end time.
                _EndTimeLoopPlayback = _EndTimeLoopPlayback.AddSeconds(repeatEndTime) 'Add more time to the end time from Management Tool.
            End If
            ' Clearing first leaves the player as dockVideo's only child; the overlay is later
            ' added on top of it.
            If dockVideo.Children.Count > 0 Then dockVideo.Children.Clear()
            dockVideo.Children.Add(Me._MediaPlayer)
            Me.DataContext = Me._PlaybackModel
            Dim magnification As Double = 1.0
            ' If the SDK leaves magnification unchanged, the scale stays at 1.0.
            Plugin.PluginSDK.GetDisplayMagnification(magnification)
            Me.ScaleValue = magnification
            If WindowState = WindowState.Maximized Then
                ' The maximized border is divided by the scale; at a scale of 1.25 it is 6.4 units
                ' thick.
                MainWindowBorder.BorderThickness = New Thickness(8 / Me.ScaleValue)
                RestoreButton.Visibility = Windows.Visibility.Visible
                MaximizeButton.Visibility = Windows.Visibility.Collapsed
            Else
                MainWindowBorder.BorderThickness = New Thickness(0)
                RestoreButton.Visibility = Windows.Visibility.Collapsed
                MaximizeButton.Visibility = Windows.Visibility.Visible
            End If
            Me.CurrentWidth = Me.Width
            Me.CurrentHeight = Me.Height
            Dim renderWidth As Double = Me.CurrentWidth
            ' 105 scaled units of height are kept out of the video area; the rest is what the
            ' display is fitted into.
            Dim renderHeight As Double = Me.CurrentHeight - 105 * ScaleValue
            ' A fisheye display is a square on the smaller of the two sides, sent only when that
            ' side is positive.
            If _IsFisheyeCamera Then
                If renderWidth > renderHeight Then
                    If renderHeight > 0 Then _MediaPlayer.SetDisplaySize(CInt(renderHeight), CInt(renderHeight))
                Else
                    If renderWidth > 0 Then _MediaPlayer.SetDisplaySize(CInt(renderWidth), CInt(renderWidth))
                End If
            Else
                If renderHeight > 0 Then
                    ' Sizing for 16:9. Example at scale 1: an 800 by 505 window gives a 400 high
                    ' area; 400 × 16/9 is 711.1, under 800, so the display gets 800 by 400. A 600
                    ' wide window instead takes width 600 − 20 = 580 and height 580 × 9/16 =
                    ' 326.25, so 580 by 326 is sent.
                    Dim renderNum As Double = renderHeight * (16 / 9)
                    If renderNum >= renderWidth Then
                        renderNum = renderWidth - 20 * ScaleValue
                        Dim displayHeight As Double = renderNum * (9.0 / 16)
                        _MediaPlayer.SetDisplaySize(CInt(renderNum), CInt(displayHeight))
                    Else
                        _MediaPlayer.SetDisplaySize(CInt(renderWidth), CInt(renderHeight))
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Reports False once Dispose has released the player.
    ''' </summary>
    Public Function IsNVRConnected() As Boolean
        If Not Me._MediaPlayer Is Nothing Then
            Return Me._MediaPlayer.IsNVRConnected()
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks whether the capability list contains the PeopleCount system type name, ignoring case;
    ''' a Nothing list or an exception gives False.
    ''' </summary>
    Private Function IsFisheyeCamera(capability As List(Of String)) As Boolean
        Dim isFish As Boolean = False

        Try
            If Not capability Is Nothing Then
                Return capability.Contains(Constants.SystemType.PeopleCount.ToString.ToLower, StringComparer.OrdinalIgnoreCase)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return isFish
    End Function

    ''' <summary>
    ''' Places the video dock and PlaybackGrid in the same grid cell, column 1 across three rows,
    ''' with the video at Z-index 1 so it is drawn above the grid. Runs on Loaded.
    ''' </summary>
    Private Sub SetControlLayoutRender()
        Panel.SetZIndex(dockVideo, 1)
        Grid.SetColumn(dockVideo, 1)
        Grid.SetRowSpan(dockVideo, 3)
        Grid.SetColumnSpan(dockVideo, 1)
        Grid.SetColumn(PlaybackGrid, 1)
        Grid.SetRowSpan(PlaybackGrid, 3)
        Grid.SetColumnSpan(PlaybackGrid, 1)
    End Sub

    Private Sub VideoContainer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SetControlLayoutRender()
    End Sub

    ''' <summary>
    ''' Returns PlaybackModel.PlayingStatus, which OnPlayStatus sets to False only for status 2 and
    ''' to True for any other status.
    ''' </summary>
    Public Function IsVideoPaused() As Boolean
        Return Me._PlaybackModel.PlayingStatus
    End Function
    ''' <summary>
    ''' Overlay capture is turned on only when the last reported status was 2, so the status
    ''' callback that follows this Play call saves a frame and shows the overlay; from any other
    ''' status, capture is turned off. The current overlay is always detached before the player is
    ''' told to play.
    ''' </summary>
    Private Sub btnPlay_Click(sender As Object, e As RoutedEventArgs)
        If _PrePlayStatus = 2 Then
            EnableDrawObjectWhenVideoPaused = True
        Else
            EnableDrawObjectWhenVideoPaused = False
        End If
        If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
            RemoveASM300ImageAnalytic()
        End If
        If Not _MediaPlayer Is Nothing Then
            _MediaPlayer.Play()
        End If
    End Sub

    ''' <summary>
    ''' If the video counts as paused, this first raises a click on the play button, which goes
    ''' through btnPlay_Click. Steps then cycle 2, 3, ... 7, 1, 2. Example on NWDR: the first click
    ''' after construction sends step 2 and shows "4x".
    ''' </summary>
    Private Sub btnFastForward_Click(sender As Object, e As RoutedEventArgs)
        If Not Me._MediaPlayer Is Nothing Then
            If Me.IsVideoPaused() Then
                btnPlay.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            End If
            If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                RemoveASM300ImageAnalytic()
            End If
            Me._RewindStep = 0
            Me._FastForwardStep += 1
            If Me._FastForwardStep > 7 Then
                Me._FastForwardStep = 1
            End If
            Me._MediaPlayer.FastForward(Me._FastForwardStep)
            Me._PlaybackModel.PlaybackSpeed = Me._PlaySpeed(_FastForwardStep)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors fast-forward with its own counter. Rewind starts at 0, so the first click sends step
    ''' 1 and shows "-1x"; after step 7 it wraps back to 1. The label is the forward label with a
    ''' leading minus.
    ''' </summary>
    Private Sub btnRewind_Click(sender As Object, e As RoutedEventArgs)
        If Not Me._MediaPlayer Is Nothing Then
            If Me.IsVideoPaused() Then
                btnPlay.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            End If
            If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                RemoveASM300ImageAnalytic()
            End If
            Me._FastForwardStep = 0
            Me._RewindStep += 1
            If Me._RewindStep > 7 Then
                Me._RewindStep = 1
            End If
            Me._MediaPlayer.Rewind(Me._RewindStep)
            Me._PlaybackModel.PlaybackSpeed = "-" & Me._PlaySpeed(_RewindStep)
        End If
    End Sub

    ''' <summary>
    ''' Steps back one frame and holds it for analysis. Looping is turned off, the snapshot is taken
    ''' after PreviousFrame is called, and the old overlay is detached, releasing its image, before
    ''' the new image is loaded. The overlay is added only when LoadPausedImage reports success.
    ''' </summary>
    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs)
        If Not Me._MediaPlayer Is Nothing Then
            Me._MediaPlayer.PreviousFrame()
            _IsRepeatPlay = False
            EnableDrawObjectWhenVideoPaused = True
            SavePausedImage()
            If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                RemoveASM300ImageAnalytic()
            End If
            If (Not _PausedImage Is Nothing) Then
                If _ASM300ImageAnalytic.LoadPausedImage(_PausedImage, _MediaPlayer.GetImageWidth(), _MediaPlayer.GetImageHeight(), EnableResearchObjectWhenVideoPaused, EnableFaceRegistration, EnablePeopleRegistration, EnableVehicleRegistration) Then
                    AddASM300ImageAnalytic()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow as stepping back, but the Next button is disabled while it runs and stays disabled
    ''' for one extra second after a successful overlay load, which limits how quickly frames can be
    ''' stepped.
    ''' </summary>
    Private Async Sub btnNext_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Dispatcher.Invoke with an async lambda returns the lambda's Task; awaiting it keeps
            ' the one-second delay, and exceptions raised after it, inside this Try.
            Dim nextFrameTask = Application.Current.Dispatcher.Invoke(Async Function()
                                                                          btnNext.IsEnabled = False
                                                                          If Not Me._MediaPlayer Is Nothing Then
                                                                              Me._MediaPlayer.NextFrame()
                                                                              _IsRepeatPlay = False
                                                                              EnableDrawObjectWhenVideoPaused = True
                                                                              SavePausedImage()
                                                                              If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then
                                                                                  RemoveASM300ImageAnalytic()
                                                                              End If
                                                                              If (Not _PausedImage Is Nothing) Then
                                                                                  If _ASM300ImageAnalytic.LoadPausedImage(_PausedImage, _MediaPlayer.GetImageWidth(), _MediaPlayer.GetImageHeight(), EnableResearchObjectWhenVideoPaused, EnableFaceRegistration, EnablePeopleRegistration, EnableVehicleRegistration) Then
                                                                                      AddASM300ImageAnalytic()
                                                                                      Await Task.Delay(1000)
                                                                                  End If
                                                                              End If
                                                                          End If

                                                                          btnNext.IsEnabled = True
                                                                          btnNext.Focus()
                                                                      End Function)
            Await Task.WhenAll(nextFrameTask)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Users without export permission get a message box instead of the export dialog.
            If Not _CurrentUser.AllowExport Then
                Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
            Else
                ' The export dialog is disposed as soon as the Using block ends.
                Using exportclipDialog = New ASM300ExportClip(_Recorder)
                    Utilities.OpenSubWindowDialog(exportclipDialog)
                End Using
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnSnapShot_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not _CurrentUser.AllowSnapshot Then
                Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.SnapshotPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
            Else
                ' Default snapshot path: the temp folder followed by a yyyyMMddHHmmss timestamp
                ' and ".jpg"; two snapshots within the same second share a name.
                Dim tempFile As String = String.Format("{0}{1:yyyyMMddHHmmss}.jpg", IO.Path.GetTempPath(), DateTime.Now)
                ' While PlayingStatus is True, the already captured held-frame image is reused and
                ' no new capture is made; _SnapshotFile is left unchanged in that case.
                If _PlaybackModel.PlayingStatus Then
                    tempFile = _PausedImage
                Else
                    _SnapshotFile = tempFile
                    _MediaPlayer.SnapShot(True, tempFile)
                End If
                ' The file is read fully into memory before the image is built, so the image does
                ' not keep the file open. A Nothing path makes ReadAllBytes throw, which is logged
                ' by the Catch.
                Using img As System.Drawing.Image = System.Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(tempFile)))
                    Utilities.OpenSubWindowDialog(New ASM300Snapshot(img))
                End Using
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the given image, then deletes the file recorded in _SnapshotFile if it exists. Does
    ''' nothing when the image is Nothing.
    ''' </summary>
    Public Sub DeleteTemporary(image As System.Drawing.Image)
        If Not image Is Nothing Then
            image.Dispose()
            Dim tempFile As String = _SnapshotFile
            If File.Exists(tempFile) Then
                File.Delete(tempFile)
            End If
        End If
    End Sub
    ''' <summary>
    ''' All window commands (minimize, maximize, restore, close) are always enabled.
    ''' </summary>
    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub CommandBinding_Executed_Minimize(sender As Object, e As ExecutedRoutedEventArgs)
        SystemCommands.MinimizeWindow(Me)
    End Sub

    Private Sub CommandBinding_Executed_Maximize(sender As Object, e As ExecutedRoutedEventArgs)
        SystemCommands.MaximizeWindow(Me)
    End Sub

    Private Sub CommandBinding_Executed_Restore(sender As Object, e As ExecutedRoutedEventArgs)
        SystemCommands.RestoreWindow(Me)
    End Sub

    ''' <summary>
    ''' The player is disposed before the window closes; the IDisposable Dispose that may follow
    ''' does nothing because of the _Disposing flag.
    ''' </summary>
    Private Sub CommandBinding_Executed_Close(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Me.Dispose(True)
            SystemCommands.CloseWindow(Me)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Setting WindowState inside the handler raises StateChanged again; this flag makes those
    ''' nested calls return at once.
    ''' </summary>
    Private _inStateChange As Boolean = False
    Private Sub MainWindowStateChangeRaised(sender As Object, e As EventArgs)
        If Me._inStateChange Then Return
        Me._inStateChange = True
        If WindowState = WindowState.Maximized Then
            MainWindowBorder.BorderThickness = New Thickness(8 / Me.ScaleValue)
            RestoreButton.Visibility = Windows.Visibility.Visible
            MaximizeButton.Visibility = Windows.Visibility.Collapsed
            ' Going to Normal, removing the window style and maximizing again re-enters this
            ' handler, and the flag suppresses that call. Resizing is then disabled while
            ' maximized.
            WindowState = WindowState.Normal
            WindowStyle = WindowStyle.None
            WindowState = WindowState.Maximized
            ResizeMode = ResizeMode.NoResize
        Else
            MainWindowBorder.BorderThickness = New Thickness(0)
            RestoreButton.Visibility = Windows.Visibility.Collapsed
            MaximizeButton.Visibility = Windows.Visibility.Visible
            ' The restored window is a third of the maximized screen height times the scale, 16:9
            ' wide and centred on the primary screen. Example at scale 1 with a 1050 maximized
            ' height: 350 high, 622.2 wide.
            Me.Height = SystemParameters.MaximizedPrimaryScreenHeight / 3 * ScaleValue
            Me.Width = Me.Height * (16 / 9)
            Me.Left = SystemParameters.PrimaryScreenWidth / 2 - Me.Width / 2
            Me.Top = SystemParameters.PrimaryScreenHeight / 2 - Me.Height / 2
        End If
        ' The overlay is dropped on every state change and rebuilt only when capture is enabled,
        ' so it is reloaded for the new size.
        If dockVideo.Children.Contains(_ASM300ImageAnalytic) Then RemoveASM300ImageAnalytic()
        ' The rebuild is started as a task that goes back through Dispatcher.Invoke, so the
        ' overlay work runs on the UI thread; _inStateChange is reset below without waiting for
        ' it.
        Task.Factory.StartNew(Sub()
                                  Application.Current.Dispatcher.Invoke(Sub()
                                                                            If EnableDrawObjectWhenVideoPaused Then
                                                                                SavePausedImage()
                                                                            Else
                                                                                _PausedImage = Nothing
                                                                            End If
                                                                            If (Not _PausedImage Is Nothing) AndAlso (Not _MediaPlayer Is Nothing) Then
                                                                                If _ASM300ImageAnalytic.LoadPausedImage(_PausedImage, _MediaPlayer.GetImageWidth(), _MediaPlayer.GetImageHeight(), EnableResearchObjectWhenVideoPaused, EnableFaceRegistration, EnablePeopleRegistration, EnableVehicleRegistration) Then
                                                                                    AddASM300ImageAnalytic()
                                                                                End If
                                                                            End If

                                                                        End Sub)
                              End Sub, Nothing, New CancellationToken(), TaskCreationOptions.None, TaskScheduler.Current)

        Me._inStateChange = False
    End Sub

    ''' <summary>
    ''' Player status callback. All work is moved onto the UI thread before the model or the overlay
    ''' is touched.
    ''' </summary>
    Private Sub OnPlayStatus(channel As Integer, status As Integer)
        Try
            Task.Factory.StartNew(Sub()
                                      Application.Current.Dispatcher.Invoke(Sub()
                                                                                ' Status 2 sets PlayingStatus to False; any other
                                                                                ' status sets it to True.
                                                                                Me._PlaybackModel.PlayingStatus = CBool(IIf(status = 2, False, True))
                                                                                If (status = 2) Then
                                                                                    ' On status 2 the speed label is reset: while
                                                                                    ' rewinding it reads "-1x" on the very first
                                                                                    ' callback and is blank afterwards. Otherwise the
                                                                                    ' forward step is set back to 1, and the label reads
                                                                                    ' "1x" on the first callback and is blank
                                                                                    ' afterwards.
                                                                                    If (Me._RewindStep > 0) Then
                                                                                        If (Me._PrePlayStatus = -1) Then
                                                                                            Me._PlaybackModel.PlaybackSpeed = "-1x"
                                                                                        Else
                                                                                            Me._PlaybackModel.PlaybackSpeed = ""
                                                                                        End If
                                                                                    Else
                                                                                        Me._FastForwardStep = 1
                                                                                        If (Me._PrePlayStatus = -1) Then
                                                                                            Me._PlaybackModel.PlaybackSpeed = "1x"
                                                                                        Else
                                                                                            Me._PlaybackModel.PlaybackSpeed = ""
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                                ' Going from status 2 to status 1 zeroes both steps,
                                                                                ' so the next fast-forward or rewind click sends
                                                                                ' step 1 ("1x" or "-1x").
                                                                                If ((Me._PrePlayStatus = 2) AndAlso (status = 1)) Then
                                                                                    Me._RewindStep = 0
                                                                                    Me._FastForwardStep = 0
                                                                                End If
                                                                                Me._PrePlayStatus = status
                                                                                Me.CanChangeVideoStatus = True
                                                                                ' A frame is captured and shown in the overlay only
                                                                                ' when capture was enabled, for example by
                                                                                ' btnPlay_Click or by frame stepping; otherwise the
                                                                                ' held-frame path is cleared.
                                                                                If EnableDrawObjectWhenVideoPaused Then
                                                                                    SavePausedImage()
                                                                                Else
                                                                                    _PausedImage = Nothing
                                                                                End If
                                                                                If _PausedImage IsNot Nothing AndAlso (Not _MediaPlayer Is Nothing) Then
                                                                                    If _ASM300ImageAnalytic.LoadPausedImage(_PausedImage, _MediaPlayer.GetImageWidth(), _MediaPlayer.GetImageHeight(), EnableResearchObjectWhenVideoPaused, EnableFaceRegistration, EnablePeopleRegistration, EnableVehicleRegistration) Then
                                                                                        AddASM300ImageAnalytic()
                                                                                    End If
                                                                                End If
                                                                            End Sub)
                                  End Sub, Nothing, New CancellationToken(), TaskCreationOptions.None, TaskScheduler.Current)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the current frame to "PausedImage" plus a yyyyMMddHHmmss timestamp in the temp
    ''' folder. A file left with the same name from the same second is deleted first. On any
    ''' exception the path is set to Nothing, so callers skip loading the overlay.
    ''' </summary>
    Public Sub SavePausedImage()
        Try
            _PausedImage = String.Format("{0}\PausedImage{1:yyyyMMddHHmmss}.jpg", IO.Path.GetTempPath(), DateTime.Now)
            If File.Exists(_PausedImage) Then
                File.Delete(_PausedImage)
            End If
            If Not _MediaPlayer Is Nothing Then _MediaPlayer.SnapShot(True, _PausedImage)
        Catch ex As Exception
            _PausedImage = Nothing
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the overlay over the video and subscribes the forwarding handlers. Callers detach it
    ''' first, since a WPF element can have only one parent and adding it a second time throws.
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
    ''' Undoes AddASM300ImageAnalytic: releases the overlay's image, removes the overlay from
    ''' dockVideo if present and unsubscribes all seven forwarding handlers. Every playback action
    ''' calls it before changing the video.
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
    ''' These seven methods only raise this window's matching event with the same arguments, so
    ''' whoever handles this window receives the overlay's research and registration requests.
    ''' </summary>
    Public Sub ResearchFaceFromPlaybackVideo(faceParam As FaceParam)
        RaiseEvent OnResearchFaceFromPlaybackVideo(faceParam)
    End Sub

    Public Sub ResearchPeopleLessFalseResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        RaiseEvent OnResearchPeopleLessFalseResultFromPlaybackVideo(attributes)
    End Sub

    Public Sub ResearchPeopleLessMissingResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        RaiseEvent OnResearchPeopleLessMissingResultFromPlaybackVideo(attributes)
    End Sub

    Public Sub ResearchVehicleFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        RaiseEvent OnResearchVehicleFromPlaybackVideo(attributes)
    End Sub

    Public Sub OpenFaceRegistrationWindow(base64ThumbnailSelected As String)
        RaiseEvent OnOpenFaceRegistrationWindow(base64ThumbnailSelected)
    End Sub

    Public Sub OpenPeopleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
        RaiseEvent OnOpenPeopleRegistrationWindow(base64ThumbnailSelected, attributes)
    End Sub

    Public Sub OpenVehicleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
        RaiseEvent OnOpenVehicleRegistrationWindow(base64ThumbnailSelected, attributes)
    End Sub

    Private Sub OnDevStatus(channel As Integer, status As Integer)

    End Sub

    ''' <summary>
    ''' In loop mode, and only until a frame step clears _IsRepeatPlay, each rendered frame time
    ''' (format "yyyy/MM/dd HH:mm:ss:fff") is compared with the loop end. Example: end 10:00:10, a
    ''' frame at 10:00:10:040 is later, so the player seeks back to the start, 09:59:55.
    ''' </summary>
    Private Sub OnFrameRender(timeZone As Integer, frame As String)
        If _PlayMode AndAlso _IsRepeatPlay Then
            If (DateTime.ParseExact(frame, "yyyy/MM/dd HH:mm:ss:fff", CultureInfo.InvariantCulture) > _EndTimeLoopPlayback) Then
                _MediaPlayer.Seek(_FireDate.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture))
            End If
        End If
    End Sub

    Private Sub OnErrorStatus(status As Integer, errorStr As String)

    End Sub


    ''' <summary>
    ''' Re-runs the display sizing from the current RenderSize, because WindowSizeChanged falls back
    ''' to it when no event arguments are passed.
    ''' </summary>
    Public Sub CallChangeSizeEvent()
        WindowSizeChanged(Me, Nothing)
    End Sub
    Private Shared Sub ScaleValueChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Application.Current.Dispatcher.CheckAccess()
    End Sub

    ''' <summary>
    ''' Same sizing rules as the constructor, applied to the new size, or to RenderSize when e is
    ''' Nothing. When event arguments are present, the event is marked handled.
    ''' </summary>
    Private Sub WindowSizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim newSize As Size
                                                      If Not e Is Nothing Then
                                                          e.Handled = True
                                                          newSize = e.NewSize
                                                      Else
                                                          newSize = Me.RenderSize
                                                      End If
                                                      Me.CurrentHeight = newSize.Height
                                                      Me.CurrentWidth = newSize.Width
                                                      Dim renderWidth As Double = newSize.Width
                                                      Dim renderHeight As Double = newSize.Height - 105 * ScaleValue
                                                      If _IsFisheyeCamera Then
                                                          If renderWidth > renderHeight Then
                                                              If renderHeight > 0 Then _MediaPlayer.SetDisplaySize(CInt(renderHeight), CInt(renderHeight))
                                                          Else
                                                              If renderWidth > 0 Then _MediaPlayer.SetDisplaySize(CInt(renderWidth), CInt(renderWidth))
                                                          End If
                                                      Else
                                                          If renderHeight > 0 Then
                                                              Dim renderNum As Double = renderHeight * (16 / 9)
                                                              If renderNum >= renderWidth Then
                                                                  renderNum = renderWidth - 20 * ScaleValue
                                                                  Dim displayHeight As Double = renderNum * (9.0 / 16)
                                                                  _MediaPlayer.SetDisplaySize(CInt(renderNum), CInt(displayHeight))
                                                              Else
                                                                  _MediaPlayer.SetDisplaySize(CInt(renderWidth), CInt(renderHeight))
                                                              End If
                                                          End If
                                                      End If
                                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Set after the first Dispose call so that later calls do nothing, which releases the player
    ''' at most once.
    ''' </summary>
    Private _Disposing As Boolean = False

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me.Dispose(True)
    End Sub


    ''' <summary>
    ''' With dispose False the flag is still set but the player is not released, so a later
    ''' Dispose(True) does nothing either. With True, the player is disposed, a full collection and
    ''' the finalizers run, and then the working set is trimmed.
    ''' </summary>
    Public Sub Dispose(dispose As Boolean)
        If Not _Disposing Then
            If dispose Then
                If Not _MediaPlayer Is Nothing Then
                    _MediaPlayer.Dispose()
                    _MediaPlayer = Nothing
                End If
                GC.Collect()
                GC.WaitForPendingFinalizers()
                SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
            End If
            _Disposing = True
        End If
    End Sub

End Class
