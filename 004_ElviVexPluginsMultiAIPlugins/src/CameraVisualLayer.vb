''' <summary>
''' The map layer of this plug-in's camera views. It holds
''' the views MapVisualBuilder makes for the map it was created for, and resizes them.
''' </summary>
Public Class CameraVisualLayer
    Inherits Genetec.Sdk.Workspace.Maps.MapLayer

    ''' <summary>
    ''' The camera views of the current map; a new layer (a new map) starts an empty list.
    ''' </summary>
    Friend Shared ReadOnly Views As New List(Of MapVisualView)
    Private ReadOnly _Workspace As Genetec.Sdk.Workspace.Workspace

    Public Sub New(ByVal workspace As Genetec.Sdk.Workspace.Workspace)
        _Workspace = workspace
        Views.Clear()
    End Sub

    ''' <summary>
    ''' Runs the action on the UI thread, where map views are made and changed.
    ''' </summary>
    Public Shared Sub Invoke(ByVal action As Action)
        Application.Current.Dispatcher.Invoke(action)
    End Sub

    Public Sub OnReSizeCameraView(ByVal size As ViewSize)
        Invoke(Sub()
                   For Each view In Views
                       view.RenderSize = size
                   Next
               End Sub)
    End Sub

End Class
