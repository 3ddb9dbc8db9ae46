' Receives live alarm notifications from the native MediaControl library on a listening port and
' turns them into alarm or error objects for the event monitor. The native code calls
' OnAlarmReceived with a key=value message text. System-error IDs become AlarmError objects at
' once, while detection alarms are de-duplicated by text and queued. A one-second timer takes one
' queued alarm per tick, filters it by server address, parses its fields with regexes and hands
' the result to EventMonitorAgent on a task. The queue and the de-duplication list are shared by
' the native callback thread and the timer thread through _AlarmLock, and the constructor starts
' the timer before the listener.
Imports System.Windows
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Timers
Imports System.Threading
Imports System.Runtime.InteropServices

Class ASM300EventListenner
    Implements IDisposable
    Private Const MediaControl = "MediaControl.dll"

    ''' <summary>
    ''' Kept in fields so the delegates stay reachable while the native library holds their function
    ''' pointers; a delegate passed only as a call argument could be garbage-collected while
    ''' callbacks are still arriving.
    ''' </summary>
    Private LiveEventNotify As LiveEventDelegate
    Private ErrorNotify As AlarmErrorDelegate


    ''' <summary>
    ''' Signature the native library uses to deliver each live alarm; OnAlarmReceived uses only
    ''' ipaddr, messageID and messageText.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Sub LiveEventDelegate(ByVal timeDate As String,
                                          ByVal ipaddr As String,
                                          ByVal channel As Integer,
                                          ByVal alarmType As Integer,
                                          ByVal messageID As String,
                                          ByVal messageText As String,
                                          ByVal information As String)

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Sub AlarmErrorDelegate(ByVal errorCode As Integer,
                                           ByVal description As String)

    ''' <summary>
    ''' Starts the native listener on the given port and registers both callbacks; the constructor
    ''' ignores the returned Integer.
    ''' </summary>
    <DllImport(MediaControl,
               CharSet:=CharSet.Ansi,
               ExactSpelling:=False,
               CallingConvention:=CallingConvention.StdCall,
               EntryPoint:="AlarmListenerStart")>
    Private Shared Function AlarmListenerStart(ByVal portNo As Integer,
                                               ByVal alarmEvent As LiveEventDelegate,
                                               ByVal alarmError As AlarmErrorDelegate) As Integer
    End Function

    <DllImport(MediaControl,
               CharSet:=CharSet.Ansi,
               ExactSpelling:=False,
            EntryPoint:="AlarmListenerStop")>
    Private Shared Function AlarmListenerStop() As Integer
    End Function

#Region "Define"
    ''' <summary>
    ''' Numeric message IDs of live alarms; SendLiveAlarm chooses the fields to parse by this value.
    ''' Failure (5) has no case there, since IsSystemError routes 5 to the error path.
    ''' </summary>
    Public Enum LiveEventType
        Face = 1
        People = 2
        AiVmd = 3
        Sound = 4
        Failure = 5
        Occupancy = 6
        Vehicle = 7
        Anomaly = 8
    End Enum

#End Region

