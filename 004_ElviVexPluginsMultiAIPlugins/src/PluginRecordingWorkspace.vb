' Provides the shortcut that opens the multi-AI recording search workspace in the host client and
' manages the lifetime of its RecordingSearchControl. Invoke connects to the AI server and loads
' the login user and permissions. It then creates a new control, hooks its release and watchlist
' events, and opens it with the side panel hidden. When the control raises its release event, the
' workspace unhooks, disposes and drops it, then forces garbage collection and trims the process
' working set. The control field and the watchlist relay sit in the other part of this partial
' class.
Imports System.Windows.Media
Imports ElviVex.PluginSDK
Imports ElviVex.Plugins.FaceMatching.Common

Partial Public Class PluginRecordingWorkspace
    Implements IPluginShortcut

    Private _Control As IPluginWorkspaceControl

    ''' <summary>
    ''' This is a Win32 import. Calling it with -1 for both sizes asks Windows to trim the process
    ''' working set.
    ''' </summary>
    <Runtime.InteropServices.DllImport("KERNEL32.DLL", CallingConvention:=Runtime.InteropServices.CallingConvention.StdCall, SetLastError:=True)>
    Friend Shared Function SetProcessWorkingSetSize(pProcess As System.IntPtr, dwMinimumWorkingSetSize As System.IntPtr, dwMaximumWorkingSetSize As System.IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the pseudo-handle of the current process, which is passed to
    ''' SetProcessWorkingSetSize.
    ''' </summary>
    <Runtime.InteropServices.DllImport("KERNEL32.DLL", CallingConvention:=Runtime.InteropServices.CallingConvention.StdCall, SetLastError:=True)>
    Friend Shared Function GetCurrentProcess() As System.IntPtr
    End Function

    Public ReadOnly Property Image() As ImageSource Implements IPluginShortcut.Image
        Get
            ' The Static local keeps the icon across calls. If the conversion throws, result stays
            ' Nothing and the next read tries again.
            Static result As ImageSource = Nothing
            If result Is Nothing Then
                Try
                    result = BaseViewModel.BitmapToImageSource(My.Resources.multiAI_recording_search)
                Catch ex As Exception
                    Utilities.WriteLogException(ex.Message, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IPluginShortcut.Name
        Get
            Return My.Resources.MultiAIRecordingSearch
        End Get
    End Property

    Public ReadOnly Property Control() As IPluginWorkspaceControl Implements IPluginShortcut.Control
        Get
            Return _Control
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs from the control's ReleaseMemoryPlugin event. The handlers are removed before Dispose
    ''' so this instance keeps no event link to the old control.
    ''' </summary>
    Private Sub ReleaseMemoryPluginWorkspace()
        If _RecordingSearch IsNot Nothing Then
            RemoveHandler _RecordingSearch.ReleaseMemoryPlugin, AddressOf Me.ReleaseMemoryPluginWorkspace
            RemoveHandler _RecordingSearch.OnFaceWatchlistDataChanged, AddressOf Me.FaceWatchlistDataChanged
            _RecordingSearch.Dispose()
            _RecordingSearch = Nothing
            ' Collection and waiting for finalizers come before the trim, so freed memory is
            ' released before the working set shrinks.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            SetProcessWorkingSetSize(GetCurrentProcess(), New System.IntPtr(-1), New System.IntPtr(-1))
        End If
    End Sub

    Public Shared Function GetName() As String
        Return My.Resources.MultiAIRecordingSearch
    End Function

    Public Function GetRecordingSearchControl() As RecordingSearchControl
        Return _RecordingSearch
    End Function

    Public Async Sub Invoke() Implements IPluginShortcut.Invoke
        Try
            Dim controller As IApplicationWindowController = ClientPlugin.GetWindowController()
            If controller IsNot Nothing Then
                ' This is awaited first because the login user and permission loads below follow
                ' the AI server connection.
                Await ResponseWrapper.InitAIServerConnection()
                Dim userContext As String = ResponseWrapper.GetCurrentLoginUser()
                UserPermissionUtils.GetAllCameraPermission()
                UserPermissionUtils.GetAllResourcesPermission()
                ' An earlier workspace may still be open: its control stays, unhooked, so that its
                ' release no longer disposes the new one.
                If _RecordingSearch IsNot Nothing Then
                    RemoveHandler _RecordingSearch.ReleaseMemoryPlugin, AddressOf Me.ReleaseMemoryPluginWorkspace
                    RemoveHandler _RecordingSearch.OnFaceWatchlistDataChanged, AddressOf Me.FaceWatchlistDataChanged
                End If
                _RecordingSearch = New RecordingSearchControl(userContext)
                AddHandler _RecordingSearch.ReleaseMemoryPlugin, AddressOf Me.ReleaseMemoryPluginWorkspace
                AddHandler _RecordingSearch.OnFaceWatchlistDataChanged, AddressOf Me.FaceWatchlistDataChanged
                controller.OpenWorkspace(My.Resources.MultiAIRecordingSearch, String.Empty, _RecordingSearch, WorkspaceOptions.WorkspaceOption.HideSidePanel)
                ' The workspace is still opened when no AI server client exists; the user then
                ' sees a modal notice.
                If RequestAPI.GetInstance().ClientAPIByServer Is Nothing OrElse RequestAPI.GetInstance().ClientAPIByServer.Count = 0 Then
                    Dim messageAIServerConfig As New MessageBoxUI(My.Resources.InvalidConfigAIServerMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True, Nothing)
                    messageAIServerConfig.ShowDialog()
                End If
                ' Started last, after the workspace is shown, on every invoke that reaches this
                ' point.
                BridgeX86Server.StartProcess()
            End If
        Catch ex As Exception
            ' Invoke is an Async Sub, so any failure is logged here rather than passed to the
            ' caller.
            Utilities.WriteLogException(ex.Message, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

End Class
