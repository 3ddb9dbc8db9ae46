' A WPF user control for the license plate list: it lists plates, filters, sorts and deletes them,
' imports them from CSV, and opens add/edit and group management screens. On Loaded,
' InitializeScreen creates the LicensePlateListViewModel, binds it as DataContext and loads group
' data. Nearly every handler after that reads _ViewModel, so they depend on Loaded having run
' first. Searching empties the result grid and asks the view model to fetch plates from the
' server. Sorting hands the current items, a cancellation token and the clicked column to the view
' model. The view model's IsLoaded flag decides whether a search call starts a request or cancels
' the running one, and _CancelTokenSource is replaced at each search, sort and delete.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Threading

''' <summary>
''' Implements IDisposable so the view model can be released; CloseButton_Click removes the control
''' from its parent Grid and then disposes it.
''' </summary>
Public Class LicensePlateListControl
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Nothing until InitializeScreen runs after Loaded, and set back to Nothing by Dispose.
    ''' </summary>
    Private _ViewModel As LicensePlateListViewModel ' View model.
    Private VehicleFillterControl As UploadPictureControl
    ''' <summary>
    ''' A new source is created at the start of each search, sort and delete; the cancel branch of
    ''' SearchLicensePlateData cancels and disposes whichever one is current.
    ''' </summary>
    Private _CancelTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Set only by the constructor that takes it, and handed to the view model in InitializeScreen;
    ''' the parameterless constructor leaves it Nothing.
    ''' </summary>
    Private _GroupViewModel As LPRGroupViewModel
    ''' <summary>
    ''' Holds at most one edit overlay at a time; it is set back to Nothing when that overlay raises
    ''' CloseRequested.
    ''' </summary>
    Private licensePlateEditControl As LicensePlateEditControl
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the control.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Stores the group view model and sizes the grid; the list view model itself is not created
    ''' until the Loaded event.
    ''' </summary>
    Public Sub New(groupViewModel As LPRGroupViewModel)
        InitializeComponent()
        _GroupViewModel = groupViewModel
        ' Uses the control's Height property rather than ActualHeight, so the size applied here
        ' depends on a Height being set at this point.
        CalculateAndUpdateLayout()
    End Sub

    ''' <summary>
    ''' Fits the result grid to the control height minus a 35 pixel bottom margin, then gives its
    ''' inner ScrollViewer the same height and scrolls it to the top. For example, a Height of 600
    ''' gives the grid and the ScrollViewer a height of 565. Dispatcher.Invoke runs the work
    ''' synchronously on the UI thread, so the expander handlers can call this directly.
    ''' </summary>
    Private Sub CalculateAndUpdateLayout()
        Application.Current.Dispatcher.Invoke(
            Sub()
                Dim parentHeight As Double = Me.Height

                Dim bottomMargin As Integer = 35

                If gridWatchlistResult IsNot Nothing Then
                    gridWatchlistResult.Height = parentHeight - bottomMargin
                    gridWatchlistResult.InvalidateArrange()
                    gridWatchlistResult.InvalidateMeasure()
                    gridWatchlistResult.InvalidateVisual()
                    ' The forced layout pass applies the grid's template, so the ScrollViewer
                    ' searched for next exists in the visual tree.
                    gridWatchlistResult.UpdateLayout()

                    Dim innerScrollViewer As ScrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(gridWatchlistResult)
                    If innerScrollViewer IsNot Nothing Then
                        innerScrollViewer.Height = gridWatchlistResult.Height
                        innerScrollViewer.ScrollToTop()
                        innerScrollViewer.InvalidateScrollInfo()
                        innerScrollViewer.InvalidateArrange()
                        innerScrollViewer.InvalidateMeasure()
                        innerScrollViewer.InvalidateVisual()
                        innerScrollViewer.UpdateLayout()
                        innerScrollViewer.Margin = New Thickness(0, 0, 0, 0)
                    End If
                End If
            End Sub)
    End Sub
    ''' <summary>
    ''' Defers InitializeScreen at Loaded priority, so it runs after the current load work has
    ''' finished. The handler then unsubscribes, so a later Loaded, such as after re-adding the
    ''' control to a tree, does not build a second view model.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub()
                                                                            InitializeScreen()
                                                                        End Sub))
        RemoveHandler Me.Loaded, AddressOf Window_Loaded
    End Sub
    ''' <summary>
    ''' Imports a CSV file chosen by the user. The file is read on a background task through
    ''' Utilities.ReadCSVImportLPR, whose returned path is converted to Base64 into the view model
    ''' before the import runs. A continuation then restores the UI, deletes that file and searches
    ''' again if the import succeeded. IsImporting makes any click during an import do nothing.
    ''' </summary>
    Private Sub ImportButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not _ViewModel.IsImporting Then
                Dim tokenSource As New CancellationTokenSource()
                Dim result As Boolean = True
                Dim FilePath As String = ""
                ' The filter limits the dialog to .csv files, and RestoreDirectory puts the
                ' process's current directory back after the dialog closes.
                Dim openFileDlg As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog() With {.RestoreDirectory = True, .Filter = "CSV File (.csv)|*.csv"}

                If openFileDlg.ShowDialog(System.Windows.Application.Current.MainWindow.Owner) = System.Windows.Forms.DialogResult.OK Then
                    ' Set before the task starts, so a second click is ignored until the
                    ' continuation clears the flag.
                    _ViewModel.IsImporting = True
                    If _ViewModel IsNot Nothing Then
                        ' A click handler runs outside any task, so TaskScheduler.Current is the
                        ' default thread pool scheduler. The body therefore runs off the UI
                        ' thread, and its UI changes go through Dispatcher.Invoke.
                        Task.Factory.StartNew(Sub()
                                                  Me.Dispatcher.Invoke(Sub()
                                                                           Me.gridBody.Opacity = 0.5
                                                                           Me.gridBody.IsEnabled = False
                                                                           Me.SpWaitLoadingBody.Visibility = Windows.Visibility.Visible
                                                                           _ViewModel.IsLoaded = False
                                                                       End Sub)
                                                  ' The filter button shows Cancel for the length of
                                                  ' the import and is set back to Search in the
                                                  ' continuation.
                                                  _ViewModel.FilterButtonText = My.Resources.Resources.Cancel
                                                  FilePath = Utilities.ReadCSVImportLPR(openFileDlg.FileName, result)
                                                  ' Import only when reading reported success through
                                                  ' result and produced a path.
                                                  If result AndAlso FilePath IsNot Nothing Then
                                                      _ViewModel.LicensePlateCSVFile = Utilities.ConvertCSVtoBase64(FilePath)
                                                      _ViewModel.ImportLicensePlateListFromCSV()
                                                  End If
                                              End Sub, tokenSource.Token, TaskCreationOptions.None, TaskScheduler.Current).ContinueWith(Sub(t)
                                                                                                                                            ' A faulted task sets result to False, so no search
                                                                                                                                            ' follows the import; the exception is logged.
                                                                                                                                            If t.IsFaulted Then
                                                                                                                                                result = False
                                                                                                                                                Logger.WriteException(t.Exception, System.Reflection.MethodBase.GetCurrentMethod.Name)
                                                                                                                                            End If
                                                                                                                                            ' UI state is restored whether the task succeeded or
                                                                                                                                            ' faulted.
                                                                                                                                            Me.Dispatcher.Invoke(Sub()
                                                                                                                                                                     Me.gridBody.Opacity = 1
                                                                                                                                                                     Me.gridBody.IsEnabled = True
                                                                                                                                                                     _ViewModel.IsLoaded = True
                                                                                                                                                                     Me.SpWaitLoadingBody.Visibility = Windows.Visibility.Collapsed
                                                                                                                                                                     _ViewModel.IsImporting = False
                                                                                                                                                                     _ViewModel.FilterButtonText = My.Resources.Resources.Search
                                                                                                                                                                     If _ViewModel IsNot Nothing Then
                                                                                                                                                                         Me.DataContext = _ViewModel
                                                                                                                                                                     End If
                                                                                                                                                                     ' The file whose path ReadCSVImportLPR returned is
                                                                                                                                                                     ' deleted after every attempt; the existence check
                                                                                                                                                                     ' covers a task that failed before a path was
                                                                                                                                                                     ' assigned.
                                                                                                                                                                     If File.Exists(FilePath) Then
                                                                                                                                                                         File.Delete(FilePath)
                                                                                                                                                                     End If
                                                                                                                                                                     ' The list is reloaded from the server only after a
                                                                                                                                                                     ' successful import.
                                                                                                                                                                     If result Then
                                                                                                                                                                         SearchLicensePlateData()
                                                                                                                                                                     End If
                                                                                                                                                                 End Sub)
                                                                                                                                        End Sub)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Catches errors raised while opening the dialog or starting the task; errors inside
            ' the task are handled in the continuation instead.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the edit overlay in create mode: the selected item is cleared, the list screen flag is
    ''' turned off, and the title is set to the new-plate text before the control is added on top of
    ''' gridMain.
    ''' </summary>
    Private Sub BtnAddNew_Click(sender As Object, e As RoutedEventArgs)
        If _ViewModel IsNot Nothing Then
            _ViewModel.LicensePlateItemSelected = Nothing
            _ViewModel.IsLicensePlateListScreen = False
            _ViewModel.IsNotPopup = True
            _ViewModel.RegistrationPlateTitle = My.Resources.Resources.NewLicensePlateTitle
            licensePlateEditControl = New LicensePlateEditControl(_ViewModel, False)
            licensePlateEditControl.Margin = New Thickness(0, 0, 0, 5)
            ' When the owner section is hidden, the photo and drag areas are moved down and the
            ' drag area is made 310 high; btnEditLicensePlate_Click applies the same adjustment,
            ' so both places need to change together.
            If Not _ViewModel.IsVisibleOwner Then
                licensePlateEditControl.bdPhoto.Margin = New Thickness(0, 20, 0, 0)
                licensePlateEditControl.borderDrag.Margin = New Thickness(0, 40, 0, 0)
                licensePlateEditControl.borderDrag.Height = 310
                licensePlateEditControl.imageDrag.Margin = New Thickness(20, 60, 0, 20)
            End If
            ' The handler removes the overlay from gridMain and drops the reference when the edit
            ' control asks to close.
            AddHandler licensePlateEditControl.CloseRequested, AddressOf licensePlateEditControl_CloseRequested
            gridMain.Children.Add(licensePlateEditControl)
        End If
    End Sub
    ''' <summary>
    ''' Asks for confirmation, then awaits DeleteLicensePlates with a fresh token. Only cancellation
    ''' is caught and logged here.
    ''' </summary>
    Private Async Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If _ViewModel Is Nothing Then
            Return
        End If
        ' Returns True only when the user answers Yes in the YesNo layout.
        Dim isConfirm As Boolean = Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.DeleteLicensePlateConfirmMessage, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1)
        If Not isConfirm Then
            Return
        End If
        _CancelTokenSource = New CancellationTokenSource()
        _ViewModel.IsCancelSearchRequest = False
        Try
            Await DeleteLicensePlates(_CancelTokenSource.Token)
            ' DeleteLicensePlates resets this shared flag before it deletes anything, so it
            ' reflects only this delete run.
            If BaseClientApi.HasExceptionErrorRequest Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If
        Catch ex As OperationCanceledException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' The popup position is computed before the popup is opened, so it appears under the button.
    ''' </summary>
    Private Sub SettingButton_Click(sender As Object, e As RoutedEventArgs)
        DrawingRectangleBorder()
        If _ViewModel IsNot Nothing Then
            _ViewModel.IsOpenSettingPopup = True
        End If
    End Sub
    ''' <summary>
    ''' Places ExportPopup just below SettingButtonBorder in screen coordinates, with its right edge
    ''' at the button's right edge. If the popup would pass the bottom of the screen, its top is
    ''' moved to the screen height minus the popup's ActualHeight. For example, on a 1080-high
    ''' screen with the button top at 900 and MinHeight 30, startTop is 969; a 200-high popup would
    ''' reach 1169, so its top becomes 880. BorderCommon is then placed inside the popup over the
    ''' button's area, inset by 2 pixels on each side.
    ''' </summary>
    Public Sub DrawingRectangleBorder()
        ' Forces a layout pass so GetAbsolutePlacement reads the button's current position.
        SettingButtonBorder.InvalidateMeasure()
        SettingButtonBorder.InvalidateArrange()
        SettingButtonBorder.InvalidateVisual()
        SettingButtonBorder.UpdateLayout()

        Dim absoluteLocation As Rect = Utilities.GetAbsolutePlacement(SettingButtonBorder, True)
        Dim startTop As Double = absoluteLocation.Top + 39 + SettingButtonBorder.MinHeight
        ' The screen that holds the main window supplies the bottom limit the popup must stay
        ' within.
        Dim currentScreen As System.Windows.Forms.Screen = ASM300VideoPlayer.GetScreenFrom(System.Windows.Application.Current.MainWindow)
        Dim marginTop As Double = currentScreen.Bounds.Height - startTop - ExportPopup.ActualHeight
        ExportPopup.VerticalOffset = IIf(startTop + ExportPopup.Height > currentScreen.Bounds.Height, startTop + marginTop, startTop)
        ExportPopup.HorizontalOffset = absoluteLocation.Right - ExportPopup.Width
        Dim marginCommon As Double = 2
        ' Converting to Integer rounds to whole pixels. In the unclamped case this equals the
        ' button's MinHeight, for example 30.
        Dim marginTopCommon As Integer = ExportPopup.VerticalOffset - absoluteLocation.Top - 39
        Dim marginLeftCommon As Integer = absoluteLocation.Left - ExportPopup.HorizontalOffset + marginCommon
        BorderCommon.Margin = New Thickness(marginLeftCommon, marginTopCommon, 0, 0)
        BorderCommon.Width = absoluteLocation.Width - (marginCommon * 2)
    End Sub
    ''' <summary>
    ''' Toggles the choice popup open or closed on each click.
    ''' </summary>
    Private Sub OpenFilter_Click(sender As Object, e As RoutedEventArgs)
        If _ViewModel IsNot Nothing Then
            _ViewModel.IsOpenChoicePopup = Not _ViewModel.IsOpenChoicePopup
        End If
    End Sub

    ''' <summary>
    ''' While the view model is not loaded (during the first load, an import or a delete),
    ''' SearchLicensePlateData takes its cancel branch instead of searching.
    ''' </summary>
    Private Sub btnApplyFilter_Click(sender As Object, e As RoutedEventArgs)
        SearchLicensePlateData()
    End Sub

    ''' <summary>
    ''' Each entry is a ListViewItem whose Tag holds the mode value. IsNotSingleCheck is False only
    ''' while SelectedMode is assigned and is set back to True right after.
    ''' </summary>
    Private Sub listViewSelectMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count <> 0 Then
            Dim selectValue = (CType(e.AddedItems(0), ListViewItem)).Tag
            If _ViewModel IsNot Nothing Then
                _ViewModel.IsNotSingleCheck = False
                _ViewModel.SelectedMode = selectValue
                _ViewModel.IsNotSingleCheck = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the popup opens with no mode set in the view model, the list selection is cleared, so
    ''' choosing the same entry again still raises SelectionChanged. The popup's child is expected
    ''' to be a Grid.
    ''' </summary>
    Private Sub SelectChoicePopup_Opened(sender As Object, e As EventArgs)
        Dim popup As Popup = TryCast(sender, Popup)
        Dim panel As Grid = TryCast(popup.Child, Grid)
        For Each item In panel.Children
            If TypeOf (item) Is ListView Then
                Dim listViewSelectMode As ListView = TryCast(item, ListView)
                If _ViewModel.SelectedMode Is Nothing Then
                    listViewSelectMode.SelectedItem = Nothing
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the style chosen by the grid's "RowStyleSelector" resource each time a row is
    ''' loaded. LoadingRow also fires when a virtualized row container is reused, so a recycled row
    ''' gets a style for its new item.
    ''' </summary>
    Private Sub DataGrid_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        Dim dataGrid As DataGrid = TryCast(sender, DataGrid)
        If dataGrid IsNot Nothing Then
            Dim rowStyleSelector As CustomRowStyleSelector = TryCast(dataGrid.Resources("RowStyleSelector"), CustomRowStyleSelector)
            If rowStyleSelector IsNot Nothing Then
                e.Row.Style = rowStyleSelector.SelectStyle(e.Row.Item, e.Row)
            End If
        End If
    End Sub

