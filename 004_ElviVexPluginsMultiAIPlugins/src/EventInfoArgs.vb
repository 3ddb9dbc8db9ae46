''' <summary>
''' Each constructor sets only one property; the others keep their default, so listeners read
''' EventInfo for EventNotification, ErrorInfo for ErrorNotification and ServerEventInfo for
''' ServerEventNotification.
''' </summary>
Public Class EventInfoArgs
    Inherits EventArgs
    Private _EventInfo As AlarmEvent
    Private _ErrorInfo As AlarmError
    Public Property EventInfo() As AlarmEvent
        Get
            Return _EventInfo
        End Get
        Set(ByVal value As AlarmEvent)
            _EventInfo = value
        End Set
    End Property
    Public Property ErrorInfo() As AlarmError
        Get
            Return _ErrorInfo
        End Get
        Set(ByVal value As AlarmError)
            _ErrorInfo = value
        End Set
    End Property
    Public Sub New(ByVal [event] As AlarmEvent)
        EventInfo = [event]
    End Sub
    Public Sub New(ByVal [event] As AlarmError)
        ErrorInfo = [event]
    End Sub
    Public Property ServerEventInfo As Object
    Public Sub New(ByVal serverEvent As Object)
        ServerEventInfo = serverEvent
    End Sub
End Class
