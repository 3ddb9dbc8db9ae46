' Hosts the plugin's operation window in a host process through the plugin SDK. The constructor
' connects the SDK's display, scaling and terminate callbacks to this window, builds a WPF
' application when none exists, and starts the bridge process. The SDK calls Display to apply the
' starting magnification, ScalingChange when the magnification changes, and TerminateProcess when
' the host exits. Display and ScalingChange share a current and an old magnification through
' PluginCacheProvider, and ScalingChange uses them to rescale every open window. Dispose stops the
' bridge process and trims memory, and TerminateProcess calls it before ending the process.
Imports System.Windows
Imports System.Windows.Media

Namespace Core.Operation
    Partial Public Class MainWindow
        Implements IDisposable


        ''' <summary>
        ''' Instance Constructors.
        ''' </summary>
        Public Sub New()
            ' Every step shares one Try; a failure is logged and thrown on, so the caller gets no
            ' partly set-up window.
            Try

                ' Reuses an SDK instance already stored on Plugin; otherwise it creates one named
                ' from the vendor and plugin name, joined by an underscore.
                If Plugin.PluginSDK Is Nothing Then
                    Dim obj As New Plugin
                    Plugin.PluginSDK = New ASM300PluginSDK.PluginSDKAPI($"{obj.VendorName}_{obj.Name}", obj.VendorName)
                End If

                ' The callbacks are reassigned on every construction, so the most recently built
                ' window receives the host's notifications.
                Plugin.PluginSDK.Display = New ASM300PluginSDK.NotifyClientMsgDisplay(AddressOf Display)
                Plugin.PluginSDK.ScalingChange = New ASM300PluginSDK.NotifyClientMsgScalingChange(AddressOf ScalingChange)
                Plugin.PluginSDK.TerminateProcess = New ASM300PluginSDK.NotifyClientMsgTerminateProcess(AddressOf TerminateProcess)

                ' When no WPF application exists, one is built from AppSetting.xaml in this
                ' assembly's resources. OnExplicitShutdown means closing windows does not end the
                ' application, so TerminateProcess calls Shutdown itself.
                If Application.Current Is Nothing Then
                    Dim temp As String = IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location)
                    Dim app As New AppSetting With {
                        .ShutdownMode = ShutdownMode.OnExplicitShutdown
                    }
                    ' The relative URI comes from the assembly file name, e.g. a file X.dll gives
                    ' /X;component/AppSetting.xaml, so renaming the file changes the URI.
                    Dim resourceUri = New Uri($"/{temp};component/AppSetting.xaml", UriKind.Relative)
                    Application.LoadComponent(app, resourceUri)
                    Application.Current.MainWindow = Me
                End If

                InitializeComponent()

                ' There is no entry assembly when the managed code is started from unmanaged code;
                ' the window is then shrunk to zero size at the screen origin with no border.
                If Reflection.Assembly.GetEntryAssembly() Is Nothing Then
                    Me.Height = 0
                    Me.Width = 0
                    Me.Top = 0
                    Me.Left = 0
                    Me.WindowStyle = WindowStyle.None
                End If

                ' Started last, so a failure in an earlier setup step leaves no bridge process
                ' running; Dispose stops it.
                FaceMatching.Common.BridgeX86Server.StartProcess()
            Catch ex As Exception
                Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Display handler (called 1 time; first thing done after create and before constructor).
        ''' </summary>
        Private Sub Display()
            ' Queued asynchronously, so the callback returns to the SDK before the transform is
            ' applied.
            Me.Dispatcher.BeginInvoke(Sub()
                                          ' Starts at 1.0, so the scale stays unchanged if the SDK
                                          ' leaves the value as it is.
                                          Dim magnification = 1.0
                                          Plugin.PluginSDK.GetDisplayMagnification(magnification)
                                          mnPluginWorkspace.LayoutTransform = New ScaleTransform(magnification, magnification)

                                          ' Both cache entries get the same value, so the first
                                          ' ScalingChange divides by the starting magnification.
                                          PluginCacheProvider.Set("DisplayMagnification", magnification)
                                          PluginCacheProvider.Set("DisplayMagnificationOld", magnification)
                                      End Sub)
        End Sub

        ''' <summary>
        ''' Runs synchronously on the window's dispatcher, so the SDK waits until every window has
        ''' been rescaled.
        ''' </summary>
        Private Sub ScalingChange(scale As Double)
            Me.Dispatcher.Invoke(Sub()
                                     mnPluginWorkspace.LayoutTransform = New ScaleTransform(scale, scale)
                                     ' Read before the cache is overwritten, because this value is
                                     ' the divisor that undoes the previous scale.
                                     Dim displayOld = PluginCacheProvider.Get(Of Double)("DisplayMagnification")

                                     PluginCacheProvider.Set("DisplayMagnificationOld", displayOld)
                                     PluginCacheProvider.Set("DisplayMagnification", scale)
                                     Dim openWindows = Application.Current.Windows.OfType(Of Window)()

                                     ' Set width, height cho Playback window
                                     Dim playbackWindow As ASM300ExtendPlayback = openWindows.Where(Function(w) TypeOf w Is ASM300ExtendPlayback).FirstOrDefault()
                                     If playbackWindow IsNot Nothing Then
                                         ' Recomputes the size from the stored size: CurrentHeight
                                         ' 600 at ScaleValue 1.5 with scale 1.0 gives 600 / 1.5 *
                                         ' 1.0 = 400.
                                         playbackWindow.Height = playbackWindow.CurrentHeight / playbackWindow.ScaleValue * scale
                                         playbackWindow.Width = playbackWindow.CurrentWidth / playbackWindow.ScaleValue * scale

                                         ' Stored so the next scaling change divides by the scale
                                         ' applied now.
                                         playbackWindow.ScaleValue = scale
                                     End If

                                     ' Set width, height cho Live window
                                     Dim liveWindow As LiveVideoWindow = openWindows.Where(Function(w) TypeOf w Is LiveVideoWindow).FirstOrDefault()
                                     If liveWindow IsNot Nothing Then
                                         ' The live window is sized from the primary screen, not
                                         ' from the old scale, e.g. a maximized height of 1040
                                         ' gives 800 high and about 1422 wide at 16:9.
                                         liveWindow.Height = SystemParameters.MaximizedPrimaryScreenHeight / 1.3
                                         liveWindow.Width = liveWindow.Height * (16 / 9)

                                         liveWindow.ScaleValue = scale
                                     End If

                                     ' Cập nhật tỉ lệ cho các window
                                     For Each win In openWindows
                                         ' The loop covers every open window, the playback and
                                         ' live windows included, so the sizes set above are
                                         ' scaled again here.
                                         CType(win.Content, FrameworkElement).LayoutTransform = New ScaleTransform(scale, scale)
                                         ' A Width or Height that is NaN (auto size) or zero fails
                                         ' the test and is left alone; otherwise 800 wide at old
                                         ' 1.0 and scale 1.25 becomes 1000.
                                         If win.Width > 0 Then
                                             win.Width = win.Width / displayOld * scale
                                         End If
                                         If win.Height > 0 Then
                                             win.Height = win.Height / displayOld * scale
                                         End If
                                     Next
                                 End Sub)
        End Sub

        ''' <summary>
        ''' TerminateProcess handler.
        ''' 
        ''' NOTE: This handler MUST be implemented otherwise the plugin will not be able to terminate
        ''' when the main ASM300 process quits...MUST implement this function so the plugin will 
        ''' terminate properly.
        ''' </summary>
        Private Sub TerminateProcess()
            ' Errors are logged and not rethrown, because the SDK is the caller.
            Try
                ' Runs synchronously on the application dispatcher, because every step below
                ' touches the UI or must finish before the process ends.
                Application.Current.Dispatcher.Invoke(Sub()

                                                          Plugin.IsReadyReceivedAlarm = False
                                                          Dim popupMessage = My.Resources.EventMonitorTerminateMessage
                                                          ' The popup is skipped when the resource is empty,
                                                          ' and also when a MessageBoxUI is already active.
                                                          If Not String.IsNullOrEmpty(popupMessage) Then
                                                              If Not Utilities.IsWindowActivated(Of MessageBoxUI) Then
                                                                  ' The resource stores line breaks as the XML
                                                                  ' character reference for a line feed.
                                                                  If popupMessage.Contains("&#10;") Then
                                                                      popupMessage = popupMessage.Replace("&#10;", Environment.NewLine)
                                                                  End If

                                                                  Dim displayMag = PluginCacheProvider.Get(Of Double)("DisplayMagnification")
                                                                  ' A magnification of zero falls back to 1, so the
                                                                  ' dialog is not scaled to nothing.
                                                                  displayMag = If(displayMag = 0, 1, displayMag)
                                                                  Dim messageWindow As New MessageBoxUI(popupMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False)
                                                                  CType(messageWindow.Content, FrameworkElement).LayoutTransform = New ScaleTransform(displayMag, displayMag)
                                                                  Utilities.ShowMessageBox(messageWindow, True, False, displayMag)
                                                              End If
                                                          End If

                                                          ' Records the running assembly version and resets
                                                          ' CheckUpdateVersion, around stopping the COD
                                                          ' process.
                                                          Utilities.VISetRegistryValue("LatestVersionOfPlugin", Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), "LatestVersionOfPlugin")
                                                          Utilities.StopCODProcess()
                                                          Utilities.VISetRegistryValue("CheckUpdateVersion", False, "")

                                                          ' Teardown runs from closing the window and Dispose
                                                          ' (which stops the bridge process) to application
                                                          ' shutdown, and ends with a forced kill and exit.
                                                          Me.Close()
                                                          Dispose(True)

                                                          Application.Current.Shutdown()
                                                          Process.GetCurrentProcess().Kill()
                                                          Environment.Exit(Environment.ExitCode)

                                                      End Sub)
            Catch ex As Exception
                Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            End Try
        End Sub

        ''' <summary>
        ''' Clear trung cac file trong thu muc PopupAlarm neu them lan 2
        ''' </summary>
        Private Sub DeleteFileTempPopupAlarm()
            Try
                ' Only files directly in the PopupAlarm folder under the temp path are deleted;
                ' subfolders stay, and a failed delete stops the loop and is logged.
                Dim directoryPath = $"{IO.Path.GetTempPath}\PopupAlarm"

                If IO.Directory.Exists(directoryPath) Then
                    Dim files = IO.Directory.GetFiles(directoryPath)

                    For Each filePath In files
                        IO.File.Delete(filePath)
                    Next
                End If
            Catch ex As Exception
                Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            End Try
        End Sub

#Region "Dispose"
        ''' <summary>
        ''' Dispose boolean to trigger Dispose method only once.
        ''' </summary>
        Private _Dispose As Boolean = False

        ''' <summary>
        ''' Frees resources on window close.
        ''' </summary>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
        End Sub

        ''' <summary>
        ''' Overrideable Dispose procedure for inheritance.
        ''' </summary>
        ''' <param name="disposing">Boolean indicating disposal condition.</param>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            ' The _Dispose flag makes repeat calls do nothing; Dispose(False) only sets the flag.
            If Not _Dispose Then
                If disposing Then

                    ' Stops and then aborts the bridge process that the constructor started.
                    FaceMatching.Common.BridgeX86Server.StopProcess()
                    FaceMatching.Common.BridgeX86Server.Abort()

                    ' Forces a full collection and finalization; passing -1 for both limits then
                    ' asks Windows to trim the process working set.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1)
                End If
                _Dispose = True
            End If
        End Sub

        ''' <summary>
        ''' Win32 import that Dispose uses to trim the working set.
        ''' </summary>
        Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Integer
#End Region

    End Class
End Namespace
