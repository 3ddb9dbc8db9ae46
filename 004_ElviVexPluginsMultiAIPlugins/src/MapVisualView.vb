''' <summary>
''' One camera on the Genetec map: the camera icon (or the map pointer in single-camera mode),
''' sized by RenderSize (0 hides it). A click toggles Checked and raises CameraChecked.
''' </summary>
Public Class MapVisualView
    Inherits Grid
    Implements Genetec.Sdk.Workspace.Maps.IMapObjectView

    Public Event CameraChecked As EventHandler(Of MapCameraEventArgs)
    Private ReadOnly _Workspace As Genetec.Sdk.Workspace.Workspace

    Public Sub New(ByVal workspace As Genetec.Sdk.Workspace.Workspace, ByVal mapObject As Genetec.Sdk.Entities.Maps.CameraMapObject, ByVal checked As Boolean, ByVal pointerImg As Boolean)
        _Workspace = workspace
        CameraID = mapObject.LinkedEntity
        Me.Checked = checked
        Children.Add(New Image With {.Source = New BitmapImage(New Uri(If(pointerImg, AppConstant.GenetecMapPointerIconPath, AppConstant.GenetecCameraIconPath)))})
        AddHandler MouseLeftButtonUp, Sub()
                                          Me.Checked = Not Me.Checked
                                          OnMapCameraChecked()
                                      End Sub
        CameraVisualLayer.Views.Add(Me)
    End Sub

    Public ReadOnly Property CameraID As Guid
    Public Property Checked As Boolean
    Private _RenderSize As Integer

    ''' <summary>
    ''' Width and height of the view in pixels (a ViewSize value); 0 hides it.
    ''' </summary>
    Public Shadows Property RenderSize As Integer
        Get
            Return _RenderSize
        End Get
        Set(value As Integer)
            _RenderSize = value
            Width = value
            Height = value
        End Set
    End Property

    Public Sub OnMapCameraChecked()
        RaiseEvent CameraChecked(Me, New MapCameraEventArgs With {.CameraGuid = CameraID, .IsChecked = Checked})
    End Sub

End Class
