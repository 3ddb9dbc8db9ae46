''' <summary>
''' Looks up maps and the cameras associated with a map.
''' </summary>
Public Interface IMapService
    Function GetMap(ByVal mapID As Guid) As GenetecMap
    Function GetMaps() As List(Of GenetecMap)
    Function GetAssociateCamerasWithMap(ByVal mapID As Guid) As List(Of GenetecCamera)
End Interface
