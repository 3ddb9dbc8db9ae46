' Code-behind for a preferences form whose DataContext is the view model returned by
' PreferenceViewModel.GetInstance. The constructor loads the configuration and copies three alarm
' settings, which the save handler later compares with the saved values to choose between a reopen
' notice and raising OnHandleShowAlert. Arrow buttons pass their Tag to the matching view-model
' step method. Input handlers block non-digit text and ports above 65535. The two alarm check
' boxes are kept mutually exclusive, with gray and white styling.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class PreferenceControl
    Implements IDisposable
    Public Event OnHandleShowAlert(isSuccessfully As Boolean, message As String)
    Private _ViewModel As PreferenceViewModel
    Private _IsOpenLiveMonitorReceiveAlarm As Boolean
    Private _IsMultiServerLiveAlarm As Boolean
    Private _AlarmReceivePort As String
    Public Sub New()
        InitializeComponent()
        _ViewModel = PreferenceViewModel.GetInstance()
        _ViewModel.EventMonitorVisibility = True
        _ViewModel.LoadConfig()
        ' LoadConfig runs first, so these copies hold the loaded values. Nothing in this code
        ' updates them after construction, so they act as the baseline for the change check in
        ' SaveButton_Click.
        _IsOpenLiveMonitorReceiveAlarm = _ViewModel.IsOpenLiveMonitorReceiveAlarm
        _IsMultiServerLiveAlarm = _ViewModel.IsMultiServerLiveAlarm
        _AlarmReceivePort = _ViewModel.AlarmReceivePort
        Me.DataContext = _ViewModel
    End Sub
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ' Close runs before any message, so the reopen box or the event still fires after closing.
        ' On failure the form stays open and the failure text is raised.
        Dim result As Boolean = _ViewModel.SaveConfig()
        If result Then
            Me.Close()
        End If
        ' If the save succeeded and any alarm option changed, only the reopen message is shown and
        ' OnHandleShowAlert is not raised.
        If result AndAlso (_IsMultiServerLiveAlarm <> _ViewModel.IsMultiServerLiveAlarm OrElse _IsOpenLiveMonitorReceiveAlarm <> _ViewModel.IsOpenLiveMonitorReceiveAlarm OrElse _AlarmReceivePort <> _ViewModel.AlarmReceivePort) Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ReopenEventMonitorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1D)
            Return
        End If
        ' The text defaults to success and is swapped only when SaveConfig returned False.
        Dim strMessage As String = My.Resources.DisplayTextSaveSuccess
        If Not result Then
            strMessage = My.Resources.DisplayTextSaveFailure
        End If
        RaiseEvent OnHandleShowAlert(result, strMessage)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub ArrowDownButton_Click(sender As Object, e As RoutedEventArgs)
        ' The test compares exact types, so a DataContext of a type derived from
        ' PreferenceViewModel is ignored. Several buttons share this handler. The Tag string picks
        ' the value to change, and an unknown or missing Tag does nothing.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PreferenceViewModel) Then
            Dim btnSender As Button = CType(sender, Button)
            If btnSender.Tag IsNot Nothing Then
                Dim strTag As String = btnSender.Tag.ToString()
                Select Case strTag
                    Case "DownButtonStartPlaybackTime"
                        CType(Me.DataContext, PreferenceViewModel).DecreasePlaybackTime(Constants.PlaybackTimeMode.StartTime)
                        Exit Select
                    Case "DownButtonEndPlaybackTime"
                        CType(Me.DataContext, PreferenceViewModel).DecreasePlaybackTime(Constants.PlaybackTimeMode.EndTime)
                        Exit Select
                    Case "DownButtonAlarmReceivePort"
                        CType(Me.DataContext, PreferenceViewModel).DecreaseAlarmReceivePort()
                        Exit Select
                    Case Else
                        Exit Select
                End Select
            End If
        End If
    End Sub

    Private Sub ArrowUpButton_Click(sender As Object, e As RoutedEventArgs)
        ' Mirrors ArrowDownButton_Click for the "Up" tags, calling the Increase methods instead.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PreferenceViewModel) Then
            Dim btnSender As Button = CType(sender, Button)
            If btnSender.Tag IsNot Nothing Then
                Dim strTag As String = btnSender.Tag.ToString()
                Select Case strTag
                    Case "UpButtonStartPlaybackTime"
                        CType(Me.DataContext, PreferenceViewModel).IncreasePlaybackTime(Constants.PlaybackTimeMode.StartTime)
                        Exit Select
                    Case "UpButtonEndPlaybackTime"
                        CType(Me.DataContext, PreferenceViewModel).IncreasePlaybackTime(Constants.PlaybackTimeMode.EndTime)
                        Exit Select
                    Case "UpButtonAlarmReceivePort"
                        CType(Me.DataContext, PreferenceViewModel).IncreaseAlarmReceivePort()
                        Exit Select
                    Case Else
                        Exit Select
                End Select
            End If
        End If
    End Sub

    Private Sub TextBox_PreviewTextInput(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        ' The pattern matches any non-digit character, so setting Handled drops that input. For
        ' example, "a" or "-" is blocked, while "7" gets through.
        e.Handled = Regex.IsMatch(e.Text, "[^0-9]+")
    End Sub
    Private Sub AlarmPortTextBox_PreviewTextInput(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        Dim myTextBox As TextBox = CType(sender, TextBox)
        Dim bIsPortInvalid As Boolean = False
        ' The range check runs only when both the typed text and the current box text are
        ' non-blank. Typing "9" into an empty box therefore passes and is judged by the digit test
        ' alone.
        If Not String.IsNullOrWhiteSpace(e.Text) Then
            If Not String.IsNullOrWhiteSpace(myTextBox.Text) Then
                Dim dCheckNewPort As Integer
                ' The check places the typed text at the caret, replacing any selection. For example,
                ' "6553" plus "6" at the end gives 65536, which is above 65535 and is rejected.
                Integer.TryParse(Utilities.GetTextAfterInput(myTextBox, e.Text), dCheckNewPort)
                ' IIf yields True only when the combined value exceeds 65535. For example, 65535
                ' is accepted and 65536 is rejected.
                bIsPortInvalid = CBool(IIf(dCheckNewPort <= 65535, False, True))
            End If
        End If
        ' Or evaluates both tests, and either one blocks the keystroke.
        e.Handled = Regex.IsMatch(e.Text, "[^0-9]+") Or bIsPortInvalid
    End Sub
    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub WindowBar_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Only a single click starts a drag. A double click (ClickCount 2) does not call DragMove.
        If (e.ClickCount = 1) Then
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Checking this box clears the other one and grays it and its label. Unchecking it restores
    ''' both labels to white only if the other box is also unchecked.
    ''' </summary>
    Private Sub MultiServerLiveAlarm_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If MultiServerLiveAlarm.IsChecked Then
            OpenLiveMonitorReceiveAlarm.IsChecked = False
            OpenLiveMonitorReceiveAlarm.Foreground = Brushes.Gray
            lblOpenLiveMonitorReceiveAlarm.Foreground = Brushes.Gray
            lblShowAlarmAllServer.Foreground = Brushes.White
            Return
        End If
        If Not OpenLiveMonitorReceiveAlarm.IsChecked Then
            lblOpenLiveMonitorReceiveAlarm.Foreground = Brushes.White
            lblShowAlarmAllServer.Foreground = Brushes.White
        End If
    End Sub

    ''' <summary>
    ''' Same rule as MultiServerLiveAlarm_CheckedChanged with the roles swapped, so at most one of
    ''' the two boxes is left checked by these handlers.
    ''' </summary>
    Private Sub OpenLiveMonitorReceiveAlarm_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If OpenLiveMonitorReceiveAlarm.IsChecked Then
            MultiServerLiveAlarm.IsChecked = False
            MultiServerLiveAlarm.Foreground = Brushes.Gray
            lblShowAlarmAllServer.Foreground = Brushes.Gray
            lblOpenLiveMonitorReceiveAlarm.Foreground = Brushes.White
            Return
        End If
        If Not MultiServerLiveAlarm.IsChecked Then
            lblOpenLiveMonitorReceiveAlarm.Foreground = Brushes.White
            lblShowAlarmAllServer.Foreground = Brushes.White
        End If
    End Sub


    ''' <summary>
    ''' Set by the first Dispose call, so later calls find it True and do nothing more.
    ''' </summary>
    Private _DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance once Dispose has been called.
        GC.SuppressFinalize(Me)
    End Sub

End Class
