' Hosts the recording search page in the workspace. Initialize stores the plugin settings and
' static SDK references, opens the AI server connection, builds the RecordingSearchControl view
' and registers the map visual components. Map builders are registered while this page is active
' and unregistered when the user moves to a page whose name lacks the plugin name, which is
' tracked through ActivePageChanged. Shared events let other code push camera selections and view
' sizes to the map builders through HandleSupportedCameraChecked and HandleResizeCameraView, which
' turn an integer size into a ViewSize. When the view raises ReleaseMemoryPlugin, or on Dispose,
' everything is unregistered, the view is disposed, the bridge process is stopped and memory is
' reclaimed.
Imports Genetec.Sdk.Workspace.Components
Imports Genetec.Sdk.Workspace.Monitors
Imports Genetec.Sdk.Workspace.Pages
Imports ElviVex.Plugins.FaceMatching.Common

<Page(GetType(GenetecRecordingWorkspacePageDescriptor))>
Public Class GenetecRecordingWorkspacePage
    Inherits Page
    Implements IDisposable


    ''' <summary>
    ''' Created in RegisterMapVisualBuilder and set back to Nothing by UnRegisterMapVisualBuilder,
    ''' so Nothing means the builders are not currently registered.
    ''' </summary>
    Private _MapVisualBuilder As MapVisualBuilder
    Private _MapVisualLayerBuilder As MapVisualLayerBuilder
    ''' <summary>
    ''' These events are Shared, so handlers added from any instance hear raises made through any
    ''' instance. That is why every AddHandler in RegisterMapVisualBuilder has a matching
    ''' RemoveHandler in UnRegisterMapVisualBuilder.
    ''' </summary>
    Public Shared Event CameraChecked As EventHandler(Of MapCameraEventArgs)
    Public Shared Event SupportedCameraChecked(cameras As Generic.List(Of MapCameraEventArgs), size As ViewSize)
    Public Shared Event ResizeCameraView(size As ViewSize)

    ''' <summary>
    ''' Win32 call used at the end of ReleaseMemoryPluginWorkspace to trim the process working set
    ''' after garbage collection.
    ''' </summary>
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (hProcess As IntPtr, dwMinimumWorkingSetSize As IntPtr, dwMaximumWorkingSetSize As IntPtr) As Integer

    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' The settings are built from the role configuration read through GenetecService and
        ' stored on the RequestAPI instance returned by GetInstance, where other classes can reach
        ' them.
        RequestAPI.GetInstance().GenetecPluginSetting = New GenetecPluginSetting(Me.Workspace.Sdk, New GenetecService(Me.Workspace.Sdk).GetRoleConfig())
        ResponseWrapper.InitAIServerConnection()
        RegisterMapVisualBuilder()
        ' Lets the page re-register or unregister the map builders as the user moves onto or away
        ' from it.
        AddHandler Workspace.ActiveMonitor.ActivePageChanged, AddressOf OnActivePageChanged
        ' These static fields give the player, download and export classes the workspace and SDK
        ' engine without passing them through constructors.
        GenetecVideoPlayer._Workspace = Workspace
        GenetecDownloadTask._SdkEngine = Workspace.Sdk
        GenetecExportClipViewModel._SdkEngine = Workspace.Sdk
        Me.View = New RecordingSearchControl(Me.Workspace)
        ' The view can ask the page to tear itself down through this event. The handler is removed
        ' again in ReleaseMemoryPluginWorkspace.
        AddHandler CType(Me.View, RecordingSearchControl).ReleaseMemoryPlugin, AddressOf ReleaseMemoryPluginWorkspace

    End Sub

    Private Sub OnActivePageChanged(sender As Object, e As ActivePageChangedEventArgs)
        Dim pageName As String = My.Resources.PluginName
        ' A change where either page is missing is ignored. Pages are matched by a substring of
        ' the plugin name, so moving between two plugin pages, or between two other pages, does
        ' nothing. Leaving this page for a page without the name unregisters the builders, and the
        ' reverse registers them.
        If e.OldPage IsNot Nothing AndAlso
                e.NewPage IsNot Nothing Then
            If e.OldPage.Name.Contains(pageName) AndAlso Not (e.NewPage.Name.Contains(pageName)) Then
                UnRegisterMapVisualBuilder()
            ElseIf Not (e.OldPage.Name.Contains(pageName)) AndAlso e.NewPage.Name.Contains(pageName) Then
                RegisterMapVisualBuilder()
            End If
        End If
    End Sub

    Private Sub RegisterMapVisualBuilder()
        Try

            _MapVisualLayerBuilder = New MapVisualLayerBuilder()
            _MapVisualLayerBuilder.Initialize(Workspace)
            Workspace.Components.Register(_MapVisualLayerBuilder)

            _MapVisualBuilder = New MapVisualBuilder()
            _MapVisualBuilder.Initialize(Workspace)
            AddHandler _MapVisualBuilder.CameraChecked, AddressOf OnMapCameraChecked
            ' Connects the shared page events to this particular builder instance. Without the
            ' matching RemoveHandler, a replaced builder would keep receiving camera selections
            ' and resize requests.
            AddHandler GenetecRecordingWorkspacePage.SupportedCameraChecked, AddressOf _MapVisualBuilder.OnHandleSupportedCameraChecked
            AddHandler GenetecRecordingWorkspacePage.ResizeCameraView, AddressOf _MapVisualLayerBuilder.OnReSizeCameraView
            Workspace.Components.Register(_MapVisualBuilder)

        Catch ex As Exception
            ' Errors are logged with the method name and not rethrown, so page initialization and
            ' page switching continue.
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Private Sub UnRegisterMapVisualBuilder()
        Try
            ' Each builder is checked for Nothing on its own, so a call made twice, or before any
            ' registration, does nothing.
            If Me._MapVisualLayerBuilder IsNot Nothing Then
                Workspace.Components.Unregister(_MapVisualLayerBuilder)
                RemoveHandler GenetecRecordingWorkspacePage.ResizeCameraView, AddressOf _MapVisualLayerBuilder.OnReSizeCameraView
                _MapVisualLayerBuilder = Nothing
            End If

            If Me._MapVisualBuilder IsNot Nothing Then
                Workspace.Components.Unregister(_MapVisualBuilder)
                RemoveHandler _MapVisualBuilder.CameraChecked, AddressOf OnMapCameraChecked
                RemoveHandler GenetecRecordingWorkspacePage.SupportedCameraChecked, AddressOf _MapVisualBuilder.OnHandleSupportedCameraChecked
                _MapVisualBuilder = Nothing
            End If

        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Re-raises the builder's event as the page's shared CameraChecked event, with the page as
    ''' sender.
    ''' </summary>
    Private Sub OnMapCameraChecked(sender As Object, e As MapCameraEventArgs)
        RaiseEvent CameraChecked(Me, e)
    End Sub

    ''' <summary>
    ''' Gives other code a way to push supported cameras to the map builder through the shared
    ''' event. No handler runs unless a builder is registered.
    ''' </summary>
    Public Shared Sub HandleSupportedCameraChecked(mapCameras As Generic.List(Of MapCameraEventArgs), size As Integer)
        RaiseEvent SupportedCameraChecked(mapCameras, ConvertSize(size))
    End Sub
    ''' <summary>
    ''' Maps 0, 1 and 2 to Size16, Size32 and Size48. Any other value, such as -1 or 5, falls back
    ''' to Size32.
    ''' </summary>
    Private Shared Function ConvertSize(size As Integer) As ViewSize
        Dim convertedSize As ViewSize = ViewSize.Size32
        Select Case size
            Case 0
                convertedSize = ViewSize.Size16
            Case 1
                convertedSize = ViewSize.Size32
            Case 2
                convertedSize = ViewSize.Size48
            Case Else
                convertedSize = ViewSize.Size32
        End Select
        Return convertedSize

    End Function
    ''' <summary>
    ''' Resizes the map camera views through the layer builder's handler, and only while a layer
    ''' builder is registered.
    ''' </summary>
    Public Shared Sub HandleResizeCameraView(size As Integer)
        RaiseEvent ResizeCameraView(ConvertSize(size))
    End Sub

    ''' <summary>
    ''' Teardown order: unregister the builders, stop following page changes, dispose and drop the
    ''' view, stop the bridge process, then force a full collection and trim memory. The view check
    ''' needs an exact type match, so a subclass of RecordingSearchControl is left in place.
    ''' </summary>
    Private Sub ReleaseMemoryPluginWorkspace()
        UnRegisterMapVisualBuilder()
        If Workspace IsNot Nothing Then
            RemoveHandler Workspace.ActiveMonitor.ActivePageChanged, AddressOf OnActivePageChanged
        End If
        If View IsNot Nothing AndAlso
            Me.View.GetType() Is GetType(RecordingSearchControl) Then
            RemoveHandler CType(View, RecordingSearchControl).ReleaseMemoryPlugin, AddressOf ReleaseMemoryPluginWorkspace
            CType(View, RecordingSearchControl).Dispose()
            View = Nothing
        End If
        BridgeX86Server.StopProcess()
        BridgeX86Server.Abort()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Passing -1 for both sizes asks Windows to trim the working set, which releases the pages
        ' freed by the preceding collection.
        SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess.Handle, New IntPtr(-1), New IntPtr(-1))

    End Sub


#Region "IDisposable Members"
    ' Flag: Has Dispose already been called?
    Dim _Disposed As Boolean = False


    ' Protected implementation of Dispose pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' This guard makes the release sequence run at most once. Dispose() passes True, so the
        ' release runs on the first call.
        If Not Me._Disposed Then
            If disposing Then
                ' Free any other managed objects here.
                ReleaseMemoryPluginWorkspace()
            End If
        End If
        Me._Disposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
