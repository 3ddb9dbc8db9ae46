' Plain property record of one access-control event; the imported namespace supplies the EventType
' used for AlarmItemType.
Imports Elvivex.LIB.ServerEventItem

Public Class AccessControlEvent
    Public Property EventTime As DateTime
    Public Property EventId As String
    Public Property EventName As String
    Public Property ServerId As Long
    Public Property CameraId As String
    Public Property AlarmItemType As EventType
    Public Property CustomerID As String
    Public Property DoorOrDevice As String
    Public Property Detail As String
End Class
