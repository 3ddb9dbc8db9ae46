''' <summary>
''' One facility map offered in the camera pickers' map list: its id and name and the cameras
''' placed on it (AIPluginViewModel.GetAllMapLocationFromASM fills it; MapContainer shows them).
''' </summary>
Public Class MapItemViewModel
    Implements IDisposable

    Public Property Name As String
    Public Property MapItemID As String
    Public Property CameraItems As List(Of MapCameraItem) = New List(Of MapCameraItem)()

    Public Sub Dispose() Implements IDisposable.Dispose
        If CameraItems IsNot Nothing Then
            CameraItems.Clear()
        End If
    End Sub
End Class
