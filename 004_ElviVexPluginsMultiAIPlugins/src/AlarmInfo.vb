''' <summary>
''' Holds one parsed live alarm as handed to the event monitor, with a fresh GUID as Id and several
''' type-specific text fields preset to empty strings rather than Nothing.
''' </summary>
Public Class AlarmEvent
    Public Sub New()
        Id = Guid.NewGuid.ToString
        ' Fields not set here, such as Image1Name, stay Nothing until SendLiveAlarm assigns them.
        Me.Image2Name = String.Empty
        Me.Image2Data = String.Empty
        Me.Category = String.Empty
        Me.Area = String.Empty
        Me.Other1 = String.Empty
        Me.Other2 = String.Empty
        Me.EventMatchingId = String.Empty
    End Sub
    Public Property Id As String
    Public Property ServerIPAddress As String
    Public Property EventTime As DateTime
    Public Property CameraID As String
    Public Property AlertName As String
    Public Property Image1Name As String
    Public Property Image1Data As String
    Public Property Image2Name As String
    Public Property Image2Data As String
    Public Property Category As String
    Public Property Area As String
    Public Property Other1 As String
    Public Property Other2 As String
    Public Property CameraRegisteredRecorder As String
    Public Property EventMatchingId As String
    Public Property DeviceIp As String
    Public Property DeviceMAC As String
    Public Property ChNumber As String
    Public Property FailureType As String
    Public Property ServerID As String
    Public Property AlertCode As String
    Public Property FailureMessage As String
    Public Property ConfirmedFlag As String
    Public Property Likelihood As String
    Public Property AreaName As String
    Public Property AlmAreaRatio As String
    ''' <summary>
    ''' Plate read and registered plate id of an LPR alarm.
    ''' </summary>
    Public Property PlateNumber As String
    Public Property PlateListID As String
    ''' <summary>
    ''' Reads the setting on each access, so it follows a changed preference rather than the value
    ''' at construction.
    ''' </summary>
    Public ReadOnly Property IsVisibleReceiveAllAlarm As Boolean
        Get
            Return Utilities.GetShowMultiServerLiveAlarm()
        End Get
    End Property
End Class

''' <summary>
''' Error notice passed to the event monitor; ErrorCode holds the code as text.
''' </summary>
Public Class AlarmError
    Inherits EventArgs
    Public Property ErrorCode As String
    Public Property Description As String
    Public Property ServerIPAddress As String
End Class

''' <summary>
''' Raw alarm kept in the release queue until the timer parses it.
''' </summary>
Public Class AlarmRecv
    Public Property messageID As String
    Public Property ServerIPAddress As String
    Public Property messageText As String
End Class
