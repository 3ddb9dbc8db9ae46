' Code-behind for a window that registers a detected face against an AI server chosen in an
' embedded server tree, or edits or deletes an already registered face. Each constructor builds an
' InformationRegistrationViewModel and makes it the DataContext. The click handlers check the
' DataContext's type and then pass menu, arrow and image actions to the view model. Save and
' Delete show a progress message box bound to the view model, close the window and await the
' server call. They then read the result entry whose IP matches the current server to decide which
' events to raise. Dispose releases the view model once, guarded by a flag.
Imports ASMMSS
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.Windows.Interop
Imports System.Windows.Controls.Primitives
Imports System.IO.MemoryMappedFiles
Imports ElviVex.Plugins.FaceMatching.Common
Imports MediaControl
Imports System.Timers
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Partial Public Class InformationRegistrationWindow
    Implements IDisposable

    ''' <summary>
    ''' Raised after a delete with String.Empty, and after a successful save with the CategoryID
    ''' taken from the result message whose text is "-".
    ''' </summary>
    Public Event OnHandleUpdateCategoryList(newCategory As String)
    ''' <summary>
    ''' Raised after a successful save on the current server, carrying the view model's
    ''' SaveMatchingListID, and only when that ID is not empty.
    ''' </summary>
    Public Event OnHandleUpdateFaceRegisteredItem(matchingListId As String)
    ''' <summary>
    ''' Raised after a delete, only when the current server's result code equals the success text.
    ''' </summary>
    Public Event OnHandleDeleteFaceRegisteredItem()
    Private _ViewModel As InformationRegistrationViewModel
    Private _CurrentMatchingListID As String

    Private _ConditionSearch As ConditionSearchViewModel
    Public Sub New()
        ' This call is required by the designer
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Handler for the server tree's layout request: it writes the absolute screen placement of the
    ''' registration control into the caller's rect through ByRef.
    ''' </summary>
    Private Sub GetRenderPositionScreen(ByRef rect As Rect)
        rect = Utilities.GetAbsolutePlacement(Me.InformationRegistrationControl, True)
    End Sub
    ''' <summary>
    ''' Constructor for a new registration: there is no registered item, the matching ID stays
    ''' empty, and the delete button is hidden.
    ''' </summary>
    Public Sub New(detectFaceItem As BaseDetectItem, faceCategoryList As List(Of String), conditionSearch As ConditionSearchViewModel)
        ' This call is required by the designer
        InitializeComponent()
        _CurrentMatchingListID = String.Empty
        _ConditionSearch = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingSearch, False)
        _ConditionSearch = conditionSearch
        _ViewModel = New InformationRegistrationViewModel(detectFaceItem)
        _ViewModel.CreateCategoryList(faceCategoryList)
        _ViewModel.IsVisibleDelete = False
        Me.DataContext = _ViewModel
        ' The position handler is attached only when the server tree already has a
        ' ServerSelectViewModel as its DataContext at construction time.
        If CType(SearchServerTree.DataContext, ServerSelectViewModel) IsNot Nothing Then
            AddHandler SearchServerTree.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
        End If
        ScrollContentDetectFace.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
    End Sub

    ''' <summary>
    ''' Constructor for editing: the registered item supplies the matching ID when it is not
    ''' Nothing, and the delete button is shown.
    ''' </summary>
    Public Sub New(detectFaceItem As BaseDetectItem, registeredFaceItem As FaceRegisteredItem, faceCategoryList As List(Of String), conditionSearch As ConditionSearchViewModel)
        ' This call is required by the designer
        InitializeComponent()
        _CurrentMatchingListID = String.Empty
        _ConditionSearch = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingSearch, False)
        _ConditionSearch = conditionSearch
        If registeredFaceItem IsNot Nothing Then
            _CurrentMatchingListID = registeredFaceItem.MatchingListId
        End If
        ' Both items go to the view model, so it can start from the registered data and not only
        ' the detected face.
        _ViewModel = New InformationRegistrationViewModel(detectFaceItem, registeredFaceItem)
        _ViewModel.CreateCategoryList(faceCategoryList)
        _ViewModel.IsVisibleDelete = True
        Me.DataContext = _ViewModel
        If CType(SearchServerTree.DataContext, ServerSelectViewModel) IsNot Nothing Then
            AddHandler SearchServerTree.OnHandleRenderPositionLayout, AddressOf GetRenderPositionScreen
        End If
        ScrollContentDetectFace.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub ArrowUp_Click(sender As Object, e As RoutedEventArgs)
        ' The exact-type comparison means a DataContext of any other type, including a subclass,
        ' leaves the click with no effect; True raises the similarity value and False lowers it.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(InformationRegistrationViewModel) Then
            CType(Me.DataContext, InformationRegistrationViewModel).SetSimilarityValue(True)
        End If
    End Sub
    Private Sub ArrowDown_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(InformationRegistrationViewModel) Then
            CType(Me.DataContext, InformationRegistrationViewModel).SetSimilarityValue(False)
        End If
    End Sub
    Private Sub SetAsRepresentiveMenu_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(InformationRegistrationViewModel) Then
            Dim item As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)
            If item IsNot Nothing Then
                Dim detectFaceItem As BaseDetectItem = CType(item.DataContext, BaseDetectItem)
                ' Only a face that has Base64 image data can become the representative image; the
                ' delete and check-area handlers below need only a non-null item.
                If detectFaceItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(detectFaceItem.Base64DetectItem) Then
                    CType(Me.DataContext, InformationRegistrationViewModel).SetAsRePresentativeFaceImage(detectFaceItem)
                End If
            End If
        End If
    End Sub
    Private Sub DeleteFaceDetectMenu_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(InformationRegistrationViewModel) Then
            Dim item As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)
            If item IsNot Nothing Then
                Dim detectFaceItem As BaseDetectItem = CType(item.DataContext, BaseDetectItem)
                If detectFaceItem IsNot Nothing Then
                    CType(Me.DataContext, InformationRegistrationViewModel).DeleteFaceImage(detectFaceItem)
                End If
            End If
        End If
    End Sub
    Private Sub CheckAreaMenu_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(InformationRegistrationViewModel) Then
            Dim item As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)
            If item IsNot Nothing Then
                Dim detectFaceItem As BaseDetectItem = CType(item.DataContext, BaseDetectItem)
                If detectFaceItem IsNot Nothing Then
                    CType(Me.DataContext, InformationRegistrationViewModel).CheckTheFaceArea(detectFaceItem)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Blocks any keystroke that is not a digit, or that would push the value above 100. The new
    ''' text goes in place of the selection: "10" + "5" typed at the end = 105 is blocked, "9" + "9" = 99 is allowed.
    ''' When the box is empty, only the digit check applies.
    ''' </summary>
    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' The sender is assumed to be a TextBox.
        Dim textboxProtect As System.Windows.Controls.TextBox = CType(sender, System.Windows.Controls.TextBox)
        Dim isUpperBoundInput As Boolean = False
        If Not String.IsNullOrWhiteSpace(e.Text) AndAlso Not String.IsNullOrWhiteSpace(textboxProtect.Text) Then
            Dim tmpValue As Integer
            ' If the combined text does not parse, TryParse leaves tmpValue at 0, which counts as
            ' within bounds, so the regex check alone decides.
            Integer.TryParse(Utilities.GetTextAfterInput(textboxProtect, e.Text), tmpValue)
            isUpperBoundInput = CBool(IIf(tmpValue <= 100, False, True))
        End If
        ' Handled = True cancels the keystroke. It is set when the typed text contains any
        ' non-digit or when the result would exceed 100.
        e.Handled = System.Text.RegularExpressions.Regex.IsMatch(e.Text, "[^0-9]+") Or isUpperBoundInput
    End Sub
    Private Sub FaceImage_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(InformationRegistrationViewModel) Then
            Dim detectFaceItem As BaseDetectItem = Nothing
            ' Only a click that lands directly on an Image element can yield a face item; clicks
            ' on borders or other parts of the template leave detectFaceItem as Nothing.
            If e.OriginalSource.GetType() = GetType(System.Windows.Controls.Image) Then
                Dim currentImageSelectFace As System.Windows.Controls.Image = CType(e.OriginalSource, System.Windows.Controls.Image)
                If currentImageSelectFace IsNot Nothing Then
                    detectFaceItem = CType(currentImageSelectFace.DataContext, BaseDetectItem)
                End If
            End If
            ' Only the plus-icon tile opens the dialog for adding a face; clicks on ordinary face
            ' tiles do nothing here.
            If detectFaceItem IsNot Nothing AndAlso detectFaceItem.IsPlusIcon Then
                CType(Me.DataContext, InformationRegistrationViewModel).OpenDialogWindow()
            End If
        End If
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        ' Dispose runs before Close, so the view model is released and the DataContext cleared
        ' while the window is still open.
        Dispose(True)
        Me.Close()
    End Sub

    Private Sub Maximize_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Maximized
        ' The restore and maximize flags are always set as opposites, so only one of the two
        ' caption buttons is visible.
        _ViewModel.IsVisbleRestore = True
        _ViewModel.IsVisbleMaximize = False
    End Sub

    Private Sub Minimize_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub Restore_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Normal
        _ViewModel.IsVisbleRestore = False
        _ViewModel.IsVisbleMaximize = True
    End Sub

    Private Sub WindowBar_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' A single press on the title bar drags the window; a double click toggles between
        ' maximized and normal and flips the same two flags as the caption buttons.
        If e.ClickCount = 1 Then
            Me.DragMove()
        ElseIf e.ClickCount = 2 Then
            If Me.WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
                _ViewModel.IsVisbleRestore = False
                _ViewModel.IsVisbleMaximize = True
            Else
                Me.WindowState = WindowState.Maximized
                _ViewModel.IsVisbleRestore = True
                _ViewModel.IsVisbleMaximize = False
            End If
        End If
    End Sub
    Private Sub txtFirstName_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        'Do Nothing
    End Sub
    Private Sub PreviewPasteExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        'Do Nothing
    End Sub
    Private Async Sub Delete_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Nothing happens unless the Yes/No confirmation returns True.
            If Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DeleteFaceConfirmation, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1D) Then
                Dim viewModel As InformationRegistrationViewModel = CType(Me.DataContext, InformationRegistrationViewModel)
                If viewModel IsNot Nothing Then
                    Dim serverSelected As ServerSelectViewModel = CType(Me.SearchServerTree.DataContext, ServerSelectViewModel)
                    If serverSelected Is Nothing Then
                        Return
                    End If
                    ' The queue and result collection are replaced before the progress box opens,
                    ' so the box shows only this delete's messages. IsChangeData stays True while
                    ' the server call runs.
                    viewModel.MessageQueue = New Queue(Of MessageItem)()
                    viewModel.MessageDataResult = New ObservableCollection(Of MessageItem)()
                    viewModel.IsChangeData = True
                    Utilities.ShowMessageBox(New MessageBox(viewModel))
                    ' The window closes before the delete is awaited; the rest of the method works
                    ' only through the view model and the raised events.
                    Me.Close()
                    Await viewModel.DeleteData(serverSelected.AIServerSelect)
                    viewModel.IsChangeData = False
                    RaiseEvent OnHandleUpdateCategoryList(String.Empty)
                    ' When no result entry matches the current server IP, the ?. yields Nothing,
                    ' the comparison is false, and no delete event is raised.
                    If String.Equals(viewModel.MessageDataResult.FirstOrDefault(Function(msg) msg.IPAddress.Equals(viewModel.CurrentServerIPAddress))?.Code, My.Resources.SuccessText) Then
                        RaiseEvent OnHandleDeleteFaceRegisteredItem()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing unless both the view model and the server tree's selection view model exist.
    ''' </summary>
    Private Async Sub Save_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim serverSelected As ServerSelectViewModel = CType(Me.SearchServerTree.DataContext, ServerSelectViewModel)
            Dim viewModel As InformationRegistrationViewModel = CType(Me.DataContext, InformationRegistrationViewModel)
            If viewModel IsNot Nothing AndAlso serverSelected IsNot Nothing Then
                viewModel.MessageDataResult = New ObservableCollection(Of MessageItem)()
                viewModel.IsChangeData = True
                ' As in Delete, the progress box is bound to the view model and the window closes
                ' before SaveData is awaited.
                Utilities.ShowMessageBox(New MessageBox(viewModel))
                Me.Close()
                Await viewModel.SaveData(serverSelected.AIServerSelect)
                viewModel.IsChangeData = False
                ' Success is judged only by the entry for the current server's IP; results from
                ' other servers do not trigger the follow-up steps.
                If viewModel.MessageDataResult IsNot Nothing AndAlso String.Equals(viewModel.MessageDataResult.FirstOrDefault(Function(msg) msg.IPAddress.Equals(viewModel.CurrentServerIPAddress))?.Code, My.Resources.SuccessText) Then
                    If Not String.IsNullOrEmpty(viewModel.SaveMatchingListID) Then
                        RaiseEvent OnHandleUpdateFaceRegisteredItem(viewModel.SaveMatchingListID)
                    End If
                    Dim categoryMessage As MessageItem = viewModel.MessageDataResult.FirstOrDefault(Function(x) x.Message.Equals("-"))
                    If categoryMessage IsNot Nothing AndAlso Not String.IsNullOrEmpty(categoryMessage.CategoryID) Then
                        RaiseEvent OnHandleUpdateCategoryList(categoryMessage.CategoryID)
                    End If
                    ' The shared search view model reloads its categories, clears its registered
                    ' list and reruns the search with its own cancellation token, so the caller's
                    ' list shows the saved face.
                    Me._ConditionSearch.RefreshFaceCategoryList()
                    Me._ConditionSearch.FaceRegisteredList.Clear()
                    Await _ConditionSearch.SearchActionAsync(_ConditionSearch._CancelTokenSource.Token, False)
                    ' The connection error box appears only after that refresh search, and only
                    ' when either global error flag is set.
                    If BaseClientApi.HasExceptionErrorRequest Or Utilities.HasInternalServerError Then
                        Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1D)
                    End If
                End If

            End If
        Catch ex As Exception
            ' An Async Sub cannot return a Task, so this catch is where failures from the awaited
            ' save and search are logged.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call, so later calls, such as Close_Click followed by a public
    ''' Dispose, do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' The view model is disposed only when it is still the DataContext. Clearing the
                ' DataContext afterwards detaches the bindings from the disposed object.
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(InformationRegistrationViewModel) Then
                    CType(Me.DataContext, InformationRegistrationViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
                If Me._ViewModel IsNot Nothing Then
                    Me._ViewModel = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has already done all the cleanup, so finalization is suppressed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