#End Region

#Region "Initialize screen"
    ''' <summary>
    ''' Creates the view model and loads group data. The whole body runs inside Dispatcher.Invoke,
    ''' so GetGroupData runs on the UI thread while the pool task waits for it. The continuation
    ''' then re-enables the UI.
    ''' </summary>
    Private Sub InitializeScreen()
        Dim tokenSource As New CancellationTokenSource()
        Task.Factory.StartNew(Sub()
                                  Me.Dispatcher.Invoke(Sub()
                                                           _ViewModel = New LicensePlateListViewModel()
                                                           Me.gridBody.Opacity = 0.5
                                                           Me.gridBody.IsEnabled = False
                                                           Me.SpWaitLoadingBody.Visibility = Windows.Visibility.Visible
                                                           If _ViewModel IsNot Nothing Then
                                                               Me.DataContext = _ViewModel
                                                               _ViewModel.IsLoaded = False
                                                               _ViewModel.FilterButtonText = My.Resources.Resources.Search
                                                               ' The group view model is assigned before
                                                               ' GetGroupData is called.
                                                               _ViewModel.GroupViewModel = _GroupViewModel
                                                               _ViewModel.GetGroupData()
                                                           End If

                                                       End Sub)

                              End Sub, tokenSource.Token, TaskCreationOptions.None, TaskScheduler.Current).ContinueWith(Sub(t)
                                                                                                                            ' Runs whether or not the task faulted, so the wait
                                                                                                                            ' indicator is always hidden.
                                                                                                                            Me.Dispatcher.Invoke(Sub()
                                                                                                                                                     Me.gridBody.Opacity = 1
                                                                                                                                                     Me.gridBody.IsEnabled = True
                                                                                                                                                     Me.SpWaitLoadingBody.Visibility = Windows.Visibility.Collapsed
                                                                                                                                                     _ViewModel.IsLoaded = True
                                                                                                                                                 End Sub)
                                                                                                                        End Sub)
    End Sub
#End Region

#Region "Search LicensePlate"

    ''' <summary>
    ''' Check the datacontext has been modified.
    ''' </summary>
    ''' <returns></returns>
    Public Function AlreadyChangeData() As Boolean
        ' Returns False and shows a warning when the bound view model has unsaved changes. It
        ' returns True otherwise, including when no DataContext is set. The check compares exact
        ' types, so a type derived from LicensePlateListViewModel is not matched.
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(LicensePlateListViewModel) AndAlso CType(Me.DataContext, LicensePlateListViewModel).IsChangedData) Then
            Dim message = New MessageBoxUI(My.Resources.Resources.LicensePlateUnsavedChanges, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
            Utilities.ShowMessageBox(message, False, True, 1)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Search license plate data.
    ''' </summary>
    Private Sub SearchLicensePlateData()
        ' Plays two roles, chosen by IsLoaded. When IsLoaded is True, it checks the filter
        ' lengths, empties the grid and fetches plates synchronously. When IsLoaded is False, it
        ' cancels the running work and restores the UI. In both cases the Finally block leaves
        ' IsLoaded True.
        Try
            ' The selection mode is reset before either branch runs.
            _ViewModel.SelectedMode = My.Resources.Resources.DeselectAll
            If _ViewModel.IsLoaded Then
                ' Filter length limits: 32 characters for the plate number and 512 for each owner
                ' name. A 33-character plate shows a message and returns without sending any
                ' request.
                If _ViewModel.FilterLicensePlateVM.LicensePlateNumber IsNot Nothing AndAlso _ViewModel.FilterLicensePlateVM.LicensePlateNumber.Length > 32 Then
                    Dim message = New MessageBoxUI(My.Resources.Resources.LicensePlateNumberExceedMessage, My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(message, False, True, 1)
                    Return
                End If
                If _ViewModel.FilterLicensePlateVM.OwnerFirstName IsNot Nothing AndAlso _ViewModel.FilterLicensePlateVM.OwnerFirstName.Length > 512 Then
                    Dim message = New MessageBoxUI(String.Format(My.Resources.Resources.OwnerNameExceedMessage, My.Resources.Resources.OwnerFirstName), My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(message, False, True, 1)
                    Return
                End If
                If _ViewModel.FilterLicensePlateVM.OwnerLastName IsNot Nothing AndAlso _ViewModel.FilterLicensePlateVM.OwnerLastName.Length > 512 Then
                    Dim message = New MessageBoxUI(String.Format(My.Resources.Resources.OwnerNameExceedMessage, My.Resources.Resources.OwnerLastName), My.Resources.Resources.LicensePlateTitle, Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(message, False, True, 1)
                    Return
                End If
                If _ViewModel Is Nothing Then
                    Return
                End If
                ' Each search gets its own source; the previous one is not cancelled here.
                _CancelTokenSource = New CancellationTokenSource()
                _ViewModel.IsCancelSearchRequest = False

                Application.Current.Dispatcher.Invoke(
                Sub()
                    grdResult.IsEnabled = False

                    ' The grid is given an empty collection before the view model's list is
                    ' replaced, so the old rows are dropped together with their containers.
                    gridWatchlistResult.ItemsSource = New ObservableCollection(Of LicensePlateItem)()
                    ' Create new LicensePlate items.
                    _ViewModel.LicensePlateItems = New ObservableCollection(Of LicensePlateItem)()
                    If gridWatchlistResult.ItemsSource IsNot Nothing Then
                        CollectionViewSource.GetDefaultView(gridWatchlistResult.ItemsSource).Refresh()
                    End If

                    Dim scrollViewer As ScrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(gridWatchlistResult)
                    If scrollViewer IsNot Nothing Then ' Move scrollbar to top position.
                        scrollViewer.ScrollToTop()
                    End If

                    ' After the old rows are released, a collection is forced and
                    ' Utilities.SetProcessWorkingSetSize is called with -1, -1, which for the
                    ' Win32 call of that name asks Windows to trim the working set.
                    GC.Collect()
                    GC.SuppressFinalize(Me)
                    Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
                End Sub)
                ' Runs on the calling thread, so this method returns only after the server fetch
                ' ends.
                InitializeSearchLicensePlate(_CancelTokenSource)
                ' InitializeSearchLicensePlate resets this flag first, so it reflects only this
                ' search.
                If BaseClientApi.HasExceptionErrorRequest Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            Else

                grdResult.Opacity = 1
                grdResult.IsEnabled = True
                SpWaitLoadingBody.Visibility = Windows.Visibility.Collapsed
                _ViewModel.FilterButtonText = My.Resources.Resources.Search
                ' Sets the cancel flag in the view model as well as cancelling the token, then
                ' disposes the source; the next search creates a new one.
                _ViewModel.IsCancelSearchRequest = True
                _ViewModel.IsLoaded = True
                If _CancelTokenSource IsNot Nothing Then
                    _CancelTokenSource.Cancel()
                    _CancelTokenSource.Dispose()
                End If
            End If
        Catch ex As OperationCanceledException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Finally
            ' Runs after validation returns too, so IsLoaded is True whichever path was taken.
            Application.Current.Dispatcher.Invoke(
                Sub()
                    _ViewModel.IsLoaded = True
                    GC.Collect()
                    GC.SuppressFinalize(Me)
                    Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
                End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the UI on the dispatcher, then has the view model delete plates and report success
    ''' and failure counts. From the counts it builds one message. For example, 3 deleted and 1
    ''' failed gives a success line followed by a failure line, while 0 and 0 gives an empty message
    ''' and no dialog. If the token is already cancelled when the task starts, the awaited task
    ''' throws OperationCanceledException to the caller.
    ''' </summary>
    Private Async Function DeleteLicensePlates(token As CancellationToken) As Task
        Await Task.Factory.StartNew(Sub()
                                        Me.Dispatcher.Invoke(Sub()
                                                                 _ViewModel.IsLoaded = False
                                                                 _ViewModel.IsCancelSearchRequest = False
                                                                 _ViewModel.FilterButtonText = My.Resources.Resources.Cancel
                                                                 Dim scroll As ScrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(Me.gridWatchlistResult)
                                                                 If scroll IsNot Nothing Then
                                                                     scroll.ScrollToTop()
                                                                 End If
                                                             End Sub)
                                        ' Skips the deletion if a cancel request arrived after the
                                        ' UI preparation above.
                                        If Not _ViewModel.IsCancelSearchRequest Then

                                            Dim deleteSuccess As Integer = 0
                                            Dim deleteFailure As Integer = 0
                                            BaseClientApi.HasExceptionErrorRequest = False
                                            ' Both counters start at zero and are read back after
                                            ' the call to build the message.
                                            _ViewModel.DeleteLicensePlates(deleteSuccess, deleteFailure, token)
                                            Dim message As String = String.Empty
                                            If deleteSuccess > 0 Then
                                                message &= String.Format(My.Resources.Resources.DeleteItemsSuccessMessage, deleteSuccess) & Environment.NewLine
                                            End If
                                            If deleteFailure > 0 Then
                                                message &= String.Format(My.Resources.Resources.DeleteItemsFailureMessage, deleteFailure)
                                            End If
                                            ' Show message after finish delete.
                                            Me.Dispatcher.Invoke(Sub()
                                                                     If Not String.IsNullOrEmpty(message) Then
                                                                         Utilities.ShowMessageBox(New MessageBoxUI(message, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.Resources.ReopenEventMonitorMessage, False), False, True, 1)
                                                                     End If
                                                                 End Sub)
                                        End If

                                    End Sub, token)
        ' Runs only when the awaited task finishes without throwing.
        Me.Dispatcher.Invoke(Sub()
                                 _ViewModel.FilterButtonText = My.Resources.Resources.Search
                                 _ViewModel.IsLoaded = True
                             End Sub)
    End Function

    ''' <summary>
    ''' Resets the shared error flag, so callers can check it after the request returns.
    ''' </summary>
    Private Sub InitializeSearchLicensePlate(tokenSource As CancellationTokenSource)
        BaseClientApi.HasExceptionErrorRequest = False
        SearchLicensePlateRequest(tokenSource)
    End Sub

    ''' <summary>
    ''' Does nothing if the token is already cancelled. After the fetch, it clears the sort arrow on
    ''' the matching column in both gridHeader and gridWatchlistResult, which are paired by
    ''' SortMemberPath, so a fresh load shows no sort direction. Exceptions are logged and not
    ''' rethrown.
    ''' </summary>
    Public Sub SearchLicensePlateRequest(tokenSource As CancellationTokenSource)
        Try
            If tokenSource.IsCancellationRequested Then
                Return
            End If
            _ViewModel.GetLicensePlateFromServer(tokenSource.Token)
            If _ViewModel.CurrentSortColumn IsNot Nothing Then
                gridHeader.Columns.Where(Function(a) a.SortMemberPath = _ViewModel.CurrentSortColumn.SortMemberPath).FirstOrDefault().SortDirection = Nothing
                gridWatchlistResult.Columns.Where(Function(a) a.SortMemberPath = _ViewModel.CurrentSortColumn.SortMemberPath).FirstOrDefault().SortDirection = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

#End Region

#Region "LicensePlate Edit"

    Private Sub btnEditLicensePlate_Click(sender As Object, e As RoutedEventArgs)
        ' DirectCast throws if the sender is not a Button, so the null test below only covers a
        ' Nothing sender.
        Dim button As Button = DirectCast(sender, Button)

        If button IsNot Nothing AndAlso button.DataContext IsNot Nothing AndAlso TypeOf button.DataContext Is LicensePlateItem Then
            _ViewModel.IsLicensePlateListScreen = False
            _ViewModel.IsNotPopup = True
            ' The row's own item becomes the selected item, and a deep copy is kept as
            ' LicensePlateItemOld beside it.
            _ViewModel.LicensePlateItemSelected = button.DataContext
            _ViewModel.LicensePlateItemOld = Utilities.DeepCopy(DirectCast(button.DataContext, LicensePlateItem))
            If _ViewModel.LicensePlateItemOld IsNot Nothing Then
                ' ExpireDateValue on the copy is reassigned directly from the original item after
                ' the deep copy.
                _ViewModel.LicensePlateItemOld.ExpireDateValue = DirectCast(button.DataContext, LicensePlateItem).ExpireDateValue
            End If
            _ViewModel.RegistrationPlateTitle = My.Resources.Resources.EditLicensePlateTitle
            licensePlateEditControl = New LicensePlateEditControl(_ViewModel, False)
            licensePlateEditControl.Margin = New Thickness(0, 0, 0, 5)
            If Not _ViewModel.IsVisibleOwner Then
                licensePlateEditControl.bdPhoto.Margin = New Thickness(0, 20, 0, 0)
                licensePlateEditControl.borderDrag.Margin = New Thickness(0, 40, 0, 0)
                licensePlateEditControl.borderDrag.Height = 310
                licensePlateEditControl.imageDrag.Margin = New Thickness(20, 60, 0, 20)
            End If
            AddHandler licensePlateEditControl.CloseRequested, AddressOf Me.licensePlateEditControl_CloseRequested

            gridMain.Children.Add(licensePlateEditControl)
        End If
    End Sub
#End Region

#Region "Common methods"

    ''' <summary>
    ''' Acts on the field rather than on sender: it removes the current overlay, unsubscribes and
    ''' releases it. A second call finds Nothing and does nothing.
    ''' </summary>
    Private Sub licensePlateEditControl_CloseRequested(sender As Object, e As EventArgs)
        If licensePlateEditControl IsNot Nothing Then
            gridMain.Children.Remove(licensePlateEditControl)

            RemoveHandler licensePlateEditControl.CloseRequested, AddressOf Me.licensePlateEditControl_CloseRequested
            licensePlateEditControl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Opens the group management window modally after clearing the group name and selection, so it
    ''' opens with no group chosen.
    ''' </summary>
    Private Sub BtnManageGroup_Click(sender As Object, e As RoutedEventArgs)
        Dim element As Button = TryCast(sender, Button)

        If Nothing IsNot element Then
            _ViewModel.GroupViewModel.GroupName = String.Empty
            _ViewModel.GroupViewModel.LPRGroupItemSelected = Nothing
            Dim LPRGroupManageWindow As New LPRGroupManageWindow(_ViewModel.GroupViewModel)

            ' An open FaceGroupItemAdvancedPopup or LicensePlateGroupItemAdvancedPopup becomes the
            ' owner if one exists; otherwise the main window's owner is used.
            Dim windowOwner As Window = Application.Current.Windows.OfType(Of Window).FirstOrDefault(Function(w) TypeOf w Is FaceGroupItemAdvancedPopup OrElse TypeOf w Is LicensePlateGroupItemAdvancedPopup)
            If Not windowOwner Is Nothing Then
                LPRGroupManageWindow.Owner = windowOwner
            Else
                LPRGroupManageWindow.Owner = Application.Current.MainWindow.Owner
            End If

            LPRGroupManageWindow.Focus()
            LPRGroupManageWindow.Activate()
            LPRGroupManageWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            LPRGroupManageWindow.ShowInTaskbar = False
            Utilities.ScaleWindowDialog(LPRGroupManageWindow, True, 1)
            ' Blocks until the window closes.
            LPRGroupManageWindow.ShowDialog()
        End If

    End Sub
#Region "Sort"
    ''' <summary>
    ''' Returns at once when no items are listed. Otherwise it keeps the grid's current items,
    ''' empties the grid, works out the direction and passes everything to the view model's
    ''' LicensePlateSortData. Because e.Handled is left False, the DataGrid's own sort handling for
    ''' gridHeader still runs after this handler returns.
    ''' </summary>
    Private Sub gridHeader_Sorting(sender As Object, e As DataGridSortingEventArgs)
        Try
            If _ViewModel.LicensePlateItems Is Nothing OrElse Not _ViewModel.LicensePlateItems.Any Then
                Return
            End If

            _CancelTokenSource = New CancellationTokenSource()
            _ViewModel.IsCancelSearchRequest = False

            Dim isVerifyDel As Boolean = False
            ' Read from the first header item and passed on to the sort.
            If _ViewModel.HeaderItems IsNot Nothing AndAlso _ViewModel.HeaderItems.Any Then
                isVerifyDel = _ViewModel.HeaderItems(0).IsEnableLinkDelete
            End If

            Dim oTempWatchlistList As New ObservableCollection(Of LicensePlateItem)
            Application.Current.Dispatcher.Invoke(
                Sub()
                    ' Captured before the grid is emptied; if the grid had no source, this is
                    ' Nothing and the method returns before sorting.
                    oTempWatchlistList = gridWatchlistResult.ItemsSource
                    grdResult.IsEnabled = False
                    gridWatchlistResult.ItemsSource = New ObservableCollection(Of LicensePlateItem)()

                    ' Create new LicensePlate items.
                    _ViewModel.LicensePlateItems = New ObservableCollection(Of LicensePlateItem)()
                    If gridWatchlistResult.ItemsSource IsNot Nothing Then
                        CollectionViewSource.GetDefaultView(gridWatchlistResult.ItemsSource).Refresh()
                    End If

                    Dim scrollViewer As ScrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(gridWatchlistResult)
                    If scrollViewer IsNot Nothing Then ' Move scrollbar to top position.
                        scrollViewer.ScrollToTop()
                    End If

                    GC.Collect()
                    GC.SuppressFinalize(Me)
                    Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
                End Sub)

            Dim currentSortColumn As DataGridColumn = e.Column
            Dim currentDirection As ComponentModel.ListSortDirection
            Dim columnHeaderValue = gridWatchlistResult.Columns.FirstOrDefault(Function(a) a.SortMemberPath = currentSortColumn.SortMemberPath)
            If currentSortColumn.SortDirection Is Nothing Then
                currentSortColumn.SortDirection = ComponentModel.ListSortDirection.Ascending
            End If
            currentDirection = currentSortColumn.SortDirection
            If currentSortColumn.SortDirection Is Nothing OrElse currentSortColumn.SortDirection = 1 Then
                currentSortColumn.SortDirection = ComponentModel.ListSortDirection.Ascending
            Else
                currentSortColumn.SortDirection = ComponentModel.ListSortDirection.Descending
            End If
            currentDirection = IIf(currentSortColumn.SortDirection <> 0, ComponentModel.ListSortDirection.Ascending, ComponentModel.ListSortDirection.Descending)
            currentSortColumn.SortDirection = IIf(currentSortColumn.SortDirection.Equals(ComponentModel.ListSortDirection.Ascending), ComponentModel.ListSortDirection.Descending, ComponentModel.ListSortDirection.Ascending)
            If _CancelTokenSource.IsCancellationRequested Then
                Return
            End If
            If oTempWatchlistList Is Nothing Then
                Return
            End If

            currentSortColumn.SortDirection = currentDirection
            columnHeaderValue.SortDirection = currentDirection
            ' Both views' sort descriptions are cleared, so the row order comes only from the view
            ' model's sort.
            gridHeader.Items.SortDescriptions.Clear()
            gridWatchlistResult.Items.SortDescriptions.Clear()

            ' The view model reads these entries by position: token, column, items, result grid,
            ' delete flag. Keep this order.
            Dim param As New List(Of Object)
            param.Add(_CancelTokenSource.Token)
            param.Add(currentSortColumn)
            param.Add(oTempWatchlistList)
            param.Add(gridWatchlistResult)
            param.Add(isVerifyDel)
            _ViewModel.LicensePlateSortData(param)

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Expanding or collapsing the filter changes the space available, so the grid is resized.
    ''' </summary>
    Private Sub exFilter_Expanded(sender As Object, e As RoutedEventArgs)
        CalculateAndUpdateLayout()
    End Sub

    Private Sub exFilter_Collapsed(sender As Object, e As RoutedEventArgs)
        CalculateAndUpdateLayout()
    End Sub

    ''' <summary>
    ''' The parent must be a Grid whose DataContext is an LPRWatchlistViewModel; otherwise the casts
    ''' throw. The watchlist panel is shown again, the control removes itself and then disposes its
    ''' view model.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        DirectCast(DirectCast(Me.Parent, Grid).DataContext, LPRWatchlistViewModel).IsLPRWatchlistPanel = True
        DirectCast(Me.Parent, Grid).Children.Remove(Me)
        Dispose()
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Clear Filter textbox
            _ViewModel.FilterLicensePlateVM.LicensePlateNumber = Nothing
            _ViewModel.FilterLicensePlateVM.OwnerLastName = Nothing
            _ViewModel.FilterLicensePlateVM.OwnerFirstName = Nothing
            ' AddMonths clamps to the end of the month, so clearing on the 31st of a month
            ' followed by a 30-day month gives the 30th.
            _ViewModel.FilterLicensePlateVM.ExpireDate = DateTime.Now.AddMonths(1)

            _ViewModel.SelectedGroupFilter = Nothing

            'Clear Filter Combobox
            _ViewModel.SelectedCountryFilter = Nothing
            _ViewModel.SelectedStateFilter = Nothing

            ' Removes any sort applied to the collection views of both grids.
            gridHeader.Items.SortDescriptions.Clear()
            gridWatchlistResult.Items.SortDescriptions.Clear()

            ' IsChecked binds TwoWay by default, so unchecking it also clears
            ' FilterLicensePlateVM.SearchWithExpireDate and disables the date picker.
            ckValidityPeriod.IsChecked = False
        Catch ex As Exception
            ' Any error while clearing is logged, and the remaining resets are skipped.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

#End Region

#Region "Dispose Methods"
    Private _DisposedValue As Boolean ' To detect redundant calls to IDisposable.
    ''' <summary>
    ''' IDisposable
    ''' </summary>
    ''' <param name="disposing"></param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the view model is released, and only when called with disposing True; later calls
        ' do nothing.
        If Not _DisposedValue Then
            If disposing Then
                ' Dispose managed state (managed objects).
                If _ViewModel IsNot Nothing Then
                    _ViewModel.Dispose()
                    _ViewModel = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) will not release the view
        ' model.
        Me._DisposedValue = True
    End Sub

    ''' <summary>
    ''' Releases the view model, then forces a collection and trims the process working set, as the
    ''' search path does.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.Collect()
        GC.SuppressFinalize(Me)
        Utilities.SetProcessWorkingSetSize(Utilities.GetCurrentProcess(), -1, -1)
    End Sub

#End Region

End Class
