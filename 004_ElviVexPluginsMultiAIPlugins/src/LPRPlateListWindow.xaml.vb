' A WPF window that manages LPR groups by passing add, copy, update, remove, save and cancel
' actions from its buttons to the LPRGroupViewModel given to the constructor. The view model is
' kept in a field until the deferred loading step makes it the DataContext. Each button handler
' acts only when DataContext is exactly that view model type, and it returns focus to the name box
' afterwards. Exceptions in the handlers are logged and not rethrown.
Imports System.Reflection
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading
Imports Constants
Imports ElviVex.Media.Utilities

Public Class LPRGroupManageWindow

    ''' <summary>
    ''' DataContext is set from this field only after InitializeScreen finishes, so the
    ''' DataContext-guarded buttons do nothing before then. The close and text-input handlers read
    ''' this field directly instead.
    ''' </summary>
    Private _ViewModel As LPRGroupViewModel

    Public Sub New(groupViewModel As LPRGroupViewModel)
        InitializeComponent()
        txtGroupName.Focus()
        Title = My.Resources.ManageGroupTitle
        _ViewModel = groupViewModel
    End Sub


    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Queuing at Loaded priority lets the window finish its first layout before the loading
        ' overlay is shown.
        Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub() InitializeScreen()))
        ' Detaching the handler keeps screen setup to one run per window if Loaded fires again.
        RemoveHandler Loaded, New RoutedEventHandler(AddressOf Window_Loaded)
    End Sub


    Private Sub InitializeScreen()
        Dim UITaskSource = New CancellationTokenSource()
        ' The task only posts to the dispatcher to dim and disable the body and show the wait
        ' panel. The continuation restores them and assigns DataContext, so the overlay shows only
        ' between those two dispatcher calls.
        Dim uiTask = Task.Factory.StartNew(Sub()
                                               Dispatcher.Invoke(Sub()
                                                                     gridBody.Opacity = 0.5
                                                                     gridBody.IsEnabled = False
                                                                     SpWaitLoadingBody.Visibility = System.Windows.Visibility.Visible
                                                                 End Sub)
                                           End Sub, UITaskSource.Token, TaskCreationOptions.None, TaskScheduler.Current)

        uiTask.ContinueWith(Sub(t)
                                Dispatcher.Invoke(Sub()
                                                      gridBody.Opacity = 1
                                                      gridBody.IsEnabled = True
                                                      SpWaitLoadingBody.Visibility = System.Windows.Visibility.Collapsed
                                                      ' Without a view model, DataContext stays unset and
                                                      ' every guarded button handler becomes a no-op.
                                                      If _ViewModel IsNot Nothing Then
                                                          DataContext = _ViewModel
                                                      End If
                                                  End Sub)
                            End Sub)
    End Sub

    Private Sub WindowHeader_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Limiting this to single clicks stops a double-click on the header from starting a drag.
        If e.ClickCount = 1 Then
            DragMove()
        End If
    End Sub

    Private Sub ClosePopupButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' While the view model reports unsaved changes, the window stays open and only shows a
            ' message. Otherwise listeners are notified of the group change before the window
            ' closes.
            If _ViewModel.IsChangedData Then
                Dim messContentBox As MessageBoxUI = New MessageBoxUI(My.Resources.GroupUnsavedChanges, My.Resources.ManageGroupTitle, Constants.MessageLayoutType.OKLayout, Nothing, True)
                ' This finds the first open window of this type, which is not necessarily this
                ' instance when several are open.
                Dim currentWindow = System.Windows.Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) TypeOf w Is LPRGroupManageWindow)
                If Not currentWindow Is Nothing Then
                    messContentBox.Owner = currentWindow
                End If
                messContentBox.ShowDialog()
            Else
                _ViewModel.NotifyGroupChanged()
                Me.Close()
            End If

        Catch ex As Exception
            ' After logging, the window still closes, even if the failure came from the view
            ' model.
            Logger.WriteException(ex, MethodInfo.GetCurrentMethod().Name)
            Me.Close()
        End Try
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' GetType equality needs the exact type, so a DataContext of a subclass would be
            ' ignored.
            If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(LPRGroupViewModel) Then
                ' The name box is cleared only when the view model reports success, so a rejected
                ' name stays in the box for editing.
                If (CType(DataContext, LPRGroupViewModel).AddOrCopyLPRGroup(txtGroupName.Text)) Then
                    txtGroupName.Text = String.Empty
                End If
            End If
            txtGroupName.Focus()
        Catch ex As Exception
            Logger.WriteException(ex, MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(LPRGroupViewModel) Then
                If (CType(DataContext, LPRGroupViewModel).UpdateLPRGroup(txtGroupName.Text)) Then
                    txtGroupName.Text = String.Empty
                End If
            End If
            txtGroupName.Focus()
        Catch ex As Exception
            Logger.WriteException(ex, MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(LPRGroupViewModel) Then
                DirectCast(DataContext, LPRGroupViewModel).RemoveLPRGroup()
            End If
            txtGroupName.Focus()
        Catch ex As Exception
            Logger.WriteException(ex, MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub txtGroupName_PreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If _ViewModel IsNot Nothing Then
            Dim isValid As Boolean
            ' Validation runs on the box's text before the incoming character is added. The
            ' keystroke is therefore blocked based on the existing text, not on the text it would
            ' produce.
            _ViewModel.ValidationGroupName(DirectCast(sender, System.Windows.Controls.TextBox).Text, isValid)
            If Not isValid Then
                e.Handled = True
            End If
        End If
    End Sub


    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(LPRGroupViewModel) Then
                CType(DataContext, LPRGroupViewModel).SaveLPRGroup()
            End If
            txtGroupName.Focus()
        Catch ex As Exception
            Logger.WriteException(ex, MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(LPRGroupViewModel) Then
                ' After the changes are reverted, the change flag is cleared so closing is no
                ' longer blocked, and the selection flag is reset.
                CType(DataContext, LPRGroupViewModel).CancelChanges()
                CType(DataContext, LPRGroupViewModel).IsChangedData = False
                CType(DataContext, LPRGroupViewModel).IsSelectToUpdateRemove = False
            End If
            txtGroupName.Focus()
        Catch ex As Exception
            Logger.WriteException(ex, MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
