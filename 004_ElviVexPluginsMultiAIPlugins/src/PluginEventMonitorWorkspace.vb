' Registers the multi-AI event monitor as a plugin shortcut with a name and an icon, and opens its
' workspace on Invoke. Invoke connects to the AI server, creates a fresh EventMonitorControl for
' the current user, wires two links to it and hands it to the window controller. One link lets the
' control ask the workspace to dispose it and shrink process memory. The other forwards face
' watchlist changes received through FaceWatchlistDataChanged to the control. Both links are
' removed before the control is replaced or released, so a discarded control is not called again.
Imports System.Windows.Forms
Imports ElviVex.PluginSDK
Imports Elvivex.LIB


Public Class PluginEventMonitorWorkspace
    Implements IPluginShortcut


#Region "private variables"
    ''' <summary>
    ''' Wired to the current EventMonitorControl's handler in Invoke. With no control attached,
    ''' raising it reaches no one.
    ''' </summary>
    Public Event OnFaceWatchlistDataChanged(ByVal matchingListId As String, ByVal serverName As String)

#End Region

    Public ReadOnly Property Image As System.Windows.Media.ImageSource Implements PluginSDK.IPluginShortcut.Image
        Get
            ' Static keeps the icon per instance across calls. A failed load leaves it Nothing, so
            ' the property returns Nothing and the next read tries again.
            Static im As System.Windows.Media.ImageSource = Nothing

            If im Is Nothing Then
                Try
                    im = BaseViewModel.BitmapToImageSource(My.Resources.multiAI_event_monitor)

                Catch ex As Exception
                    Utilities.WriteLogException(ex.Message, System.Reflection.MethodInfo.GetCurrentMethod().Name)
                End Try
            End If
            Return im
        End Get
    End Property

    Public ReadOnly Property Name As String Implements PluginSDK.IPluginShortcut.Name
        Get
            Return My.Resources.MultiAIEventMonitor
        End Get
    End Property

    Private _EventMonitor As EventMonitorControl
    Private _Control As IPluginWorkspaceControl
    Public ReadOnly Property Control As IPluginWorkspaceControl Implements PluginSDK.IPluginShortcut.Control
        Get
            Return _Control
        End Get
    End Property

    Public Sub New()

    End Sub

    <System.Runtime.InteropServices.DllImport("KERNEL32.DLL", CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall, SetLastError:=True)>
    Friend Shared Function SetProcessWorkingSetSize(pProcess As IntPtr, dwMinimumWorkingSetSize As IntPtr, dwMaximumWorkingSetSize As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("KERNEL32.DLL", CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall, SetLastError:=True)>
    Friend Shared Function GetCurrentProcess() As IntPtr
    End Function

    ''' <summary>
    ''' Handler for the control's ReleaseMemoryPlugin event. It does nothing when no control is
    ''' held, so a second call has no effect.
    ''' </summary>
    Private Sub ReleaseMemoryPluginWorkspace()
        If _EventMonitor IsNot Nothing Then
            RemoveHandler _EventMonitor.ReleaseMemoryPlugin, AddressOf ReleaseMemoryPluginWorkspace
            RemoveHandler Me.OnFaceWatchlistDataChanged, AddressOf _EventMonitor.FaceWatchlistDataChanged
            _EventMonitor.Dispose()
            _EventMonitor = Nothing
            ' Collecting and waiting for finalizers first lets the disposed control's memory be
            ' reclaimed before the working set is trimmed.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            ' Passing -1 for both sizes asks Windows to remove as many pages as possible from the
            ' process working set.
            SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
        End If
    End Sub

    Public Shared Function GetName() As String
        Return My.Resources.MultiAIEventMonitor
    End Function

    Public Function GetEventMonitorControl() As EventMonitorControl
        Return _EventMonitor
    End Function

    ''' <summary>
    ''' Entry point for watchlist updates. The event passes them on to whichever control Invoke last
    ''' wired.
    ''' </summary>
    Public Sub FaceWatchlistDataChanged(ByVal matchingListId As String, ByVal serverName As String)
        RaiseEvent OnFaceWatchlistDataChanged(matchingListId, serverName)
    End Sub


    ''' <summary>
    ''' Async Sub, so callers cannot await it. Any exception, including one after the await, is
    ''' logged by message only. Does nothing when no window controller is available.
    ''' </summary>
    Public Async Sub Invoke() Implements IPluginShortcut.Invoke
        Try
            Dim wnd = ClientPlugin.GetWindowController()
            If wnd IsNot Nothing Then
                Dim isConnected = Await ResponseWrapper.InitAIServerConnection()
                Dim currentLoginUser = ResponseWrapper.GetCurrentLoginUser()
                Dim allCameraPermission = UserPermissionUtils.GetAllCameraPermission()
                Dim allResourcePermission = UserPermissionUtils.GetAllResourcesPermission()
                ' Each workspace builds its own screen (in ASM300 only the first control does).
                Plugin.IsPluginAlreadyLoaded = False
                ' Handlers of a previous control are detached so it no longer triggers this
                ' workspace's release path or receives watchlist updates. It is not disposed here.
                If _EventMonitor IsNot Nothing Then
                    RemoveHandler _EventMonitor.ReleaseMemoryPlugin, AddressOf ReleaseMemoryPluginWorkspace
                    RemoveHandler Me.OnFaceWatchlistDataChanged, AddressOf _EventMonitor.FaceWatchlistDataChanged
                End If
                _EventMonitor = New EventMonitorControl(currentLoginUser)
                AddHandler _EventMonitor.ReleaseMemoryPlugin, AddressOf ReleaseMemoryPluginWorkspace
                AddHandler Me.OnFaceWatchlistDataChanged, AddressOf _EventMonitor.FaceWatchlistDataChanged
                wnd.OpenWorkspace(My.Resources.MultiAIEventMonitor, "", _EventMonitor, WorkspaceOptions.WorkspaceOption.AllowClose)
                ' The workspace is opened first, then a blocking OK dialog appears if no AI server
                ' client is configured.
                If RequestAPI.GetInstance().ClientAPIByServer Is Nothing OrElse RequestAPI.GetInstance().ClientAPIByServer.Count = 0 Then
                    Dim msg As MessageBoxUI = New MessageBoxUI(My.Resources.InvalidConfigAIServerMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True, Nothing)
                    msg.ShowDialog()
                End If

                ' Runs after the workspace opens, whether or not servers are configured.
                FaceMatching.Common.BridgeX86Server.StartProcess()
            End If
        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

End Class
