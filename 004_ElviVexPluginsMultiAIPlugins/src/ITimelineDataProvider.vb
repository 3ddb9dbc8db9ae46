''' <summary>
''' Supplies timeline data for one camera: a time range, its time zone, and sequence and motion
''' event lists. Callers set CameraID, call SetTimeLineRange, and then read each list when its
''' Received event fires.
''' </summary>
Public Interface ITimelineDataProvider


#Region "Properties"
    Property CameraID As Guid
    ReadOnly Property TimeZone As TimeZoneInfo
    ReadOnly Property BeginTime As DateTime
    ReadOnly Property EndTime As DateTime
    ReadOnly Property Sequences As List(Of ITimelineEvent)
    ReadOnly Property Motions As List(Of ITimelineEvent)
#End Region
#Region "Events"
    Event MotionsReceived As EventHandler
    Event SequencesReceived As EventHandler
#End Region

    ''' <summary>
    ''' Sets the range that the BeginTime and EndTime properties report.
    ''' </summary>
    Sub SetTimeLineRange(ByVal beginDate As DateTime, ByVal endDate As DateTime)
End Interface
