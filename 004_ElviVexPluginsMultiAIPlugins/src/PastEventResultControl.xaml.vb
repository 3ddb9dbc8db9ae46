' Code-behind for a WPF control that shows past alarm search results in the gridAlarmResult
' DataGrid or in a timeline view whose body and headers are three scroll viewers kept in step.
' Many handlers check that the DataContext is exactly a PastEventResultViewModel and pass the work
' to it, so searching, paging, detail windows, exports and alarm actions live there. Filtering
' runs through PastAlarms_Filter, and sorting runs through SortDescriptions on the
' PastAlarmsSource resource, with one toggle flag per sortable column. Bulk status changes lock
' the grid and tab during a paced loop. Dispose detaches the report-menu event and disposes the
' settings menu and the view model.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class PastEventResultControl
    Implements IDisposable


    ''' <summary>
    ''' Vertical offset of the timeline body. scrollViewCam_ScrollChanged saves it, and
    ''' scrollViewRowHeader_ScrollChanged reads it back when a row-header event also carries a
    ''' horizontal change. Being Shared, one value is shared by every instance of this control.
    ''' </summary>
    Private Shared _LastVerticalOffset As Double = 0
    ''' <summary>
    ''' Re-raised unchanged from PastEventMenuReportControl through HandlePastEventMonitorReport, so
    ''' owners of this control subscribe here and not to the menu.
    ''' </summary>
    Public Event OnHandleEventMonitorReport(reportType As Constants.ReportType)
    ''' <summary>
    ''' PastAlarms_Filter raises this once per item on each refresh. The argument is ByRef: a
    ''' subscriber answers by setting it. With no subscriber it stays False, so the status
    ''' conditions are applied.
    ''' </summary>
    Public Event OnHandleGetConfirmationStatus(ByRef status As Boolean)
    ''' <summary>
    ''' When False, PastAlarms_Filter accepts every alarm without raising
    ''' OnHandleGetConfirmationStatus or reading the status conditions.
    ''' </summary>
    Public Property FlagSearchByFilter As Boolean

    ''' <summary>
    ''' Per-column sort toggles. gridAlarmResult_Sorting and myDataGrid_PreviewMouseLeftButtonUp
    ''' read a flag to pick the direction and then invert it, so each click on the same header
    ''' reverses the order. Camera, event and similarity start False, so their first header click
    ''' sorts ascending. Date starts True.
    ''' </summary>
    Public Property IsCameraOrderByDescending As Boolean = False
    Public Property IsEventOrderByDescending As Boolean = False
    Public Property IsSimilarityOrderByDescending As Boolean = False
    Public Property IsDateOrderByDescending As Boolean = True

    ''' <summary>
    ''' The constructor turns off user sorting for the seventh column (index 6), so the grid must
    ''' already have at least seven columns here. The report-menu subscription added below is
    ''' removed in Dispose(True), and until then the menu's event holds a delegate to this control.
    ''' </summary>
    Public Sub New()

        ' This call is required by the XAML designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        gridAlarmResult.Columns(6).CanUserSort = False
        AddHandler PastEventMenuReportControl.OnHandleEventMonitorReport, AddressOf HandlePastEventMonitorReport
    End Sub

    ''' <summary>
    ''' Reads the grid's Items, which reflect the current filter and sort. Alarms hidden by
    ''' PastAlarms_Filter are therefore left out, and the list follows the displayed order. OfType
    ''' drops any row object that is not an AlarmItemViewModel.
    ''' </summary>
    Public Function GetCurrentViewData() As List(Of AlarmItemViewModel)
        Return gridAlarmResult.Items.OfType(Of AlarmItemViewModel).ToList()
    End Function
    Private Sub HandlePastEventMonitorReport(reportType As Constants.ReportType)
        RaiseEvent OnHandleEventMonitorReport(reportType)
    End Sub

    ''' <summary>
    ''' Opens live video for the alarm bound to the clicked button's row. A sender that is not a
    ''' Button makes DirectCast throw, and the Catch logs it under this method's name.
    ''' </summary>
    Private Sub LiveVideoButton_Click(sender As Object, e As MouseButtonEventArgs)
        Try
            ' GetType() = GetType(...) is an exact type match. A DataContext of a type derived
            ' from PastEventResultViewModel fails it, and the click does nothing; the same test
            ' guards many handlers below.
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim btnImage As Button = DirectCast(sender, Button)
                If btnImage IsNot Nothing Then
                    Dim currentItem As AlarmItemViewModel = TryCast(btnImage.DataContext, AlarmItemViewModel)
                    If currentItem IsNot Nothing Then
                        CType(Me.DataContext, PastEventResultViewModel).OpenLiveVideoWindow(currentItem)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The permission check comes before e.Handled. When export is denied, the message box is shown
    ''' and the press keeps routing as usual. Only an allowed press is consumed and turned into a
    ''' drag of the image.
    ''' </summary>
    Private Sub RegisteredImage_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        If Not ASM300Service.GetCurrentUser().AllowExport Then
            Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
            Return
        End If
        e.Handled = True
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            ' True tells DragDropThumbnail that the source is the registered image.
            ' DetectedImage_PreviewMouseLeftButtonDown makes the same call with False for the
            ' detected image.
            CType(Me.DataContext, PastEventResultViewModel).DragDropThumbnail(sender, True)
        End If
    End Sub
    Private Sub DetectedImage_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        If Not ASM300Service.GetCurrentUser().AllowExport Then
            Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
            Return
        End If
        e.Handled = True
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).DragDropThumbnail(sender, False)
        End If


    End Sub
    ''' <summary>
    ''' Opens the detail window for a row, but only when the press lands on the Image named
    ''' PlayIcon. Any other spot in the row leaves alarmItem Nothing, and the press passes through
    ''' untouched. The early exit keeps a second PastAlarmDetailControl from opening while one is
    ''' active.
    ''' </summary>
    Private Sub ListAlarmResult_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Utilities.IsWindowActivated(Of PastAlarmDetailControl)() Then
            Exit Sub
        End If
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            Dim alarmItem As AlarmItemViewModel = Nothing
            If e.OriginalSource.GetType() = GetType(System.Windows.Controls.Image) AndAlso DirectCast(e.OriginalSource, System.Windows.Controls.Image).Name.Equals("PlayIcon") Then
                Dim btnImage As System.Windows.Controls.Image = DirectCast(e.OriginalSource, System.Windows.Controls.Image)
                If btnImage IsNot Nothing Then
                    alarmItem = DirectCast(btnImage.DataContext, AlarmItemViewModel)
                End If
            End If


            If alarmItem IsNot Nothing Then
                Dim pastDataVM As PastEventResultViewModel = CType(Me.DataContext, PastEventResultViewModel)
                If pastDataVM IsNot Nothing Then
                    ' The view model is prepared with the chosen alarm and the grid before the
                    ' dialog is built. The dialog then receives that same view model instance.
                    pastDataVM.OpenDetailAlarmItem(alarmItem, Constants.EventMonitorTabSelected.PastEventTab, gridAlarmResult)
                    Utilities.OpenWindowDialog(New PastAlarmDetailControl(pastDataVM))
                End If
            End If
        End If
    End Sub

    Private Sub CloseDetailAlarmItem_Clicked(sender As Object, e As RoutedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).CloseDetailAlarmItem(False)
        End If
    End Sub

    Private Sub ResearchPeopleButton_Click(sender As Object, e As RoutedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).OpenPeopleSearchOption()
        End If
    End Sub
    Private Sub ResearchVehicleButton_Click(sender As Object, e As RoutedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).OpenVehicleSearchOption()
        End If
    End Sub

    ''' <summary>
    ''' Both option buttons call ResearchPeopleByOption. Option 1 passes True and option 2 passes
    ''' False.
    ''' </summary>
    Private Sub ResearchPeopleOption1_Click(sender As Object, e As RoutedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).ResearchPeopleByOption(True)
        End If
    End Sub

    Private Sub ResearchPeopleOption2_Click(sender As Object, e As RoutedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).ResearchPeopleByOption(False)
        End If
    End Sub
    Private Sub FaceRegistrationButton_Click(sender As Object, e As RoutedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).OpenFaceRegistrationWindow()
        End If
    End Sub

    ''' <summary>
    ''' After asking the view model for more results, this runs the header-sort routine on the
    ''' button's own event. That routine re-sorts only when its walk up from the click source meets
    ''' a DataGridColumnHeader; otherwise it changes nothing.
    ''' </summary>
    Private Sub LoadMoreButton_Click(sender As Object, e As RoutedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            CType(Me.DataContext, PastEventResultViewModel).SearchAlarmByLoadMoreButton()
            myDataGrid_PreviewMouseLeftButtonUp(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Loads the next page when the grid's inner ScrollViewer sits at the very bottom, where
    ''' VerticalOffset must equal ScrollableHeight exactly. The e.VerticalOffset &gt; 0 guard skips
    ''' a grid that cannot scroll, because there both values are 0 and every scroll event would look
    ''' like reaching the end.
    ''' </summary>
    Private Sub ListAlarmResult_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
            Dim gridAlarm = DirectCast(sender, DataGrid)
            If gridAlarm IsNot Nothing Then
                Dim scrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(gridAlarm)
                If scrollViewer IsNot Nothing Then
                    If scrollViewer.VerticalOffset = scrollViewer.ScrollableHeight AndAlso e.VerticalOffset > 0 Then
                        CType(Me.DataContext, PastEventResultViewModel).SearchAlarmByScrollChanged()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatcher.Invoke runs the refresh on the UI thread and blocks the caller until it finishes,
    ''' so any thread can call this. Refresh re-runs PastAlarms_Filter on every alarm and re-applies
    ''' the sort, for example after FlagSearchByFilter or the status conditions change.
    ''' </summary>
    Public Sub SearchPastFilterClicked()
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim view = CollectionViewSource.GetDefaultView(gridAlarmResult.ItemsSource)

                                                  view.Refresh()
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Decides for each alarm whether the CollectionViewSource shows it. An item that is not an
    ''' AlarmItemViewModel, or a DataContext of another type, leaves e.Accepted at its default of
    ''' True. An exception is logged, and Accepted keeps whatever value it had.
    ''' </summary>
    Private Sub PastAlarms_Filter(sender As Object, e As FilterEventArgs)
        Try
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim item = TryCast(e.Item, AlarmItemViewModel)
                If item IsNot Nothing Then
                    If FlagSearchByFilter Then
                        Dim flagConfirmationStatus As Boolean
                        ' The subscriber is asked again for each item. An answer of True accepts
                        ' everything. False keeps only alarms whose ConfirmedStatus is in
                        ' GetStatusFilterConditions: with conditions {"viewed"}, a "checked" alarm
                        ' is hidden and a "viewed" one is shown.
                        RaiseEvent OnHandleGetConfirmationStatus(flagConfirmationStatus)
                        If Not flagConfirmationStatus Then
                            Dim flagGetStatusItem = item.ConfirmedStatus

                            e.Accepted = IIf(CType(Me.DataContext, PastEventResultViewModel).GetStatusFilterConditions().Contains(item.ConfirmedStatus), True, False)
                        Else

                            e.Accepted = True
                        End If

                    Else
                        e.Accepted = True
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Snapshot saving is gated by AllowSnapshot, not AllowExport. The menu item's DataContext is
    ''' passed on only when it is an AlarmItemViewModel; anything else is ignored after e.Handled is
    ''' set.
    ''' </summary>
    Private Sub SaveThumbnailMenu_Click(sender As Object, e As RoutedEventArgs)
        Try

            If Not ASM300Service.GetCurrentUser().AllowSnapshot Then
                Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.SnapshotPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
                Exit Sub
            End If
            e.Handled = True
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim menuItem As MenuItem = DirectCast(sender, MenuItem)
                If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing AndAlso TypeOf (menuItem.DataContext) Is AlarmItemViewModel Then
                    CType(Me.DataContext, PastEventResultViewModel).SaveThumbnailFromMenu(menuItem.DataContext)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Same shape as SaveThumbnailMenu_Click, but gated by AllowExport, as the image drags are.
    ''' </summary>
    Private Sub ExportVideoPlayerMenu_Click(sender As Object, e As RoutedEventArgs)
        Try
            'check permission exportvideo
            If Not ASM300Service.GetCurrentUser().AllowExport Then
                Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
                Exit Sub
            End If
            e.Handled = True
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim menuItem As MenuItem = DirectCast(sender, MenuItem)
                If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing AndAlso TypeOf (menuItem.DataContext) Is AlarmItemViewModel Then
                    CType(Me.DataContext, PastEventResultViewModel).ExportVideoPlayerFromMenu(menuItem.DataContext)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Private Sub btnAlarmSelect_Click(sender As Object, e As RoutedEventArgs)
        Try
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                CType(Me.DataContext, PastEventResultViewModel).OpenActionAlarmSelect()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Async Sub: the click handler returns at the Await, and the rest resumes later on the UI
    ''' thread. The Try therefore also catches failures of the awaited request. The string key picks
    ''' the action ActionAlarmRequest performs, and a False result shows ActionAlarmFailedMessage.
    ''' </summary>
    Private Async Sub btnAlarmChangeStatus_Click(sender As Object, e As RoutedEventArgs)
        Try
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim result As Boolean = Await CType(Me.DataContext, PastEventResultViewModel).ActionAlarmRequest("ActionAlarmChangeStatus")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Differs from btnAlarmChangeStatus_Click only in the action key. The Open and Suspend
    ''' handlers below follow the same pattern.
    ''' </summary>
    Private Async Sub btnAlarmSendCGIClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim result As Boolean = Await CType(Me.DataContext, PastEventResultViewModel).ActionAlarmRequest("ActionAlarmSendCGIClose")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Async Sub btnAlarmSendCGIOpen_Click(sender As Object, e As RoutedEventArgs)
        Try
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim result As Boolean = Await CType(Me.DataContext, PastEventResultViewModel).ActionAlarmRequest("ActionAlarmSendCGIOpen")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Async Sub btnAlarmSendCGISuspend_Click(sender As Object, e As RoutedEventArgs)
        Try
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim result As Boolean = Await CType(Me.DataContext, PastEventResultViewModel).ActionAlarmRequest("ActionAlarmSendCGISuspend")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets every selected alarm to "unchecked", the same status MnuNew_Clicked writes. Alarms are
    ''' updated one at a time with a 500 ms pause, so 10 selected rows take about 5 seconds. The
    ''' grid stays disabled meanwhile, so the user cannot change SelectedItems while the For Each
    ''' walks it.
    ''' </summary>
    Private Async Sub OnChangeAlarmSelectedToNew(sender As Object, e As RoutedEventArgs)
        Try
            If gridAlarmResult.SelectedItems.Count > 0 Then
                Dim maxRows As Integer = Utilities.GetMaxRowsCanSelectToUpdateConfig()
                ' The limit is checked before any alarm changes, so an oversize selection changes
                ' nothing; the Finally only sets the grid and tab state to the idle values they
                ' already hold.
                If gridAlarmResult.SelectedItems.Count > maxRows Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.LimitAlarmSelectMessage, maxRows), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Exit Sub
                End If
                CType(Me.DataContext, PastEventResultViewModel).IsDisplayMessageProcessing = True
                ' Mind the polarity: IsLockedTab is False while the batch runs and True when idle.
                CType(Me.DataContext, PastEventResultViewModel)._EventMonitorViewModel.IsLockedTab = False
                gridAlarmResult.IsEnabled = False
                For Each selectedItem In gridAlarmResult.SelectedItems
                    ' CType throws if a selected row is not an AlarmItemViewModel. The Catch logs
                    ' it, rows already updated keep their new status, and the remaining rows are
                    ' not updated.
                    CType(selectedItem, AlarmItemViewModel).UpdateAlarm("unchecked")
                    Await Task.Delay(500)
                Next
            End If
            ' This also runs when nothing was selected. SelectedIndex -1 clears the selection once
            ' the batch ends; the Finally restores the processing state, tab lock and grid on every
            ' path, also when an update throws.
            gridAlarmResult.SelectedIndex = -1
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        Finally
            CType(Me.DataContext, PastEventResultViewModel).IsDisplayMessageProcessing = False
            CType(Me.DataContext, PastEventResultViewModel)._EventMonitorViewModel.IsLockedTab = True
            gridAlarmResult.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same flow and row limit as OnChangeAlarmSelectedToNew, writing "viewed" to each selected
    ''' alarm.
    ''' </summary>
    Private Async Sub OnChangeAlarmSelectedToViewed(sender As Object, e As RoutedEventArgs)
        Try
            If gridAlarmResult.SelectedItems.Count > 0 Then
                Dim maxRows As Integer = Utilities.GetMaxRowsCanSelectToUpdateConfig()
                If gridAlarmResult.SelectedItems.Count > maxRows Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.LimitAlarmSelectMessage, maxRows), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Exit Sub
                End If
                CType(Me.DataContext, PastEventResultViewModel).IsDisplayMessageProcessing = True
                CType(Me.DataContext, PastEventResultViewModel)._EventMonitorViewModel.IsLockedTab = False
                gridAlarmResult.IsEnabled = False
                For Each selectedItem In gridAlarmResult.SelectedItems
                    CType(selectedItem, AlarmItemViewModel).UpdateAlarm("viewed")
                    ' Each awaited pause hands the UI thread back to the dispatcher, so the window
                    ' keeps rendering between updates.
                    Await Task.Delay(500)
                Next
            End If
            gridAlarmResult.SelectedIndex = -1
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        Finally
            CType(Me.DataContext, PastEventResultViewModel).IsDisplayMessageProcessing = False
            CType(Me.DataContext, PastEventResultViewModel)._EventMonitorViewModel.IsLockedTab = True
            gridAlarmResult.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same flow again. The dismiss action writes "checked", the value MnuDismissed_Clicked also
    ''' uses.
    ''' </summary>
    Private Async Sub OnChangeAlarmSelectedToDismissed(sender As Object, e As RoutedEventArgs)
        Try
            If gridAlarmResult.SelectedItems.Count > 0 Then
                Dim maxRows As Integer = Utilities.GetMaxRowsCanSelectToUpdateConfig()
                If gridAlarmResult.SelectedItems.Count > maxRows Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.LimitAlarmSelectMessage, maxRows), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Exit Sub
                End If
                CType(Me.DataContext, PastEventResultViewModel).IsDisplayMessageProcessing = True
                CType(Me.DataContext, PastEventResultViewModel)._EventMonitorViewModel.IsLockedTab = False
                gridAlarmResult.IsEnabled = False
                For Each selectedItem In gridAlarmResult.SelectedItems
                    CType(selectedItem, AlarmItemViewModel).UpdateAlarm("checked")
                    Await Task.Delay(500)
                Next
            End If
            gridAlarmResult.SelectedIndex = -1
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        Finally
            CType(Me.DataContext, PastEventResultViewModel).IsDisplayMessageProcessing = False
            CType(Me.DataContext, PastEventResultViewModel)._EventMonitorViewModel.IsLockedTab = True
            gridAlarmResult.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Does its cleanup at most once: _DisposedValue is set on every call, and later calls skip the
    ''' body. Removing the report-menu handler drops the menu's delegate to this control. The view
    ''' model is disposed and DataContext cleared only when its type is exactly
    ''' PastEventResultViewModel, so afterwards the handlers here that cast DataContext without a
    ''' check see Nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)

        If Not _DisposedValue Then
            If disposing Then

                RemoveHandler PastEventMenuReportControl.OnHandleEventMonitorReport, AddressOf HandlePastEventMonitorReport
                If PastEventMenuSetting IsNot Nothing Then
                    PastEventMenuSetting.Dispose()
                    PastEventMenuSetting = Nothing
                End If
                If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                    CType(Me.DataContext, PastEventResultViewModel).Dispose()
                    Me.DataContext = Nothing

                End If

            End If
        End If
        _DisposedValue = True

    End Sub

    ''' <summary>
    ''' False until the first Dispose(disposing) call. From then on that method does no cleanup.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' IDisposable entry point. It runs the cleanup with disposing True, then GC.SuppressFinalize
    ''' tells the runtime that no finalizer pass is needed for this object.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Index 0 selects the list layout and index 1 the timeline layout. Every change then re-runs
    ''' the search so results load for the chosen mode, and any other index changes no layout but
    ''' still searches. Hidden keeps the load-more row's layout space while invisible; Collapsed
    ''' removes the report control from layout.
    ''' </summary>
    Private Sub ComboBoxModeDisplayItem_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)


        Dim vm = CType(Me.DataContext, PastEventResultViewModel)
        If vm.ModeDisplayIndex = 0 Then
            vm.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.List
            gridLoadMore.Visibility = Visibility.Visible
            vm.IsActiveReportControl = Visibility.Visible
        End If

        If vm.ModeDisplayIndex = 1 Then
            vm.ModeDisplayItemSelected.ModeDisplayType = Constants.ModeDisplayType.TimeLine
            gridLoadMore.Visibility = Visibility.Hidden
            vm.IsActiveReportControl = Visibility.Collapsed

        End If

        vm.SearchAlarmBySearchButton()

    End Sub


    ''' <summary>
    ''' Opens the detail window from a button bound to an alarm. Any exception ends the handler with
    ''' no dialog and no log entry.
    ''' </summary>
    Private Sub OpenAlarmAtTimeline(sender As Object, e As RoutedEventArgs)

        Try
            If Utilities.IsWindowActivated(Of PastAlarmDetailControl)() Then
                Exit Sub
            End If
            If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(PastEventResultViewModel)) Then
                Dim searchData As PastEventResultViewModel = CType(Me.DataContext, PastEventResultViewModel)
                Dim alarmItem As AlarmItemViewModel = Nothing
                ' This assignment relies on implicit narrowing. A sender that is not a Button
                ' throws InvalidCastException into the Catch.
                Dim buttonSender As Button = sender
                If buttonSender IsNot Nothing Then
                    ' The alarm of the button's own row or timeline cell, not the first alarm whose
                    ' IndexDisplay equals the Tag: alarms of other cameras at the same time, or
                    ' without a detection image, fall in the same timeline slot and share its Id.
                    alarmItem = TryCast(buttonSender.DataContext, AlarmItemViewModel)
                    If alarmItem IsNot Nothing Then
                        ' IsSelect is set on the alarm before the view model is prepared with it.
                        alarmItem.IsSelect = True
                        searchData.OpenDetailAlarmItem(alarmItem, Constants.EventMonitorTabSelected.PastEventTab, gridAlarmResult)
                    End If
                End If
            End If

            ' Runs whether or not an alarm was found, so the dialog can open with whatever detail
            ' state the view model already holds.
            Utilities.OpenWindowDialog(New PastAlarmDetailControl(CType(Me.DataContext, PastEventResultViewModel)))

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each call flips IsOpenPopupStatusFilter, so a second click closes the popup again.
    ''' </summary>
    Private Sub OpenFilterPopup(sender As Object, e As RoutedEventArgs)
        CType(Me.DataContext, PastEventResultViewModel).IsOpenPopupStatusFilter = Not CType(Me.DataContext, PastEventResultViewModel).IsOpenPopupStatusFilter
    End Sub

    Private Sub OnFilterByStatus(sender As Object, e As RoutedEventArgs)
        CType(Me.DataContext, PastEventResultViewModel).FilterAlarmByStatus()
    End Sub

    ''' <summary>
    ''' Sets one alarm to "unchecked" from its context menu. The MenuItem comes from
    ''' e.OriginalSource, not sender. An alarm already "unchecked" returns early, so neither the
    ''' update nor the re-filter runs. The re-filter is skipped while IsFilterByStatusViewed is
    ''' True, and errors log only their message through WriteLogFile.
    ''' </summary>
    Private Sub MnuNew_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim menuItem = DirectCast(e.OriginalSource, MenuItem)
            If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing Then
                If DirectCast(menuItem.DataContext, AlarmItemViewModel).ConfirmedStatus.Equals("unchecked") Then
                    Return
                End If
                DirectCast(menuItem.DataContext, AlarmItemViewModel).UpdateAlarm("unchecked")
            End If
            If Not (CType(Me.DataContext, PastEventResultViewModel)).IsFilterByStatusViewed Then
                CType(Me.DataContext, PastEventResultViewModel).FilterAlarmByStatus()

            End If
        Catch ex As Exception
            WriteLogFile.LogError(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Same as MnuNew_Clicked but writes "viewed". It also checks IsFilterByStatusViewed before
    ''' re-filtering.
    ''' </summary>
    Private Sub MnuViewed_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim menuItem = DirectCast(e.OriginalSource, MenuItem)
            If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing Then
                If DirectCast(menuItem.DataContext, AlarmItemViewModel).ConfirmedStatus.Equals("viewed") Then
                    Return
                End If
                DirectCast(menuItem.DataContext, AlarmItemViewModel).UpdateAlarm("viewed")
            End If
            If Not (CType(Me.DataContext, PastEventResultViewModel)).IsFilterByStatusViewed Then
                CType(Me.DataContext, PastEventResultViewModel).FilterAlarmByStatus()

            End If
        Catch ex As Exception
            WriteLogFile.LogError(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes "checked". Unlike the two handlers above, the re-filter here is guarded by
    ''' IsFilterByStatusDismissed, and ResultCount is then set from ListAlarmItemResult.Count after
    ''' FilterAlarmByStatus has run.
    ''' </summary>
    Private Sub MnuDismissed_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim menuItem = DirectCast(e.OriginalSource, MenuItem)
            If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing Then
                If DirectCast(menuItem.DataContext, AlarmItemViewModel).ConfirmedStatus.Equals("checked") Then
                    Return
                End If
                DirectCast(menuItem.DataContext, AlarmItemViewModel).UpdateAlarm("checked")
            End If
            If Not (CType(Me.DataContext, PastEventResultViewModel)).IsFilterByStatusDismissed Then
                CType(Me.DataContext, PastEventResultViewModel).FilterAlarmByStatus()
                CType(Me.DataContext, PastEventResultViewModel).ResultCount = CType(Me.DataContext, PastEventResultViewModel).ListAlarmItemResult.Count
            End If
        Catch ex As Exception
            WriteLogFile.LogError(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Puts the caret after the existing text when the box gains focus. SelectionLength is set to
    ''' the full length first, then SelectionStart moves to the end. The TextBox clamps the
    ''' selection to the text, so for "abc" the caret ends at 3 with nothing selected. Empty text is
    ''' skipped.
    ''' </summary>
    Private Sub OnCommentGotFocus(sender As Object, e As RoutedEventArgs)
        Dim textBox = DirectCast(sender, TextBox)
        If textBox IsNot Nothing AndAlso Not String.IsNullOrEmpty(textBox.Text) Then
            textBox.SelectionLength = textBox.Text.Length()
            textBox.SelectionStart = textBox.Text.Length()
        End If
    End Sub

    ''' <summary>
    ''' Scroll handler of the timeline body. Events with no offset change, such as size or extent
    ''' changes alone, are ignored. The vertical offset goes to the shared field and the row header,
    ''' and the horizontal offset goes to the column header. When those echo back, the body already
    ''' holds the offset, so no further change event follows and the loop ends.
    ''' </summary>
    Private Sub scrollViewCam_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles scrollViewCam.ScrollChanged
        If e.VerticalChange <> 0 OrElse e.HorizontalChange <> 0 Then
            Dim selfSizeSender As ScrollViewer = CType(sender, ScrollViewer)
            If selfSizeSender IsNot Nothing Then
                ' Reaching the right edge, where HorizontalOffset equals ScrollableWidth, while
                ' moving right asks for more alarms. The ScrollViewer clamps the extra 100 to the
                ' scrollable width it has when the request is applied.
                If selfSizeSender.HorizontalOffset = selfSizeSender.ScrollableWidth AndAlso e.HorizontalChange > 0 Then
                    selfSizeSender.ScrollToHorizontalOffset(selfSizeSender.HorizontalOffset + 100)
                    CType(Me.DataContext, PastEventResultViewModel).SearchAlarmByScrollChanged()
                End If
                _LastVerticalOffset = e.VerticalOffset
                scrollViewRowHeader.ScrollToVerticalOffset(e.VerticalOffset)
                scrollViewColumnHeader.ScrollToHorizontalOffset(e.HorizontalOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Row-header scroll handler; only vertical changes count. Moving down at the bottom nudges by
    ''' 100, clamped the same way. The body follows the header's offset, except when the event also
    ''' carries a horizontal change: then the body goes back to _LastVerticalOffset. For example,
    ''' VerticalChange 20 with HorizontalChange 4 leaves the body where it last was.
    ''' </summary>
    Private Sub scrollViewRowHeader_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles scrollViewRowHeader.ScrollChanged
        If e.VerticalChange <> 0 Then
            Dim selfSizeSender As ScrollViewer = CType(sender, ScrollViewer)
            If selfSizeSender IsNot Nothing Then
                If selfSizeSender.VerticalOffset = selfSizeSender.ScrollableHeight AndAlso e.VerticalChange > 0 Then
                    selfSizeSender.ScrollToVerticalOffset(selfSizeSender.VerticalOffset + 100)
                End If
                If e.HorizontalChange <> 0 Then
                    scrollViewCam.ScrollToVerticalOffset(_LastVerticalOffset)
                Else
                    scrollViewCam.ScrollToVerticalOffset(e.VerticalOffset)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Column-header scroll handler. It mirrors its horizontal offset into the body and, like the
    ''' body handler, asks for more alarms when moved right at its right edge.
    ''' </summary>
    Private Sub scrollViewColumnHeader_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles scrollViewColumnHeader.ScrollChanged
        If e.VerticalChange <> 0 OrElse e.HorizontalChange <> 0 Then
            Dim selfSizeSender As ScrollViewer = CType(sender, ScrollViewer)
            If selfSizeSender IsNot Nothing Then
                If selfSizeSender.HorizontalOffset = selfSizeSender.ScrollableWidth AndAlso e.HorizontalChange > 0 Then
                    selfSizeSender.ScrollToHorizontalOffset(selfSizeSender.HorizontalOffset + 100)
                    CType(Me.DataContext, PastEventResultViewModel).SearchAlarmByScrollChanged()
                End If
                scrollViewCam.ScrollToHorizontalOffset(e.HorizontalOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the default wheel scrolling here: the offset moves by e.Delta. One notch forward on
    ''' a standard wheel (Delta 120) scrolls up 120 units, and -120 scrolls down. Setting Handled
    ''' stops the ScrollViewer's own wheel scrolling, so the two never add up.
    ''' </summary>
    Private Sub ListResultTimeline_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim scrollViewer As ScrollViewer = DirectCast(sender, ScrollViewer)
        scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset - e.Delta)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reorders the bound list itself when the DataGrid raises Sorting: ListAlarmItemResult is
    ''' replaced by a new ObservableCollection ordered by camera name or event name. Headers are
    ''' matched against resource strings, and any other header text leaves the list as it is. The
    ''' toggle flags used here are the same ones myDataGrid_PreviewMouseLeftButtonUp reads and
    ''' inverts.
    ''' </summary>
    Private Sub gridAlarmResult_Sorting(sender As Object, e As DataGridSortingEventArgs)
        Dim column As DataGridColumn = e.Column
        If column IsNot Nothing Then
            Dim resultFilters = CType(Me.DataContext, PastEventResultViewModel).ListAlarmItemResult
            Select Case column.Header.ToString()
                Case My.Resources.DisplayTextAlarmCamera
                    If IsCameraOrderByDescending Then
                        ' CameraInfo is read from every alarm in the list, so each alarm needs a
                        ' CameraInfo here.
                        CType(Me.DataContext, PastEventResultViewModel).ListAlarmItemResult = New ObservableCollection(Of AlarmItemViewModel)(resultFilters.OrderByDescending(Function(x) x.CameraInfo.CameraName))
                    Else
                        CType(Me.DataContext, PastEventResultViewModel).ListAlarmItemResult = New ObservableCollection(Of AlarmItemViewModel)(resultFilters.OrderBy(Function(x) x.CameraInfo.CameraName))

                    End If
                    IsCameraOrderByDescending = Not IsCameraOrderByDescending

                Case My.Resources.DisplayTextAlarmEvent
                    If IsEventOrderByDescending Then
                        CType(Me.DataContext, PastEventResultViewModel).ListAlarmItemResult = New ObservableCollection(Of AlarmItemViewModel)(resultFilters.OrderByDescending(Function(x) x.EventName))
                    Else
                        CType(Me.DataContext, PastEventResultViewModel).ListAlarmItemResult = New ObservableCollection(Of AlarmItemViewModel)(resultFilters.OrderBy(Function(x) x.EventName))

                    End If
                    IsEventOrderByDescending = Not IsEventOrderByDescending

            End Select

        End If
    End Sub

    ''' <summary>
    ''' Adds camera then date ascending to the PastAlarmsSource view without clearing earlier
    ''' descriptions. These keys therefore rank after any existing ones, and each click appends two
    ''' more.
    ''' </summary>
    Private Sub btnSort_Click(sender As Object, e As RoutedEventArgs)
        Dim view As CollectionViewSource = DirectCast(GridResult.FindResource("PastAlarmsSource"), CollectionViewSource)
        view.SortDescriptions.Add(New SortDescription("CameraInfo", System.ComponentModel.ListSortDirection.Ascending))
        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Ascending))
    End Sub

    ''' <summary>
    ''' Column sort on header click. Starting from the element under the mouse, the loop climbs
    ''' visual parents until it meets a DataGridCell or a DataGridColumnHeader. Only a header goes
    ''' on; a cell or no match leaves the sort unchanged.
    ''' </summary>
    Private Sub myDataGrid_PreviewMouseLeftButtonUp(sender As Object, e As RoutedEventArgs)
        Dim obj As DependencyObject = CType(e.OriginalSource, DependencyObject)
        While obj IsNot Nothing AndAlso Not TypeOf obj Is DataGridCell AndAlso Not (TypeOf obj Is Primitives.DataGridColumnHeader)
            obj = VisualTreeHelper.GetParent(obj)
        End While

        If obj IsNot Nothing AndAlso TypeOf obj Is DataGridColumnHeader Then
            Dim header As Primitives.DataGridColumnHeader = TryCast(obj, Primitives.DataGridColumnHeader)
            Dim view As CollectionViewSource = DirectCast(GridResult.FindResource("PastAlarmsSource"), CollectionViewSource)
            ' Clearing first means only the clicked column's keys apply. Each case adds a primary
            ' key plus a tie-breaker: DateItem descending for camera, event and similarity, and
            ' Similarity descending for the date column.
            view.SortDescriptions.Clear()
            ' The header text is compared with four resource strings. A header that matches none
            ' of them leaves the view with no sort descriptions after the Clear above.
            Select Case header.Column.Header.ToString()
                Case My.Resources.DisplayTextAlarmCamera
                    ' Camera trace: with the flag False, names sort ascending, the up arrow shows,
                    ' and the flag becomes True. The next click sorts descending with the down
                    ' arrow. Only the clicked column keeps an arrow; the other six arrow flags are
                    ' cleared.
                    If IsCameraOrderByDescending Then
                        view.SortDescriptions.Add(New SortDescription("CameraInfo.CameraName", System.ComponentModel.ListSortDirection.Descending))
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Descending))
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownCamera = True
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpCamera = False
                    Else
                        view.SortDescriptions.Add(New SortDescription("CameraInfo.CameraName", System.ComponentModel.ListSortDirection.Ascending))
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Descending))

                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownCamera = False
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpCamera = True
                    End If
                    IsCameraOrderByDescending = Not IsCameraOrderByDescending

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownEvent = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpEvent = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpSimilarity = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownDate = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpDate = False

                Case My.Resources.DisplayTextAlarmEvent
                    If IsEventOrderByDescending Then
                        view.SortDescriptions.Add(New SortDescription("EventName", System.ComponentModel.ListSortDirection.Descending))
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Descending))

                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownEvent = True
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpEvent = False
                    Else
                        view.SortDescriptions.Add(New SortDescription("EventName", System.ComponentModel.ListSortDirection.Ascending))
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Descending))

                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownEvent = False
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpEvent = True
                    End If
                    IsEventOrderByDescending = Not IsEventOrderByDescending

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownCamera = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpCamera = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpSimilarity = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownDate = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpDate = False


                Case My.Resources.DisplayTextSimilarity
                    If IsSimilarityOrderByDescending Then
                        view.SortDescriptions.Add(New SortDescription("Similarity", System.ComponentModel.ListSortDirection.Descending))
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Descending))
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownSimilarity = True
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpSimilarity = False
                    Else
                        view.SortDescriptions.Add(New SortDescription("Similarity", System.ComponentModel.ListSortDirection.Ascending))
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Descending))
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpSimilarity = True
                    End If

                    IsSimilarityOrderByDescending = Not IsSimilarityOrderByDescending

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownCamera = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpCamera = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownEvent = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpEvent = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownDate = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpDate = False


                Case My.Resources.DisplayTextAlarmDateTime
                    ' Date case with its default True: the first click sorts DateItem ascending
                    ' and sets the down-arrow flag. The flag then turns False, so the next click
                    ' sorts newest first with the up-arrow flag.
                    If IsDateOrderByDescending Then
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Ascending))
                        view.SortDescriptions.Add(New SortDescription("Similarity", System.ComponentModel.ListSortDirection.Descending))
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownDate = True
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpDate = False
                    Else
                        view.SortDescriptions.Add(New SortDescription("DateItem", System.ComponentModel.ListSortDirection.Descending))
                        view.SortDescriptions.Add(New SortDescription("Similarity", System.ComponentModel.ListSortDirection.Descending))
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownDate = False
                        CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpDate = True

                    End If

                    IsDateOrderByDescending = Not IsDateOrderByDescending

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownCamera = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpCamera = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownEvent = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpEvent = False

                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                    CType(Me.DataContext, PastEventResultViewModel).IsOpenIconArrowUpSimilarity = False
            End Select
        End If


    End Sub
End Class
