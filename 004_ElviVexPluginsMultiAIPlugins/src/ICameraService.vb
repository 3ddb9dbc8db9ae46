''' <summary>
''' Looks up one camera by its Guid, or lists all cameras.
''' </summary>
Public Interface ICameraService
    Function GetCamera(ByVal cameraID As Guid) As GenetecCamera
    Function GetCameras() As List(Of GenetecCamera)


End Interface
