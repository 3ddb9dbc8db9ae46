' Shows the details of one past alarm in a window whose bindings read the view model's selected
' alarm item, and its buttons pass alarm actions to the view model. There are two ways to close
' it. The close button runs ClosePlayBackWindow, which sets _ClosePlayBackStarted before closing,
' so the Closing event it raises returns early rather than repeating the view-model call and
' disposal. Dispose forces a garbage collection, waits for finalizers and asks Windows to trim the
' process working set, at most once per instance. Resizing the window tells the hosted video
' player to resize.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls

Public Class PastAlarmDetailControl
    Implements IDisposable

    Private _ViewModel As PastEventResultViewModel
    Private _VideoController As ASM300VideoPlayer
    Public Const WIDTH_OF_WINDOW As Double = 922

    ''' <summary>
    ''' 使未使用的内存可用，减小C#应用程序占用过多的内存
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function SetProcessWorkingSetSize(ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Integer
    End Function

#Region "Constructors"

    ''' <summary>
    ''' With this constructor _ViewModel stays Nothing and DataContext is unset, so every handler
    ''' guarded by a Nothing check does nothing.
    ''' </summary>
    Public Sub New()

        ' Creates the component.
        InitializeComponent()
    End Sub

    Public Sub New(ByVal viewModel As PastEventResultViewModel)
        ' This call initializes the component.
        InitializeComponent()
        ' The whole view model is kept for the handlers, but DataContext is only
        ' AlarmItemSelected, so XAML bindings resolve against the selected alarm, not the view
        ' model.
        _ViewModel = viewModel
        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = viewModel.AlarmItemSelected


    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Runs for every close, including the one ClosePlayBackWindow triggers; the flag check stops
    ''' that path from calling CloseDetailAlarmItem and Dispose a second time.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        Try
            'dispose all child Unmanaged resources
            If _ClosePlayBackStarted Then Return
            If _ViewModel IsNot Nothing Then
                _ViewModel.CloseDetailAlarmItem(False)
            End If
            Dispose(True)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub CloseDetailAlarmItem_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            ClosePlayBackWindow()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub ClosePlayBackWindow()

        Try
            ' Must be set before CloseWindow, because that raises Closing synchronously and the
            ' handler reads this flag to decide whether to do the cleanup itself.
            _ClosePlayBackStarted = True
            If _ViewModel IsNot Nothing Then
                _ViewModel.CloseDetailAlarmItem(False)
            End If
            SystemCommands.CloseWindow(Me)
            'dispose all child Unmanaged resources
            Dispose(True)
            Me.Close()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Sub btnAlarmSelect_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _ViewModel IsNot Nothing Then
                _ViewModel.OpenActionAlarmSelect()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub FaceRegistrationButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If _ViewModel IsNot Nothing Then
            _ViewModel.OpenFaceRegistrationWindow()
        End If
    End Sub

    ' Flag: Has Dispose already been called? 
    Dim _Disposing As Boolean = False

    ' Set when ClosePlayBackWindow starts, so the Closing handler leaves the work to it.
    Dim _ClosePlayBackStarted As Boolean = False

#End Region

    ''' <summary>
    ''' A first call with True collects, waits for finalizers and trims memory; a first call with
    ''' False only marks the instance done. Any later call returns at once.
    ''' </summary>
    Public Overloads Sub Dispose(ByVal dispose As Boolean)

        If (_Disposing) Then Return
        If dispose Then
            GC.Collect()
            GC.WaitForPendingFinalizers()
            ' Win32 treats -1 for both the minimum and maximum size as a request to remove as many
            ' pages as possible from the working set of the current process.
            SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
        End If
        ' The flag is set only after the work, so if the collection or trim throws, the flag stays
        ' False and a later call tries again.
        _Disposing = True
    End Sub

    ''' <summary>
    ''' The IDisposable entry point always takes the full path, the same as Dispose(True).
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub

    Private Sub WindowBar_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Dragging starts only on a single press, so the second press of a double-click does not
        ' start another DragMove.
        If e.ClickCount = 1 Then
            Me.DragMove()
        End If
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            Dim windowHeight As Double = Me.ActualHeight

            Dim SCALE_FACTOR As Double = 1

            Call Plugin.PluginSDK.GetDisplayMagnification(SCALE_FACTOR)

            ' If Content is Nothing the resize call is skipped; if it holds another type, CType
            ' throws and the Catch below logs it.
            Dim videoController As ASM300VideoPlayer = CType(VideoPlaybackControl.Content, ASM300VideoPlayer)

            If videoController IsNot Nothing Then
                Call videoController.CallChangeSizeEvent()
            End If


        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' The four action buttons share one pattern: send an action name to ActionAlarmRequest, await
    ''' a Boolean, and on False show the same failure message with an OK button. Exceptions thrown
    ''' after the Await are still caught here.
    ''' </summary>
    Private Async Sub btnAlarmChangeStatus_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _ViewModel IsNot Nothing Then
                Dim blnResult = Await _ViewModel.ActionAlarmRequest("ActionAlarmChangeStatus")
                If blnResult = False Then
                    Dim objMessageBoxUI As New MessageBoxUI(My.Resources.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(objMessageBoxUI, False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as btnAlarmChangeStatus_Click, with the action name ActionAlarmSendCGIClose.
    ''' </summary>
    Private Async Sub btnAlarmSendCGIClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _ViewModel IsNot Nothing Then
                Dim blnResult = Await _ViewModel.ActionAlarmRequest("ActionAlarmSendCGIClose")
                If blnResult = False Then
                    Dim objMessageBoxUI As New MessageBoxUI(My.Resources.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(objMessageBoxUI, False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow, with the action name ActionAlarmSendCGIOpen.
    ''' </summary>
    Private Async Sub btnAlarmSendCGIOpen_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _ViewModel IsNot Nothing Then
                Dim blnResult = Await _ViewModel.ActionAlarmRequest("ActionAlarmSendCGIOpen")
                If blnResult = False Then
                    Dim objMessageBoxUI As New MessageBoxUI(My.Resources.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(objMessageBoxUI, False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow, with the action name ActionAlarmSendCGISuspend.
    ''' </summary>
    Private Async Sub btnAlarmSendCGISuspend_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _ViewModel IsNot Nothing Then
                Dim blnResult = Await _ViewModel.ActionAlarmRequest("ActionAlarmSendCGISuspend")
                If blnResult = False Then
                    Dim objMessageBoxUI As New MessageBoxUI(My.Resources.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(objMessageBoxUI, False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
End Class
