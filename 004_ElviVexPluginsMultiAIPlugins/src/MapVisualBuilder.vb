' Builds the map views for camera map objects in one of two modes, chosen by the shared
' SetMapPointerImg flag. In pointer mode, every camera gets a view, but only the camera linked to
' SetMapCameraID gets a nonzero size. Otherwise, each view takes its checked state from
' _MapCameras and its size from _ViewSize. These views are subscribed and kept in _CameraVisuals,
' and their CameraChecked events are re-raised as the builder's own.
' OnHandleSupportedCameraChecked turns pointer mode off, stores the list and size for later
' CreateViews calls, and pushes checked states onto views that already exist.
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.Threading.Tasks
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Workspace
Imports Genetec.Sdk.Workspace.Components
Imports Genetec.Sdk.Workspace.Maps
Imports Genetec.Sdk.Entities.Maps

Public NotInheritable Class MapVisualBuilder
    Inherits Genetec.Sdk.Workspace.Components.MapObjectViewBuilder.MapObjectViewBuilder
    ''' <summary>
    ''' Shared by every builder instance, so setting it affects all of them.
    ''' </summary>
    Private Shared _SetMapPointerImg As Boolean
    Private Shared _SetMapCameraID As Guid

    Public Shared Property SetMapPointerImg() As Boolean
        Get
            Return _SetMapPointerImg
        End Get
        Set(ByVal value As Boolean)
            _SetMapPointerImg = value
        End Set
    End Property

    Public Shared Property SetMapCameraID() As Guid
        Get
            Return _SetMapCameraID
        End Get
        Set(ByVal value As Guid)
            _SetMapCameraID = value
        End Set
    End Property

    ''' <summary>
    ''' Returned, cast to Guid, by UniqueId.
    ''' </summary>
    Public Shared ReadOnly Identifier As Object = New Guid("BF82E3EE-4EBD-4289-B6D9-D16745734D46")
    Public Sub New()
    End Sub

    Public Event CameraChecked As EventHandler(Of MapCameraEventArgs)
    ''' <summary>
    ''' Views from the latest non-pointer CreateViews call, searched by CameraID in
    ''' OnHandleSupportedCameraChecked.
    ''' </summary>
    Private _CameraVisuals As List(Of MapVisualView) = New List(Of MapVisualView)()
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Camera Visual Layer"
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueId() As Guid
        Get
            Return CType(Identifier, Guid)
        End Get
    End Property

    Public Overrides ReadOnly Property Priority() As Integer
        Get
            Return -2
        End Get
    End Property

    Public Overrides Function CreateViews(ByVal mapObjects As IEnumerable(Of MapObject), ByVal context As MapContext) As IEnumerable(Of IMapObjectView)
        Dim views As List(Of IMapObjectView) = New List(Of IMapObjectView)()
        ' Clearing here means only views from this call can be updated later; pointer mode adds
        ' none back.
        _CameraVisuals.Clear()

        CameraVisualLayer.Invoke(Sub()
                                     If SetMapPointerImg = True Then
                                         ' A For Each variable with a declared type converts each
                                         ' MapObject to CameraMapObject, so an object of another
                                         ' type raises InvalidCastException.
                                         For Each movingObject As CameraMapObject In mapObjects
                                             Dim mapVisualView As MapVisualView

                                             ' Example: for three cameras where the second is
                                             ' linked to SetMapCameraID, the sizes become 0, 32,
                                             ' 0.
                                             If movingObject.LinkedEntity = SetMapCameraID Then
                                                 mapVisualView = New MapVisualView(Workspace, movingObject, False, True)
                                                 mapVisualView.RenderSize = 32
                                             Else
                                                 mapVisualView = New MapVisualView(Workspace, movingObject, False, True)
                                                 mapVisualView.RenderSize = 0
                                             End If
                                             views.Add(mapVisualView)
                                         Next
                                     Else
                                         For Each movingObject As CameraMapObject In mapObjects
                                             ' Find returns Nothing when no entry matches, and the
                                             ' first match when the Guid is listed twice.
                                             Dim mapCamera As MapCameraEventArgs = _MapCameras.Find(Function(x) x.CameraGuid = movingObject.LinkedEntity)

                                             Dim mapVisualView As MapVisualView
                                             If mapCamera IsNot Nothing Then
                                                 ' This branch runs only when SetMapPointerImg is
                                                 ' False, so the IIf yields False.
                                                 mapVisualView = New MapVisualView(Workspace, movingObject, mapCamera.IsChecked, IIf(SetMapPointerImg = True, True, False))
                                             Else
                                                 ' Cameras absent from _MapCameras start unchecked.
                                                 mapVisualView = New MapVisualView(Workspace, movingObject, False, IIf(SetMapPointerImg = True, True, False))
                                             End If
                                             If mapVisualView IsNot Nothing Then
                                                 mapVisualView.RenderSize = _ViewSize
                                                 ' Lets a view's check reach the builder's
                                                 ' subscribers through OnMapCameraChecked.
                                                 AddHandler mapVisualView.CameraChecked, AddressOf OnMapCameraChecked
                                                 views.Add(mapVisualView)
                                                 _CameraVisuals.Add(mapVisualView)
                                             End If
                                         Next
                                     End If
                                 End Sub)
        Return views
    End Function

    ''' <summary>
    ''' Re-raises with the builder as sender and the view's own args object.
    ''' </summary>
    Private Sub OnMapCameraChecked(ByVal sender As Object, ByVal e As MapCameraEventArgs)
        RaiseEvent CameraChecked(Me, e)
    End Sub
    ''' <summary>
    ''' Replaced as a whole by OnHandleSupportedCameraChecked; empty by default, so cameras start
    ''' unchecked.
    ''' </summary>
    Private _MapCameras As List(Of MapCameraEventArgs) = New List(Of MapCameraEventArgs)()
    Private _ViewSize As ViewSize = ViewSize.Size32

    ''' <summary>
    ''' As an Async Sub, the caller resumes at the Await and cannot wait for the update to finish.
    ''' </summary>
    Public Async Sub OnHandleSupportedCameraChecked(ByVal mapCameras As List(Of MapCameraEventArgs), ByVal size As ViewSize)
        ' Makes the next CreateViews use the stored list and size instead of pointer mode.
        SetMapPointerImg = False
        ' Stores the caller's list reference, so later changes the caller makes to it show up in
        ' CreateViews.
        _MapCameras = mapCameras
        _ViewSize = size
        Await Task.Run(Sub()
                           While _CameraVisuals.Count = 0
                               Task.Delay(50)
                               Exit While
                           End While

                           ' Runs on a thread pool thread, and entries with no view matching their
                           ' CameraGuid are skipped.
                           For Each mapCamera In mapCameras
                               Dim mapVisualView As MapVisualView = _CameraVisuals.Find(Function(x) x.CameraID = mapCamera.CameraGuid)
                               If mapVisualView IsNot Nothing Then
                                   mapVisualView.Checked = mapCamera.IsChecked
                                   ' Called after setting Checked so the view can announce its new
                                   ' state.
                                   mapVisualView.OnMapCameraChecked()
                               End If
                           Next
                       End Sub)

    End Sub
End Class
