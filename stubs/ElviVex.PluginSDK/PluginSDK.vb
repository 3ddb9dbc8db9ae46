' Stand-in for the VI client SDK (ElviVex.PluginSDK): the base class of a VI client plug-in and the
' host services it reaches. The VI client program and its SDK can't be had here. Written from the
' plug-in's call sites only (VI_MultiAIPlugins, PluginEventMonitorWorkspace, PluginRecordingWorkspace,
' VIPlayBackWindow, VICameraLiveWindow, AccessControlEventViewModel, LPREventSearchViewModel,
' VCAEventSearchViewModel, Utilities' VI lookups). The host program (or a test) hands its window controller and data store
' over with ClientPlugin.SetHost; nothing here is fixed.
Imports System.Windows.Media
Imports Elvivex.LIB

Namespace ElviVex.PluginSDK

    ''' <summary>
    ''' A VI client plug-in. The host creates it, reads its properties, invokes its shortcuts and menu
    ''' items, and calls HandleServerEvent for the event types it subscribes to.
    ''' </summary>
    Public MustInherit Class ClientPlugin
        Private Shared _WindowController As IApplicationWindowController
        Private Shared _DataStore As DataStore

        Public MustOverride ReadOnly Property PluginID As Guid
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property Version As String
        Public MustOverride ReadOnly Property MenuItems As List(Of IPluginMenuItem)
        Public MustOverride ReadOnly Property Shortcuts As List(Of IPluginShortcut)
        Public MustOverride ReadOnly Property SubscribedEventTypes As List(Of ServerEventItem.EventType)
        Public MustOverride ReadOnly Property RecordedVideoActions As List(Of IVideoAction)
        Public MustOverride Sub HandleServerEvent(seiEx As ServerEventItemExtended)

        ''' <summary>Set by the host when it loads its plug-ins.</summary>
        Public Shared Sub SetHost(windowController As IApplicationWindowController, dataStore As DataStore)
            _WindowController = windowController
            _DataStore = dataStore
        End Sub

        Public Shared Function GetWindowController() As IApplicationWindowController
            Return _WindowController
        End Function

        Public Shared Function GetDataStore() As DataStore
            Return _DataStore
        End Function
    End Class

    ''' <summary>The host's main window, where plug-ins open their workspaces.</summary>
    Public Interface IApplicationWindowController
        Sub OpenWorkspace(title As String, description As String, content As Object, options As WorkspaceOptions.WorkspaceOption)
    End Interface

    ''' <summary>A window controller that keeps the workspaces opened in it, in order.</summary>
    Public Class ApplicationWindowController
        Implements IApplicationWindowController

        Public ReadOnly Property Workspaces As New List(Of Tuple(Of String, Object, WorkspaceOptions.WorkspaceOption))

        Public Sub OpenWorkspace(title As String, description As String, content As Object, options As WorkspaceOptions.WorkspaceOption) Implements IApplicationWindowController.OpenWorkspace
            Workspaces.Add(Tuple.Create(title, content, options))
        End Sub
    End Class

    Public Class WorkspaceOptions
        Public Enum WorkspaceOption
            AllowClose
            HideSidePanel
            Tab
        End Enum
    End Class

    ''' <summary>
    ''' The host's store of plates, camera frames, access-control photos and cameras: it holds what the
    ''' host (or a test) puts in it.
    ''' </summary>
    Public Class DataStore
        ''' <summary>Plates and plate groups by server (environment) ID.</summary>
        Public ReadOnly Property LPRPlates As New Dictionary(Of Integer, List(Of LPRPlate))
        Public ReadOnly Property LPRPlateGroups As New Dictionary(Of Integer, List(Of LPRPlateGroup))
        ''' <summary>Recorded frames by camera ID and time.</summary>
        Public ReadOnly Property CameraImages As New Dictionary(Of Integer, SortedList(Of DateTime, Byte()))
        ''' <summary>Customer photos by access-control camera ID and customer ID.</summary>
        Public ReadOnly Property CustomerPhotos As New Dictionary(Of Tuple(Of Integer, Integer), Byte())
        Public ReadOnly Property LibCameras As New List(Of LibCamera)

        Public Function GetLPRPlates(serverId As Integer) As List(Of LPRPlate)
            Dim plates As List(Of LPRPlate) = Nothing
            Return If(LPRPlates.TryGetValue(serverId, plates), plates, New List(Of LPRPlate))
        End Function

        Public Function GetLPRPlateGroups(serverId As Integer) As List(Of LPRPlateGroup)
            Dim groups As List(Of LPRPlateGroup) = Nothing
            Return If(LPRPlateGroups.TryGetValue(serverId, groups), groups, New List(Of LPRPlateGroup))
        End Function

        ''' <summary>The last frame recorded at or before the time, or Nothing.</summary>
        Public Function GetCameraImageByTime(cameraId As Integer, time As DateTime) As Byte()
            Dim frames As SortedList(Of DateTime, Byte()) = Nothing
            If Not CameraImages.TryGetValue(cameraId, frames) Then Return Nothing
            Return frames.Where(Function(f) f.Key <= time).Select(Function(f) f.Value).LastOrDefault()
        End Function

        Public Function GetAccessControlCustomerPhoto(cameraId As Integer, customerId As Integer) As Byte()
            Dim photo As Byte() = Nothing
            CustomerPhotos.TryGetValue(Tuple.Create(cameraId, customerId), photo)
            Return photo
        End Function

        Public Function GetLibCameras() As List(Of LibCamera)
            Return LibCameras
        End Function

        ''' <summary>The LPR events the host raised, each with the detail it keeps (frames, owner).</summary>
        Public ReadOnly Property LPREvents As New List(Of LPREvent)

        ''' <summary>The host's detail of the server's LPR event, or Nothing.</summary>
        Public Function GetLPREvent(serverId As Integer, eventId As Integer) As LPREvent
            Return LPREvents.FirstOrDefault(Function(e) e.ServerId = serverId AndAlso e.Id = eventId)
        End Function
    End Class

    Public Interface IPluginMenuItem
    End Interface

    Public Enum PluginMenuType
        Administration
    End Enum

    ''' <summary>A menu entry the plug-in adds to the host's menu (a WPF MenuItem).</summary>
    Public Class PluginMenuItem
        Inherits System.Windows.Controls.MenuItem
        Implements IPluginMenuItem

        Public Sub New(id As Integer, header As String, menuType As PluginMenuType, parent As IPluginMenuItem, order As Integer)
            Me.Id = id
            Me.Header = header
            Me.MenuType = menuType
            Me.ParentItem = parent
            Me.Order = order
        End Sub

        Public ReadOnly Property Id As Integer
        Public ReadOnly Property MenuType As PluginMenuType
        Public ReadOnly Property ParentItem As IPluginMenuItem
        Public ReadOnly Property Order As Integer
    End Class

    ''' <summary>A shortcut the host lists; Invoke opens the plug-in's workspace.</summary>
    Public Interface IPluginShortcut
        ReadOnly Property Image As ImageSource
        ReadOnly Property Name As String
        ReadOnly Property Control As IPluginWorkspaceControl
        Sub Invoke()
    End Interface

    Public Interface IPluginWorkspaceControl
    End Interface

    ''' <summary>An action the host offers on recorded video of the given cameras.</summary>
    Public Interface IVideoAction
        Inherits IDisposable
        ReadOnly Property Image As ImageSource
        ReadOnly Property Name As String
        Sub Invoke(cameras As List(Of Integer), Optional targetDateTime As DateTime = Nothing)
    End Interface

    Public Interface IRecordedVideoController
    End Interface

    Public Interface IRecordedVideoStatus
    End Interface

    Public Interface ILiveVideoController
    End Interface

End Namespace
