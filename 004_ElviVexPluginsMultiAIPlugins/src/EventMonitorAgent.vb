Public Class EventMonitorAgent
    ''' <summary>
    ''' Created once on first use; the private constructor keeps this the only instance every caller
    ''' shares.
    ''' </summary>
    Private Shared ReadOnly _Instance As New EventMonitorAgent
    Public Shared Function GetInstance() As EventMonitorAgent
        Return _Instance
    End Function
    Public Event EventNotification As EventHandler(Of EventInfoArgs)
    Public Event ErrorNotification As EventHandler(Of EventInfoArgs)
    Private Sub New()
    End Sub
    Public Sub NotifyEvent(ByVal [event] As AlarmEvent)
        ' Does nothing without subscribers; handlers run synchronously on the caller's thread, so
        ' a handler's exception reaches this caller.
        RaiseEvent EventNotification(Me, New EventInfoArgs([event]))
    End Sub
    Public Sub NotifyError(ByVal [event] As AlarmError)
        RaiseEvent ErrorNotification(Me, New EventInfoArgs([event]))
    End Sub
    ''' <summary>
    ''' VI server events other than alarms (access control, LPR, VCA); listeners read
    ''' EventInfoArgs.ServerEventInfo.
    ''' </summary>
    Public Event ServerEventNotification As EventHandler(Of EventInfoArgs)
    Public Sub NotifyAccessControlEvent(ByVal [event] As AccessControlEvent)
        RaiseEvent ServerEventNotification(Me, New EventInfoArgs([event]))
    End Sub
    Public Sub NotifyLPREvent(ByVal [event] As Elvivex.LIB.LPREvent)
        RaiseEvent ServerEventNotification(Me, New EventInfoArgs([event]))
    End Sub
    Public Sub NotifyVCAEvent(ByVal [event] As VCAEvent)
        RaiseEvent ServerEventNotification(Me, New EventInfoArgs([event]))
    End Sub
    ''' <summary>
    ''' The live tab's rows of these events (types AccessControl, LPR, VCA) have no AI camera, alarm
    ''' condition or confirmation status, so its filters (LiveAlarms_Filter, the status filter
    ''' AlarmParam.FilterAlarmByStatus) list them always.
    ''' </summary>
    Public Shared Function IsServerEventType(eventType As Constants.SystemType) As Boolean
        Return eventType = Constants.SystemType.AccessControl OrElse eventType = Constants.SystemType.LPR OrElse eventType = Constants.SystemType.VCA
    End Function
End Class
