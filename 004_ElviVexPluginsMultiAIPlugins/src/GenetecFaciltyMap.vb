''' <summary>
''' Data holder for one map item: its own, layer, camera and cluster GUIDs, an optional map GUID,
''' clustered count, position, Z order and rotation.
''' </summary>
Public Class GenetecFaciltyMap
    Public Property ID As Guid
    Public Property LayerID As Guid
    Public Property CameraID As Guid
    Public Property MapID As Guid?
    Public Property ClusterID As Guid
    Public Property ClusteredActiveItems As Integer
    Public Property Longitude As Double
    Public Property Latitude As Double
    Public Property Altitude As Double
    Public Property ZIndex As Integer
    Public Property Rotation As Double
End Class
