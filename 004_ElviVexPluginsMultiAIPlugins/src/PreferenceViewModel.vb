' Keeps the alarm playback and alarm receiving preferences in one shared instance that views can
' bind to through PropertyChanged. LoadConfig fills the backing fields from registry values and
' writes a default for each missing key. The property setters then validate typed text and mark
' IsDataChanged, and the Increase and Decrease methods step values through those same setters.
' SaveConfig writes every value back to the registry and raises OnGetPopupAlarmStatus and
' OnGetMultiServerAlarmStatus so listeners pick up the alarm flags. LoadConfig needs to run before
' the playback-time stepping methods, because those fields start as Nothing and Integer.Parse
' throws on them.
Imports System.ComponentModel

Public Class PreferenceViewModel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Raised only by SaveConfig, after the registry writes, with the saved live-monitor and popup
    ''' flags in that order.
    ''' </summary>
    Public Delegate Sub OnGetPopupAlarmStatusEventHandler(liveMonitor As Boolean, showPopup As Boolean)
    Public Event OnGetPopupAlarmStatus As OnGetPopupAlarmStatusEventHandler

    ''' <summary>
    ''' Raised by SaveConfig right after OnGetPopupAlarmStatus, carrying the saved multi-server
    ''' flag.
    ''' </summary>
    Public Delegate Sub OnGetMultiServerAlarmStatusEventHandler(multiServerEnable As Boolean)
    Public Event OnGetMultiServerAlarmStatus As OnGetMultiServerAlarmStatusEventHandler


    ''' <summary>
    ''' Used by LoadConfig when a registry key has no value; assigning these integers to the String
    ''' fields stores them as text, so the default reads "5".
    ''' </summary>
    Private Const DefaultStartPlaybackTime = 5
    Private Const DefaultEndPlaybackTime = 5
    ''' <summary>
    ''' Created eagerly when the class is first used; GetInstance builds a new one only if this
    ''' field is Nothing.
    ''' </summary>
    Private Shared _Instance As PreferenceViewModel = New PreferenceViewModel()
    Private _IsDisableDuration As Boolean
    ''' <summary>
    ''' Only the StartPlaybackTime, EndPlaybackTime, ShowLatestAlarm and SelectedOption setters set
    ''' this True, and nothing in this class sets it back to False; LoadConfig bypasses those
    ''' setters, so loading does not mark data as changed.
    ''' </summary>
    Private _IsDataChanged As Boolean
    ''' <summary>
    ''' Held as text; each setter accepts only text that parses to a whole number from 0 to 59.
    ''' </summary>
    Private _StartPlaybackTime As String
    Private _EndPlaybackTime As String
    Private _ShowLatestAlarm As Boolean
    Private _PlaybackModeOptions As ObjectModel.ObservableCollection(Of String)
    Private _SelectedOption As Integer

    Private _EventMonitorVisibility As Boolean
    Private _IsOpenLiveMonitorReceiveAlarm As Boolean
    Private _IsPopupDisplayReceiveAlarm As Boolean = True
    Private _AlarmReceivePort As String = "1819"
    Private _IsMultiServerLiveAlarm As Boolean = False
    Public Property IsDisableDuration() As Boolean
        Get
            Return _IsDisableDuration
        End Get
        Set
            _IsDisableDuration = Value
            OnPropertyChanged("IsDisableDuration")
        End Set
    End Property
    Public Property IsDataChanged() As Boolean
        Get
            Return _IsDataChanged
        End Get
        Set
            _IsDataChanged = Value
            OnPropertyChanged("IsDataChanged")
        End Set
    End Property
    Public Property StartPlaybackTime() As String
        Get
            Return _StartPlaybackTime
        End Get
        Set
            Dim number As Integer
            ' Trimmed text is parsed but the untrimmed Value is stored, so " 7" is kept as " 7";
            ' Integer.Parse in the stepping methods still accepts that because it allows
            ' surrounding white space.
            If (Value IsNot Nothing AndAlso Integer.TryParse(Value.ToString.Trim, number)) Then
                If (number >= 0 AndAlso number <= 59) Then
                    _StartPlaybackTime = Value
                    OnPropertyChanged("StartPlaybackTime")
                    IsDataChanged = True
                End If
            End If
            ' The message appears only for null or empty text; input such as "abc" or "75" is
            ' dropped without a message, leaving the old value and raising no change notification.
            If (String.IsNullOrEmpty(Value)) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DisplayTextInvalidEntry, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If
        End Set
    End Property
    Public Property EndPlaybackTime() As String
        Get
            Return _EndPlaybackTime
        End Get
        Set
            Dim number As Integer
            If (Value IsNot Nothing AndAlso Integer.TryParse(Value.ToString.Trim, number)) Then
                If (number >= 0 AndAlso number <= 59) Then
                    _EndPlaybackTime = Value
                    OnPropertyChanged("EndPlaybackTime")
                    IsDataChanged = True
                End If
            End If
            If (String.IsNullOrEmpty(Value)) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DisplayTextInvalidEntry, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If
        End Set
    End Property
    Public Property ShowLatestAlarm() As Boolean
        Get
            Return _ShowLatestAlarm
        End Get
        Set
            _ShowLatestAlarm = Value
            OnPropertyChanged("ShowLatestAlarm")
            IsDataChanged = True
        End Set
    End Property
    Public Property PlaybackModeOptions() As ObjectModel.ObservableCollection(Of String)
        Get
            Return _PlaybackModeOptions
        End Get
        Set
            _PlaybackModeOptions = Value
            OnPropertyChanged("PlaybackModeOptions")
        End Set
    End Property

    Public Property SelectedOption() As Integer
        Get
            Return _SelectedOption
        End Get
        Set
            ' Option 0 enables the duration setting and option 1 disables it; any other value is
            ' still stored but leaves IsDisableDuration as it was.
            Select Case Value
                Case 0
                    IsDisableDuration = False
                Case 1
                    IsDisableDuration = True
            End Select
            _SelectedOption = Value
            OnPropertyChanged("SelectedOption")
            IsDataChanged = True
        End Set
    End Property

    Public Property EventMonitorVisibility() As Boolean
        Get
            Return _EventMonitorVisibility
        End Get
        Set
            _EventMonitorVisibility = Value
            OnPropertyChanged("EventMonitorVisibility")
        End Set
    End Property

    Public Property IsOpenLiveMonitorReceiveAlarm() As Boolean
        Get
            Return _IsOpenLiveMonitorReceiveAlarm
        End Get
        Set
            _IsOpenLiveMonitorReceiveAlarm = Value
            OnPropertyChanged("IsOpenLiveMonitorReceiveAlarm")
        End Set
    End Property

    Public Property IsPopupDisplayReceiveAlarm() As Boolean
        Get
            Return _IsPopupDisplayReceiveAlarm
        End Get
        Set
            _IsPopupDisplayReceiveAlarm = Value
            OnPropertyChanged("IsPopupDisplayReceiveAlarm")
        End Set
    End Property

    Public Property AlarmReceivePort() As String
        Get
            Return _AlarmReceivePort
        End Get
        Set
            Dim number As Integer
            If (Value IsNot Nothing AndAlso Integer.TryParse(Value.ToString.Trim, number)) Then
                ' Accepts the full port range 0 to 65535; unlike the playback times, a valid port
                ' does not mark IsDataChanged.
                If number >= 0 AndAlso number <= 65535 Then
                    _AlarmReceivePort = Value
                    OnPropertyChanged("AlarmReceivePort")
                End If
            End If
            If (String.IsNullOrEmpty(Value)) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DisplayTextInvalidEntry, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If
        End Set
    End Property

    Public Property IsMultiServerLiveAlarm() As Boolean
        Get
            Return _IsMultiServerLiveAlarm
        End Get
        Set
            _IsMultiServerLiveAlarm = Value
            OnPropertyChanged("IsMultiServerLiveAlarm")
        End Set
    End Property

    Public Shared Function GetInstance() As PreferenceViewModel
        If (_Instance IsNot Nothing) Then
            Return _Instance
        Else
            _Instance = New PreferenceViewModel()
            Return _Instance
        End If
    End Function

    Private Sub New()
        InitOptions()
    End Sub

    ''' <summary>
    ''' Adds the two option texts in fixed order, so positions 0 and 1 in the list correspond to the
    ''' 0 and 1 values that SelectedOption and LoadConfig branch on. Because it adds rather than
    ''' replaces, running it twice would duplicate the entries; its only caller is the private
    ''' constructor.
    ''' </summary>
    Private Sub InitOptions()
        If (PlaybackModeOptions Is Nothing) Then
            PlaybackModeOptions = New ObjectModel.ObservableCollection(Of String)()
        End If
        PlaybackModeOptions.Add(My.Resources.PlaybackSelectedCamera)
        PlaybackModeOptions.Add(My.Resources.RepeatPlayback)
    End Sub

    ''' <summary>
    ''' Each setting follows one pattern: put the default in the backing field, read the registry
    ''' key, write the default back if the read value is null or empty, otherwise parse the stored
    ''' text. Writing fields directly means no PropertyChanged is raised for them.
    ''' </summary>
    Public Sub LoadConfig()
        _SelectedOption = 0 'PlaybackModeType.ReplayAllCamera
        Dim playbackMode = Utilities.VIGetRegistryValue("PlaybackMode")
        If (String.IsNullOrEmpty(playbackMode)) Then
            Utilities.VISetRegistryValue("PlaybackMode", _SelectedOption, "")
        Else
            ' The registry text is converted implicitly to Integer here; a non-numeric value
            ' throws, and LoadConfig has no handler, so the exception reaches the caller.
            _SelectedOption = playbackMode
        End If
        ' IsDisableDuration is set through its property, so unlike the other loaded values it does
        ' raise PropertyChanged.
        Select Case _SelectedOption
            Case 0
                IsDisableDuration = False
            Case 1
                IsDisableDuration = True
        End Select
        _StartPlaybackTime = DefaultStartPlaybackTime
        Dim startPlaybackTimeValue = Utilities.VIGetRegistryValue("PrePlaybackTime")
        If (String.IsNullOrEmpty(startPlaybackTimeValue)) Then
            Utilities.VISetRegistryValue("PrePlaybackTime", _StartPlaybackTime, "")
        Else
            ' Parsing and storing back as text normalizes the value, so "07" loads as "7"; no
            ' range check is made here, so a stored 75 loads as "75" even though the setter would
            ' refuse it.
            _StartPlaybackTime = Int32.Parse(startPlaybackTimeValue)
        End If
        _EndPlaybackTime = DefaultEndPlaybackTime
        Dim endPlaybackTimeValue = Utilities.VIGetRegistryValue("RepeatPlaybackDuration")
        If (String.IsNullOrEmpty(endPlaybackTimeValue)) Then
            Utilities.VISetRegistryValue("RepeatPlaybackDuration", _EndPlaybackTime, "")
        Else
            _EndPlaybackTime = Int32.Parse(endPlaybackTimeValue)
        End If
        _ShowLatestAlarm = False
        Dim showLatestAlarmValue = Utilities.VIGetRegistryValue("ShowLastestAlarm")
        If (String.IsNullOrEmpty(showLatestAlarmValue)) Then
            Utilities.VISetRegistryValue("ShowLastestAlarm", _ShowLatestAlarm, "")
        Else
            ' Boolean.Parse accepts "True" or "False" in any letter case, with surrounding spaces,
            ' and throws on anything else.
            _ShowLatestAlarm = Boolean.Parse(showLatestAlarmValue)
        End If

        _IsOpenLiveMonitorReceiveAlarm = False
        Dim isOpenLiveMonitorReceiveAlarmValue = Utilities.VIGetRegistryValue("OpenLiveMonitorReceiveAlarm")
        If (String.IsNullOrEmpty(isOpenLiveMonitorReceiveAlarmValue)) Then
            Utilities.VISetRegistryValue("OpenLiveMonitorReceiveAlarm", _IsOpenLiveMonitorReceiveAlarm, "")
        Else
            _IsOpenLiveMonitorReceiveAlarm = Boolean.Parse(isOpenLiveMonitorReceiveAlarmValue)
        End If

        _IsPopupDisplayReceiveAlarm = True
        Dim isPopupDisplayReceiveAlarmValue = Utilities.VIGetRegistryValue("PopupDisplayReceiveAlarm")
        If (String.IsNullOrEmpty(isPopupDisplayReceiveAlarmValue)) Then
            Utilities.VISetRegistryValue("PopupDisplayReceiveAlarm", _IsPopupDisplayReceiveAlarm, "")
        Else
            _IsPopupDisplayReceiveAlarm = Boolean.Parse(isPopupDisplayReceiveAlarmValue)
        End If

        _IsMultiServerLiveAlarm = False
        Dim isMultiServerLiveAlarmValue = Utilities.VIGetRegistryValue("MultiServerLiveAlarm")
        If (String.IsNullOrEmpty(isMultiServerLiveAlarmValue)) Then
            Utilities.VISetRegistryValue("MultiServerLiveAlarm", _IsMultiServerLiveAlarm, "")
        Else
            _IsMultiServerLiveAlarm = Boolean.Parse(isMultiServerLiveAlarmValue)
        End If

        _AlarmReceivePort = 1819
        Dim alarmReceivePortValue = Utilities.VIGetRegistryValue("AlarmReceivePort")
        If (String.IsNullOrEmpty(alarmReceivePortValue)) Then
            Utilities.VISetRegistryValue("AlarmReceivePort", _AlarmReceivePort, "")
        Else
            _AlarmReceivePort = Int32.Parse(alarmReceivePortValue)
        End If
    End Sub

    Public Function SaveConfig() As Boolean
        Try
            Dim mLastRepeatDuration = Utilities.VISetRegistryValue("PlaybackMode", _SelectedOption, "")
            Dim mPrePlaybackTime = Utilities.VISetRegistryValue("PrePlaybackTime", _StartPlaybackTime, "")
            Dim mRepeatPlaybackDuration = Utilities.VISetRegistryValue("RepeatPlaybackDuration", _EndPlaybackTime, "")
            Dim mShowLastestAlarm = Utilities.VISetRegistryValue("ShowLastestAlarm", _ShowLatestAlarm, "")
            Dim mIsOpenLiveMonitorReceiveAlarm = Utilities.VISetRegistryValue("OpenLiveMonitorReceiveAlarm", _IsOpenLiveMonitorReceiveAlarm, "")
            Dim mIsPopupDisplayReceiveAlarm = Utilities.VISetRegistryValue("PopupDisplayReceiveAlarm", _IsPopupDisplayReceiveAlarm, "")
            Dim mAlarmReceivePort = Utilities.VISetRegistryValue("AlarmReceivePort", _AlarmReceivePort, "")
            ' The result of this write is not kept, so it does not affect the returned value,
            ' which combines only the seven writes above.
            Utilities.VISetRegistryValue("MultiServerLiveAlarm", _IsMultiServerLiveAlarm, "")
            ' Both events are raised once the writes have run, even if some write returned False;
            ' listeners receive the in-memory values, not values read back from the registry.
            RaiseEvent OnGetPopupAlarmStatus(_IsOpenLiveMonitorReceiveAlarm, _IsPopupDisplayReceiveAlarm)
            RaiseEvent OnGetMultiServerAlarmStatus(_IsMultiServerLiveAlarm)
            Return (mLastRepeatDuration _
                    AndAlso mPrePlaybackTime _
                    AndAlso mRepeatPlaybackDuration _
                    AndAlso mShowLastestAlarm _
                    AndAlso mIsOpenLiveMonitorReceiveAlarm _
                    AndAlso mIsPopupDisplayReceiveAlarm _
                    AndAlso mAlarmReceivePort)
        Catch ex As Exception
            ' Any exception from a write or from an event handler ends up here: the method logs it
            ' and returns False, and any event not yet raised is skipped.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the current text with Integer.Parse, so it throws if the time is Nothing or not
    ''' numeric; the new value goes through the setter, which applies the 0 to 59 rule and marks
    ''' IsDataChanged.
    ''' </summary>
    Public Sub IncreasePlaybackTime(mode As Constants.PlaybackTimeMode)
        Select Case mode
            Case Constants.PlaybackTimeMode.StartTime
                Dim currentMinutes As Integer = Integer.Parse(StartPlaybackTime)
                ' The check allows 59, but the setter then refuses "60", so 59 is the effective
                ' maximum: 58 becomes "59", and 59 stays 59 with no notification.
                If (currentMinutes < 60) Then
                    Dim increaseMinutes As Integer = currentMinutes + 1
                    StartPlaybackTime = increaseMinutes.ToString()
                End If
            Case Constants.PlaybackTimeMode.EndTime
                Dim currentMinutes As Integer = Integer.Parse(EndPlaybackTime)
                If (currentMinutes < 60) Then
                    Dim increaseMinutes As Integer = currentMinutes + 1
                    EndPlaybackTime = increaseMinutes.ToString()
                End If
        End Select
    End Sub

    Public Sub DecreasePlaybackTime(mode As Constants.PlaybackTimeMode)
        Select Case mode
            Case Constants.PlaybackTimeMode.StartTime
                Dim currentMinutes As Integer = Integer.Parse(StartPlaybackTime)
                ' At 0 nothing happens, so 0 is the minimum: 1 becomes "0" and 0 stays 0.
                If (currentMinutes >= 1) Then
                    Dim decreaseMinutes As Integer = currentMinutes - 1
                    StartPlaybackTime = decreaseMinutes.ToString()
                End If
            Case Constants.PlaybackTimeMode.EndTime
                Dim currentMinutes As Integer = Integer.Parse(EndPlaybackTime)
                If (currentMinutes >= 1) Then
                    Dim decreaseMinutes As Integer = currentMinutes - 1
                    EndPlaybackTime = decreaseMinutes.ToString()
                End If
        End Select
    End Sub

    Public Sub IncreaseAlarmReceivePort()
        Dim currentPort As Integer = Integer.Parse(AlarmReceivePort)
        ' Stops at 65535, so 65534 becomes "65535" and 65535 stays; the setter cannot store a port
        ' outside 0 to 65535, but LoadConfig can load one.
        If (currentPort >= 0 AndAlso currentPort < 65535) Then
            Dim increasePort As Integer = currentPort + 1
            AlarmReceivePort = increasePort.ToString()
        End If
    End Sub

    Public Sub DecreaseAlarmReceivePort()
        Dim currentPort As Integer = Integer.Parse(AlarmReceivePort)
        ' At 0 nothing happens, so 1 becomes "0" and 0 is the lowest port reachable by stepping.
        If (currentPort >= 1) Then
            Dim decreasePort As Integer = currentPort - 1
            AlarmReceivePort = decreasePort.ToString()
        End If
    End Sub

End Class