#Region "Handle event listener"
    ''' <summary>
    ''' Returns capture group 1 of the first match of pattern in txt, or an empty string when
    ''' nothing matches or the pattern throws. The patterns end with a space or $, so the lazy group
    ''' stops at the next space: "GUID=ab12 IP=x" with "GUID=(.*?) " gives "ab12". Replace acts on
    ''' the literal two characters backslash and s, not on a regex class.
    ''' </summary>
    Private Shared Function ExtractInfomation(txt As String, pattern As String) As String
        Try
            Dim rgx As Regex = New Regex(pattern)
            Dim result As Match = rgx.Match(txt)
            If result.Success Then
                Dim value = result.Groups(1).Value
                Return value.Replace("\s", " ")
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Same as ExtractInfomation but appends a space first, so a pattern ending in a space still
    ''' matches the last key: "DCTPATH=p" becomes "DCTPATH=p " and yields "p".
    ''' </summary>
    Private Shared Function ExtractInfomation2(txt As String, pattern As String) As String
        Try
            Dim rgx As Regex = New Regex(pattern)
            Dim result As Match = rgx.Match($"{txt} ")
            If result.Success Then
                Dim value = result.Groups(1).Value
                Return value.Replace("\s", " ")
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' IDs 1-4 and 6-8 are live detection alarms; any other number, 5 included, counts as a system
    ''' error. A non-numeric messageID makes Integer.Parse throw, which OnAlarmReceived catches and
    ''' logs, dropping the message.
    ''' </summary>
    Function IsSystemError(messageID As String) As Boolean
        Dim systemMs As New List(Of Integer) From {1, 2, 3, 4, 6, 7, 8}
        Return Not systemMs.Contains(Integer.Parse(messageID))
    End Function
    Private _PortNumber As Integer = 1819
    Private disposedValue As Boolean

    ''' <summary>
    ''' Filled by OnAlarmReceived on the native callback thread and drained by AlarmRelease_Tick on
    ''' a timer thread; enqueue, dequeue and clear happen under _AlarmLock.
    ''' </summary>
    Private _AlarmQueue As New Queue(Of AlarmRecv)(100)
    Private ReadOnly _AlarmLock As New Object()

    ''' <summary>
    ''' Native callback for each alarm. Nothing is processed until Plugin.IsReadyReceivedAlarm is
    ''' true, so earlier alarms are lost. Exceptions are caught here so none propagates back into
    ''' the native caller.
    ''' </summary>
    Private Sub OnAlarmReceived(ByVal timeDate As String,
                                        ByVal ipAddress As String,
                                        ByVal channel As Integer,
                                        ByVal alarmType As Integer,
                                        ByVal messageID As String,
                                        ByVal messageText As String,
                                        ByVal information As String)

        Try
            If Not Plugin.IsReadyReceivedAlarm Then Return

            Dim alarm = New AlarmRecv With {.messageID = messageID, .ServerIPAddress = ipAddress, .messageText = messageText}
            If (IsSystemError(messageID)) Then
                ' The added trailing space lets ALERTCODE match when it is the last key in the
                ' text.
                Dim errorcode = ExtractInfomation($"{messageText} ", "ALERTCODE=(.*?) ")
                If Not String.IsNullOrEmpty(errorcode) Then
                    ShowSystemError(errorcode, ipAddress)
                End If
            Else
                SyncLock _AlarmLock
                    ' A text seen before is ignored. When the queue already holds 100 alarms the
                    ' new one is not queued, but its text is still recorded, so the same text
                    ' arriving later is skipped too.
                    If Not _ListLiveEventToCheck.Contains(messageText) Then
                        If _AlarmQueue IsNot Nothing AndAlso _AlarmQueue.Count < 100 Then
                            _AlarmQueue.Enqueue(alarm)
                        End If
                        _ListLiveEventToCheck.Add(messageText)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

