' Hosts a map control with its send-to-tiles, navigation, presets, smart-click and zoom overlays
' hidden. It relays camera check events from the recording workspace page as its own event, keyed
' by the lowercased camera GUID string. Before use, the map must be initialized with a workspace,
' which is either passed in or taken from a CameraSearchViewModel DataContext. Mouse move and
' mouse leave raise a flag that tells a host when to stop or resume scrolling.
Imports System.Windows.Input

Public Class GenetecMapContainer
#Region "declare event"

    Public Event OnHandleCameraItemChecked(ByVal cameraId As String, ByVal status As Boolean)
    Public Event OnHandlePreviewMouseWheel(ByVal isStopSroll As Boolean)

#End Region
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        GenetecMapControl.IsSendToTilesControlVisible = False
        GenetecMapControl.IsNavigationControlVisible = False
        GenetecMapControl.IsPresetsControlVisible = False
        GenetecMapControl.IsSmartClickControlVisible = False
        GenetecMapControl.IsZoomControlVisible = False
        ' The handler is attached to a shared event, so that event keeps a reference to this
        ' control; the handler is not removed anywhere here.
        AddHandler GenetecRecordingWorkspacePage.CameraChecked, AddressOf OnMapCameraChecked

    End Sub

    Private Sub OnMapCameraChecked(sender As Object, e As MapCameraEventArgs)
        ' Lowercasing the GUID text gives listeners one casing to compare camera IDs against.
        RaiseEvent OnHandleCameraItemChecked(e.CameraGuid.ToString.ToLower(), e.IsChecked)
    End Sub

    Public Sub Initialize()
        ' DirectCast throws unless the DataContext is a CameraSearchViewModel, so the DataContext
        ' must be set before this overload is called.
        Dim ctx As CameraSearchViewModel = DirectCast(Me.DataContext, CameraSearchViewModel)
        GenetecMapControl.Initialize(ctx.Workspace)
    End Sub

    Public Sub Initialize(workspace As Genetec.Sdk.Workspace.Workspace)
        GenetecMapControl.Initialize(workspace)
    End Sub

    Public Sub SetMapCenter()
        Dim x As New Genetec.Sdk.GeoCoordinate(45.478875, -73.761515)
        GenetecMapControl.ForceCenter(x)
    End Sub

    Private Sub GenetecMapControl_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Listeners receive False while the pointer moves over the control and True once it
        ' leaves.
        RaiseEvent OnHandlePreviewMouseWheel(False)
        ' The event is marked handled only when the map has not captured the mouse, so routing
        ' continues during a drag that the map owns.
        If Not GenetecMapControl.IsMouseCaptured Then
            e.Handled = True
        End If
    End Sub

    Private Sub GenetecMapControl_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        RaiseEvent OnHandlePreviewMouseWheel(True)
        If Not GenetecMapControl.IsMouseCaptured Then
            e.Handled = True
        End If
    End Sub
End Class
