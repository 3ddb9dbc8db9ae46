' Supplies a camera visual layer for maps. Each CreateLayers call builds a new CameraVisualLayer
' from the workspace and keeps it, and OnReSizeCameraView passes later resize notices on to that
' most recent layer.
Imports Genetec.Sdk
Imports Genetec.Sdk.Plugin
Imports Genetec.Sdk.Queries
Imports Genetec.Sdk.Workspace.Maps
Imports Genetec.Sdk.Workspace.Components
Imports System.Windows



Public NotInheritable Class MapVisualLayerBuilder
    Inherits MapLayerBuilder

    ''' <summary>
    ''' Holds only the layer from the latest CreateLayers call, and stays Nothing until the first
    ''' call.
    ''' </summary>
    Private VisualLayer As CameraVisualLayer
#Region "Private fields"
#End Region

#Region "Public properties"
    Public Shared ReadOnly Identifier = New Guid("380DECB3-1465-4810-8785-C89E7436D034")

#End Region

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Camera Visual Layer Builder"
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueId() As Guid
        Get
            ' Returns the shared Identifier, so every instance reports the same id.
            Return Identifier
        End Get
    End Property

    Public Overrides Function CreateLayers(context As MapContext) As System.Collections.Generic.IList(Of MapLayer)
        VisualLayer = New CameraVisualLayer(Me.Workspace)
        Dim layers As New List(Of MapLayer)()
        layers.Add(VisualLayer)
        Return layers

    End Function
    Public Sub OnReSizeCameraView(size As ViewSize)
        ' Ignores resizes that arrive before any layer has been created.
        If (VisualLayer IsNot Nothing) Then
            VisualLayer.OnReSizeCameraView(size)
        End If

    End Sub
    Public Overrides Function IsSupported(context As MapContext) As Boolean
        ' Accepts every map context, so this layer is offered for all maps.
        Return True
    End Function


End Class