#Region "Alarm release process"

    ''' <summary>
    ''' Every distinct live-alarm text received since construction; entries are not removed here, so
    ''' duplicates stay suppressed for the listener's lifetime.
    ''' </summary>
    Private _ListLiveEventToCheck As List(Of String)
    Private Const AlarmReleaseInterval As Double = 1000
    Private _AlarmReleaseTimer As Timers.Timer
    ''' <summary>
    ''' Runs on a thread-pool thread every second and releases at most one alarm, so a burst of N
    ''' alarms takes about N seconds to reach the monitor. The count is checked again inside the
    ''' lock because OnAlarmReceived and Dispose also change the queue.
    ''' </summary>
    Private Sub AlarmRelease_Tick(sender As Object, e As EventArgs)
        Try
            If Not Plugin.IsReadyReceivedAlarm Then Return
            If _AlarmQueue.Count > 0 Then
                Dim alarm As AlarmRecv = Nothing
                SyncLock _AlarmLock
                    If _AlarmQueue.Count > 0 Then alarm = _AlarmQueue.Dequeue()
                End SyncLock
                If alarm IsNot Nothing Then
                    Dim ipAddress = alarm.ServerIPAddress
                    Dim lstMultiAIServer = PluginConfigUtils.AIServerConnections
                    ' With multi-server display on, alarms from any configured AI server pass.
                    ' Otherwise, or for an address not in that list, only alarms from the server
                    ' the client API is connected to pass; the rest are discarded after being
                    ' dequeued.
                    If _ShowMultiServerLiveAlarm AndAlso lstMultiAIServer IsNot Nothing AndAlso lstMultiAIServer.Where(Function(x) x.AIServer.IPAddress = ipAddress).Any() Then
                        SendLiveAlarm(alarm.messageID, ipAddress, alarm.messageText)
                    ElseIf ipAddress.Equals(RequestAPI.ClientAPI.ServerIPAddress) Then
                        SendLiveAlarm(alarm.messageID, ipAddress, alarm.messageText)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub


    ''' <summary>
    ''' Builds an AlarmEvent from the key=value text: common fields first, then the image, score and
    ''' area fields for the alarm type. A key missing from the text gives an empty string.
    ''' </summary>
    Private Sub SendLiveAlarm(messageID As String, ipAddress As String, messageText As String)
        Dim newEvent = New AlarmEvent()
        Logger.WriteInfo($"{messageText}")

        ' An EVENTTIME written with a T separator and a trailing Z becomes "yyyy-MM-dd
        ' HH:mm:ss.fff" for the exact parse below; any other shape falls back to the local current
        ' time.
        Dim dtEvent = ExtractInfomation(messageText, "EVENTTIME=(.*?) ").Replace("T", " ").Replace("Z", String.Empty)

        Dim ptime As DateTime
        Dim localTime As DateTime
        If Date.TryParseExact(dtEvent, "yyyy-MM-dd HH:mm:ss.fff", New CultureInfo("en-US"), DateTimeStyles.None, ptime) Then
            localTime = Utilities.ConvertServerTimeToLocalTime(ptime)
        Else
            localTime = DateTime.Now
        End If

        newEvent.EventTime = localTime
        newEvent.CameraID = ExtractInfomation(messageText, "GUID=(.*?) ")
        newEvent.AlertName = ExtractInfomation(messageText, "ALERTNAME=(.*?) ")
        newEvent.DeviceIp = ExtractInfomation(messageText, "IP=(.*?) ")
        newEvent.DeviceMAC = ExtractInfomation(messageText, "MAC=(.*?) ")
        ' CH is read to the end of the text here; the AiVmd case reads it again with a
        ' space-terminated pattern.
        newEvent.ChNumber = ExtractInfomation(messageText, "CH=(.*?)$")
        newEvent.CameraRegisteredRecorder = ExtractInfomation(messageText, "VIA_DEVICE=(.*?) ")
        newEvent.ConfirmedFlag = "unchecked"
        newEvent.ServerIPAddress = ipAddress

        Select Case Integer.Parse(messageID)
            Case LiveEventType.Face
                newEvent.Image1Name = ExtractInfomation(messageText, "IMG1NAME=(.*?) ")
                newEvent.Image1Data = ExtractInfomation(messageText, "DCTPATH=(.*?) ")
                newEvent.Image2Name = ExtractInfomation(messageText, "IMG2NAME=(.*?) ")
                newEvent.Image2Data = ExtractInfomation(messageText, "REGPATH=(.*?) ")
                newEvent.Category = ExtractInfomation(messageText, "CATEGORY=(.*?) ")
                newEvent.EventMatchingId = ExtractInfomation(messageText, "REGID=(.*?) ")
                newEvent.Other1 = ExtractInfomation(messageText, "SCORE=(.*?) ")
                SendToEventWindow(newEvent)

            Case LiveEventType.People
                newEvent.Image1Name = ExtractInfomation(messageText, "IMG1NAME=(.*?) ")
                newEvent.Image1Data = ExtractInfomation(messageText, "DCTPATH=(.*?) ")
                newEvent.EventMatchingId = ExtractInfomation(messageText, "REGID=(.*?) ")
                SendToEventWindow(newEvent)

            Case LiveEventType.AiVmd
                newEvent.Image1Name = ExtractInfomation(messageText, "IMG1NAME=(.*?) ")
                newEvent.Image1Data = ExtractInfomation(messageText, "DCTPATH=(.*?) ")
                newEvent.Other1 = ExtractInfomation(messageText, "OBJECT=(.*?) ")
                newEvent.ChNumber = ExtractInfomation(messageText, "CH=(.*?) ")
                ' Anchored with $, so this matches only when LIKELIHOOD is the last key and takes
                ' everything after it.
                newEvent.Likelihood = ExtractInfomation(messageText, "LIKELIHOOD=(.*?)$")
                newEvent.Area = ExtractInfomation(messageText, "AREA=(.*?) ")
                SendToEventWindow(newEvent)

            Case LiveEventType.Sound
                newEvent.Image1Name = ExtractInfomation(messageText, "IMG1NAME=(.*?) ")
                newEvent.Image1Data = ExtractInfomation(messageText, "DCTPATH=(.*?) ")
                newEvent.Other1 = ExtractInfomation(messageText, "LEVEL=(.*?) ")
                newEvent.Other2 = ExtractInfomation(messageText, "THRESHOLD=(.*?) ")
                SendToEventWindow(newEvent)

            Case LiveEventType.Occupancy
                newEvent.Image1Name = ExtractInfomation(messageText, "IMG1NAME=(.*?) ")
                ' ExtractInfomation2 lets DCTPATH match even when it is the last key of an
                ' occupancy message.
                newEvent.Image1Data = ExtractInfomation2(messageText, "DCTPATH=(.*?) ")
                newEvent.Other1 = ExtractInfomation(messageText, "COUNT=(.*?) ")
                newEvent.Other2 = ExtractInfomation(messageText, "THRESHOLD=(.*?) ")
                newEvent.Area = ExtractInfomation(messageText, "AREA=(.*?) ")
                SendToEventWindow(newEvent)

            Case LiveEventType.Vehicle
                newEvent.Image1Name = ExtractInfomation(messageText, "IMG1NAME=(.*?) ")
                newEvent.Image1Data = ExtractInfomation(messageText, "DCTPATH=(.*?) ")
                newEvent.EventMatchingId = ExtractInfomation(messageText, "REGID=(.*?) ")
                SendToEventWindow(newEvent)

            Case LiveEventType.Anomaly
                newEvent.Area = ExtractInfomation(messageText, "AREA=(.*?) ")
                newEvent.AreaName = ExtractInfomation(messageText, "AREANAME=(.*?) ")
                newEvent.AlmAreaRatio = ExtractInfomation(messageText, "ALMAREARATIO=(.*?) ")
                newEvent.Image1Data = ExtractInfomation(messageText, "DCTPATH=(.*?)$")
                SendToEventWindow(newEvent)
        End Select
    End Sub

    Private Sub SendToEventWindow(newEvent As AlarmEvent)
        Try
            ' Events are dropped while the plugin is not loaded. NotifyEvent runs on a separate
            ' task so the timer callback does not wait for the monitor.
            If newEvent Is Nothing OrElse Not Plugin.IsPluginAlreadyLoaded Then Return
            Task.Factory.StartNew(Sub()
                                      EventMonitorAgent.GetInstance.NotifyEvent(newEvent)
                                  End Sub, Nothing, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Current)
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub SendEventErrorToWindow(newEvent As AlarmError)
        Try
            ' Unlike SendToEventWindow, errors are sent whether or not the plugin is loaded.
            If newEvent Is Nothing Then
                Return
            End If
            Task.Factory.StartNew(Sub()
                                      EventMonitorAgent.GetInstance.NotifyError(newEvent)
                                  End Sub, Nothing, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Current)
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private _ShowMultiServerLiveAlarm As Boolean

#End Region

    ''' <summary>
    ''' System-error alarms carry only the ALERTCODE value and the server address; Description stays
    ''' empty.
    ''' </summary>
    Private Sub ShowSystemError(errorcode As String, ipAddress As String)
        Try
            If Not String.IsNullOrEmpty(errorcode) Then
                Dim newError = New AlarmError() With {.ErrorCode = errorcode, .Description = String.Empty, .ServerIPAddress = ipAddress}
                SendEventErrorToWindow(newError)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

#End Region

    Private Sub OnErrorReceived(ByVal errorCode As Integer, ByVal description As String)
        Try
            Dim newError = New AlarmError() With {.ErrorCode = CStr(errorCode), .Description = description}
            Dim msgError = $"Error code: {newError.ErrorCode.ToString}, description: {newError.Description}"
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Callbacks and the de-duplication list exist before the listener starts, and the timer runs
    ''' before alarms arrive. The port is 1819 unless the AlarmReceivePort registry value is set; a
    ''' non-numeric value throws and skips the rest, so neither the timer nor the listener starts.
    ''' </summary>
    Public Sub New()
        Try
            LiveEventNotify = AddressOf OnAlarmReceived
            ErrorNotify = AddressOf OnErrorReceived

            _ListLiveEventToCheck = New List(Of String)()

            _ShowMultiServerLiveAlarm = Utilities.GetShowMultiServerLiveAlarm()
            ' Keeps _ShowMultiServerLiveAlarm in step with the preference setting; Dispose removes
            ' this handler.
            AddHandler PreferenceViewModel.GetInstance.OnGetMultiServerAlarmStatus, AddressOf GetMultiServerAlarmStatus
            Dim portNo = 1819
            Dim portstr = Utilities.VIGetRegistryValue("AlarmReceivePort")
            If Not String.IsNullOrEmpty(portstr) Then
                portNo = Integer.Parse(portstr)
            End If

            _AlarmReleaseTimer = New Timers.Timer()
            AddHandler _AlarmReleaseTimer.Elapsed, New ElapsedEventHandler(AddressOf AlarmRelease_Tick)
            _AlarmReleaseTimer.Interval = AlarmReleaseInterval
            _AlarmReleaseTimer.Start()
            AlarmListenerStart(portNo, LiveEventNotify, ErrorNotify)
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub GetMultiServerAlarmStatus(multiServerEnable As Boolean)
        _ShowMultiServerLiveAlarm = multiServerEnable
    End Sub

    ''' <summary>
    ''' Returns the native library's result code unchanged.
    ''' </summary>
    Public Function StopListener() As Integer
        Return AlarmListenerStop()
    End Function

    ''' <summary>
    ''' Runs once, guarded by disposedValue. The native listener stops before the timer, so no new
    ''' alarms are queued while the queue is cleared.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                RemoveHandler PreferenceViewModel.GetInstance.OnGetMultiServerAlarmStatus, AddressOf GetMultiServerAlarmStatus

                StopListener()

                If _AlarmReleaseTimer IsNot Nothing Then
                    RemoveHandler _AlarmReleaseTimer.Elapsed, New ElapsedEventHandler(AddressOf AlarmRelease_Tick)
                    _AlarmReleaseTimer.Stop()
                    _AlarmReleaseTimer = Nothing
                End If

                SyncLock _AlarmLock
                    If _AlarmQueue.Count > 0 Then
                        _AlarmQueue.Clear()
                    End If
                End SyncLock
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
