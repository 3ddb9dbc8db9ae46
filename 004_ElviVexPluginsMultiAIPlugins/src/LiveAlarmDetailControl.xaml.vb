' A WPF window that shows the detail of the alarm item selected in a live event view model and
' forwards its button actions to that view model, showing a failure message when an action request
' returns False. Every close path goes through ClosePlayBackWindow, which runs once, tells the
' view model to close the detail and refresh its alarm list from cache, and then disposes.
' Disposing forces a garbage collection and asks Windows to trim the process working set. Resizing
' is passed on to the hosted video player.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Threading
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.FaceMatching.Common.Utilities

Public Class LiveAlarmDetailControl
    Implements IDisposable

#Region "Variables"
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, so every handler checks it before
    ''' use.
    ''' </summary>
    Private _ViewModel As LiveEventResultViewModel
    Private _VideoController As ASM300VideoPlayer
    Public Const WIDTH_OF_WINDOW As Double = 922
    ''' <summary>
    ''' Set by the first Dispose(Boolean) call, so later calls do nothing.
    ''' </summary>
    Private _Disposing As Boolean = False
    ''' <summary>
    ''' Makes ClosePlayBackWindow run once. Closing from the button raises the Closing event, which
    ''' calls ClosePlayBackWindow again, and this flag stops that second pass.
    ''' </summary>
    Private _CloseHandled As Boolean = False
    ''' <summary>
    ''' True when the close began in the Closing event. The window is then already closing, so
    ''' ClosePlayBackWindow does not request a close itself.
    ''' </summary>
    Private _ClosingFromWindow As Boolean = False
#End Region

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Bindings resolve against the selected alarm item, not the view model itself. A Nothing
    ''' viewModel makes the next assignment throw.
    ''' </summary>
    Sub New(viewModel As LiveEventResultViewModel)

        InitializeComponent()
        _ViewModel = viewModel
        DataContext = _ViewModel.AlarmItemSelected
    End Sub

#End Region


    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        Try

            ' Must be set before the call so that ClosePlayBackWindow skips CloseWindow and Close.
            _ClosingFromWindow = True
            ClosePlayBackWindow()

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Private Sub CloseDetailAlarmItem_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            ClosePlayBackWindow()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub ClosePlayBackWindow()
        Try
            ' Coming from the close button, CloseWindow raises Closing, and Window_Closing calls
            ' back into here. This check ends that nested call.
            If _CloseHandled Then
                Return
            End If
            _CloseHandled = True
            If Not _ViewModel Is Nothing Then
                ' The view model drops the detail first, then its list is rebuilt from the cache.
                _ViewModel.CloseDetailAlarmItem(False)
                _ViewModel.UpdateListAlarmFromCache()
            End If
            ' Only the button path gets here with the flag False, so only that path starts the
            ' window close.
            If Not _ClosingFromWindow Then
                SystemCommands.CloseWindow(Me)
            End If
            'you can do all types of closing clean up here.

            Dispose(True)
            If Not _ClosingFromWindow Then
                Close()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub FaceRegistrationButton_Click(sender As Object, e As RoutedEventArgs)
        'Open Face Registration Window
        If Not _ViewModel Is Nothing Then
            _ViewModel.OpenFaceRegistrationWindow()
        End If
    End Sub

    Private Sub btnAlarmSelect_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not _ViewModel Is Nothing Then
                _ViewModel.OpenActionAlarmSelect()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The exception handler is inside the Async Sub because an exception that escaped it would not
    ''' reach the caller. The other three action buttons follow the same pattern and differ only in
    ''' the action name.
    ''' </summary>
    Private Async Sub btnAlarmChangeStatus_Click(sender As Object, e As RoutedEventArgs)

        Try
            If Not _ViewModel Is Nothing Then
                ' A False result, not an exception, is how a failed request is reported and turned
                ' into the message box.
                Dim result As Boolean = Await _ViewModel.ActionAlarmRequest("ActionAlarmChangeStatus")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Async Sub btnAlarmSendCGIClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not _ViewModel Is Nothing Then
                Dim result As Boolean = Await _ViewModel.ActionAlarmRequest("ActionAlarmSendCGIClose")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Async Sub btnAlarmSendCGIOpen_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not _ViewModel Is Nothing Then
                Dim result As Boolean = Await _ViewModel.ActionAlarmRequest("ActionAlarmSendCGIOpen")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Async Sub btnAlarmSendCGISuspend_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not _ViewModel Is Nothing Then
                Dim result As Boolean = Await _ViewModel.ActionAlarmRequest("ActionAlarmSendCGISuspend")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub WindowBar_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Only a single click starts a drag, so a double click on the bar does not move the
        ' window.
        If (e.ClickCount = 1) Then
            DragMove()
        End If
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            ' Skips resize work while the window has no height yet, for example before its first
            ' layout.
            If Not Me.ActualHeight > 0 Then
                Return
            End If
            Dim displayZoom As Double = 1.0
            Plugin.PluginSDK.GetDisplayMagnification(displayZoom)
            ' The player is the content of VideoPlaybackControl. If that content is Nothing,
            ' nothing is resized.
            Dim _VideoController As ASM300VideoPlayer = CType(VideoPlaybackControl.Content, ASM300VideoPlayer)
            If Not _VideoController Is Nothing Then
                _VideoController.CallChangeSizeEvent()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#Region "Disposer"

    ''' <summary>
    ''' Win32 call. Passing -1 for both the minimum and maximum size asks Windows to remove as many
    ''' pages as it can from the process working set.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function SetProcessWorkingSetSize(ByVal hProcess As System.IntPtr, ByVal dwMinimumWorkingSetSize As System.IntPtr, ByVal dwMaximumWorkingSetSize As System.IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Runs its work at most once. With True it forces a full collection, waits for finalizers, and
    ''' then trims the working set, so memory held by the closed window is freed as far as possible.
    ''' </summary>
    Public Overloads Sub Dispose(dispose As Boolean)

        If Not Me._Disposing Then
            If dispose Then
                GC.Collect()
                GC.WaitForPendingFinalizers()
                SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, New System.IntPtr(-1), New System.IntPtr(-1))
            End If
            Me._Disposing = True
        End If
    End Sub

    ''' <summary>
    ''' The IDisposable entry point always takes the full cleanup path.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub
#End Region
End Class
