''' <summary>
''' Plain record of one camera event, with its metadata as a string.
''' </summary>
Public Class VCAEvent
    Public Property EventTime As DateTime
    Public Property ServerID As Long
    Public Property CameraID As String
    Public Property CameraName As String
    Public Property AlarmItemType As Integer
    Public Property Metadata As String
End Class
