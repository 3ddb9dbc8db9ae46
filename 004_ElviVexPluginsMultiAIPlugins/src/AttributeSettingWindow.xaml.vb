' Code-behind for a settings window that, once loaded, builds an AttributeSettingViewModel from
' the camera search model passed to its constructor and binds it as DataContext. Loading runs from
' Window_Loaded into InitializeScreen. It dims and disables the body grid and shows a spinner on
' the UI thread, creates the view model, starts its config load and watchlist fetch, waits for the
' load on a worker task, then restores the grid in a continuation. The Default and Save buttons
' delegate to the view model. The click and drag handlers wrap their work in Try and log failures
' through Logger instead of rethrowing.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading
Partial Public Class AttributeSettingWindow
    Implements IDisposable
    Public Event OnHandleShowAlert(isSuccessfully As Boolean, message As String)

    ''' <summary>
    ''' Stays Nothing until InitializeScreen's UI-thread callback creates it, and the Default and
    ''' Save handlers call into it directly.
    ''' </summary>
    Dim _ViewModel As AttributeSettingViewModel
    Dim _CameraSearchModel As CameraSearchViewModel

    ''' <summary>
    ''' The search model is only stored here; it becomes the view model's constructor argument once
    ''' the window has loaded.
    ''' </summary>
    Sub New(cameraSearchModel As CameraSearchViewModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _CameraSearchModel = cameraSearchModel
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Queuing at Loaded priority lets the initial layout finish before the grid is dimmed and
        ' the view model is built.
        Me.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub()
                                                                            InitializeScreen()
                                                                        End Sub))
        ' Detaching keeps any later Loaded event from building a second view model.
        RemoveHandler Loaded, AddressOf Window_Loaded
    End Sub
    Private Sub InitializeScreen()
        Try
            Dim cancellationTokenSource = New CancellationTokenSource()
            Dim token = cancellationTokenSource.Token
            ' Outside any running task this yields the default scheduler, so the outer lambda runs
            ' off the UI thread and may block.
            Dim ui = TaskScheduler.Current
            Dim loadTask As Task = Nothing
            Task.Factory.StartNew(Sub()
                                      ' Invoke is synchronous, so loadTask is assigned before the
                                      ' check below reads it.
                                      Me.Dispatcher.Invoke(Sub()
                                                               gridBody.Opacity = 0.5
                                                               gridBody.IsEnabled = False
                                                               SpinnerLoading.Visibility = Visibility.Visible
                                                               _ViewModel = New AttributeSettingViewModel(_CameraSearchModel)
                                                               _ViewModel.IsLoading = True
                                                               loadTask = _ViewModel.LoadConfigAsync()
                                                               _ViewModel.GetDataWatchlistAllServer()
                                                               DataContext = _ViewModel
                                                           End Sub)
                                      ' The wait blocks only this pool thread; the load's awaits resume on the
                                      ' UI thread, which Invoke has released.
                                      If loadTask IsNot Nothing Then
                                          ' If the config load faults, Wait throws
                                          ' AggregateException, the outer task faults, and the
                                          ' continuation logs it.
                                          loadTask.Wait()
                                      End If
                                  End Sub, token, TaskCreationOptions.None, ui).ContinueWith(Sub(t As Task)
                                                                                                 ' The continuation runs whether the load succeeded
                                                                                                 ' or failed, so the grid is always re-enabled and
                                                                                                 ' the spinner hidden.
                                                                                                 If t.IsFaulted Then
                                                                                                     Logger.WriteException(t.Exception, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                                 End If
                                                                                                 Me.Dispatcher.Invoke(Sub()
                                                                                                                          gridBody.Opacity = 1
                                                                                                                          gridBody.IsEnabled = True
                                                                                                                          SpinnerLoading.Visibility = Visibility.Hidden
                                                                                                                          ' Guards the case where the UI callback failed
                                                                                                                          ' before the view model was assigned.
                                                                                                                          If _ViewModel IsNot Nothing Then
                                                                                                                              _ViewModel.IsLoading = False
                                                                                                                              DataContext = _ViewModel
                                                                                                                          End If
                                                                                                                      End Sub)
                                                                                             End Sub)
        Catch ex As Exception
            ' Only synchronous failures in setting up the tasks reach this Catch; later failures
            ' surface through the continuation.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Close()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub WindowHeader_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' Restricting to single clicks keeps a double-click on the header from starting a
            ' drag.
            If e.ClickCount = 1 Then
                Me.DragMove()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.Close()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub Default_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Resets the bound view model's attribute settings; the window stays open.
            _ViewModel.DefaulAttributeSettings()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only a flag is set, so a repeated call does nothing further.
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The Try also catches exceptions from the awaited save, which an Async Sub would otherwise
    ''' pass to the dispatcher.
    ''' </summary>
    Private Async Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim isSuccess = Await _ViewModel.SaveData()
            ' On a False result the window stays open so the user can correct and retry.
            If isSuccess Then
                Me.Close()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
