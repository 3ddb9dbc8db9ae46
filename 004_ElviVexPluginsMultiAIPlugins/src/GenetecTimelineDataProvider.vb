''' <summary>
''' The Genetec timeline's data for one camera: the visible range (UTC, as the timeline compares it
''' with DateTime.UtcNow), the camera's time zone, and the sequence and motion events of that range.
''' </summary>
Public Class GenetecTimelineDataProvider
    Implements ITimelineDataProvider

    Public Sub New(ByVal cameraID As Guid, ByVal timeZone As TimeZoneInfo)
        Me.CameraID = cameraID
        _TimeZone = timeZone
    End Sub

    Public Property CameraID As Guid Implements ITimelineDataProvider.CameraID
    Public ReadOnly Property TimeZone As TimeZoneInfo Implements ITimelineDataProvider.TimeZone
    Public ReadOnly Property BeginTime As DateTime Implements ITimelineDataProvider.BeginTime
    Public ReadOnly Property EndTime As DateTime Implements ITimelineDataProvider.EndTime
    Public ReadOnly Property Sequences As New List(Of ITimelineEvent) Implements ITimelineDataProvider.Sequences
    Public ReadOnly Property Motions As New List(Of ITimelineEvent) Implements ITimelineDataProvider.Motions

    Public Event MotionsReceived As EventHandler Implements ITimelineDataProvider.MotionsReceived
    Public Event SequencesReceived As EventHandler Implements ITimelineDataProvider.SequencesReceived

    Public Sub SetTimeLineRange(ByVal beginDate As DateTime, ByVal endDate As DateTime) Implements ITimelineDataProvider.SetTimeLineRange
        _BeginTime = beginDate
        _EndTime = endDate
    End Sub

End Class
