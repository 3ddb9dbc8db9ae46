' Code-behind for a WPF user control that shows incoming alarms and server events in a live grid,
' filters and sorts them, and turns clicks, menu choices and mouse-wheel moves into calls on the
' LiveEventResultViewModel held in DataContext. The constructor subscribes weakly to three
' EventMonitorAgent notifications. The alarm and error handlers marshal onto the UI dispatcher
' before they touch the view model or show a popup, while server events go straight to the view
' model. Most handlers first check that DataContext is a LiveEventResultViewModel, so once Dispose
' clears it they return without effect. Sort direction per column is kept in the
' Is...OrderByDescending properties and flips on each header click.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports ElviVex.Plugins.Common
Imports ElviVex.Plugins.Services.Utils
Imports System.Globalization
Imports System.Windows.Data
Imports ElviVex.Plugins.Services
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Interaction logic for LiveEventResultControl.xaml
''' </summary>
Public Class LiveEventResultControl
    Inherits UserControl
    Implements IDisposable

#Region "Event"

    ''' <summary>
    ''' Raised during filtering to ask the host for the on/off state of each system type. The
    ''' handler fills the dictionary through ByRef. With no handler attached, the dictionary stays
    ''' Nothing and is passed on as Nothing.
    ''' </summary>
    Public Event OnHandleGetStatus(ByRef dictionaryStatusList As Dictionary(Of Constants.SystemType, Boolean))
    ''' <summary>
    ''' Lets the host produce an event monitor report of the given type;
    ''' HandleLiveEventMonitorReport relays requests into it.
    ''' </summary>
    Public Event OnHandleEventMonitorReport(reportType As Constants.ReportType)
    ''' <summary>
    ''' Lets a handler write a confirmation state back through the ByRef argument.
    ''' </summary>
    Public Event OnHandleGetConfirmationStatus(ByRef status As Boolean)

#End Region
#Region "Properties"

    ''' <summary>
    ''' Event names handed to WeakEventManager, which finds the event on EventMonitorAgent by this
    ''' name, so each string must match that event's declared name exactly.
    ''' </summary>
    Private Const EventNotificationName As String = "EventNotification"
    Private Const ErrorNotificationName As String = "ErrorNotification"
    ''' <summary>
    ''' Read once in the constructor. When True, the filter accepts every item and clicking a row's
    ''' play icon does not open the detail window.
    ''' </summary>
    Private _ShowMultiServerLiveAlarm As Boolean

    ''' <summary>
    ''' When False, LiveAlarms_Filter accepts every alarm without running the camera, condition and
    ''' status tests.
    ''' </summary>
    Public Property FlagApplyByFilter As Boolean = True

    ''' <summary>
    ''' Ticks once a second to refresh the clock label. StopGetCurrentDateTime stops it and sets it
    ''' to Nothing, and Dispose calls that method.
    ''' </summary>
    Private _CurrentDateDispatcherTimer As DispatcherTimer

    ''' <summary>
    ''' Starts as an empty list in the constructor.
    ''' </summary>
    Public Property SystemMessageDisplayAlready As List(Of String)

#End Region

#Region "Functions"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Disable search and order by gridview's header default
        Me.gridLiveResult.Columns(6).CanUserSort = False

        ' The list is created before any event subscription, so handlers that run later find it
        ' non-null.
        SystemMessageDisplayAlready = New List(Of String)()
        ' Cached here rather than read on each filter pass, so changing the setting takes effect
        ' only for a newly created control.
        _ShowMultiServerLiveAlarm = Utilities.GetShowMultiServerLiveAlarm()


        ' Each subscription is removed before it is added, so the same instance never gets a
        ' handler registered twice. WeakEventManager holds the control weakly, so the singleton
        ' agent does not keep it alive by itself.
        WeakEventManager(Of EventMonitorAgent, EventArgs).RemoveHandler(EventMonitorAgent.GetInstance(), LiveEventResultControl.EventNotificationName, AddressOf Me.ReceivedAlarmEvent)
        WeakEventManager(Of EventMonitorAgent, EventArgs).AddHandler(EventMonitorAgent.GetInstance(), LiveEventResultControl.EventNotificationName, AddressOf Me.ReceivedAlarmEvent)
        WeakEventManager(Of EventMonitorAgent, EventArgs).RemoveHandler(EventMonitorAgent.GetInstance(), LiveEventResultControl.ErrorNotificationName, AddressOf Me.ReceivedErrorEvent)
        WeakEventManager(Of EventMonitorAgent, EventArgs).AddHandler(EventMonitorAgent.GetInstance(), LiveEventResultControl.ErrorNotificationName, AddressOf Me.ReceivedErrorEvent)
        ' The server event name is written inline here and again in Dispose; both must stay equal
        ' to the agent's event name for the removal to match.
        WeakEventManager(Of EventMonitorAgent, EventArgs).RemoveHandler(EventMonitorAgent.GetInstance(), "ServerEventNotification", AddressOf Me.ReceivedServerEvent)
        WeakEventManager(Of EventMonitorAgent, EventArgs).AddHandler(EventMonitorAgent.GetInstance(), "ServerEventNotification", AddressOf Me.ReceivedServerEvent)

        ' Starts the clock timer as the last step, after the subscriptions, so the clock begins
        ' ticking only once the control is otherwise ready.
        GetCurrentDatetime()
    End Sub

    ''' <summary>
    ''' Forwards the report type unchanged to OnHandleEventMonitorReport subscribers.
    ''' </summary>
    Private Sub HandleLiveEventMonitorReport(reportType As Constants.ReportType)
        RaiseEvent OnHandleEventMonitorReport(reportType)
    End Sub


    ''' <summary>
    ''' Items reflects the grid's current view, after filtering and sorting, so the list comes back
    ''' in display order with hidden alarms left out. OfType drops any row that is not an
    ''' AlarmItemViewModel.
    ''' </summary>
    Public Function GetCurrentViewData() As List(Of AlarmItemViewModel)
        Return Me.gridLiveResult.Items.OfType(Of AlarmItemViewModel)().ToList()
    End Function

    ''' <summary>
    ''' Sets the caption once, then lets the timer rewrite CurrentDateTime on each tick. Until the
    ''' first tick, one second after construction, the value label keeps its initial content.
    ''' </summary>
    Private Sub GetCurrentDatetime()
        DateTimeLabel.Content = String.Format("{0}:", My.Resources.DisplayTextCurrentDateTime)
        ' This DispatcherTimer constructor starts the timer right away and runs the callback on
        ' this control's Dispatcher, so the label update needs no extra marshaling.
        _CurrentDateDispatcherTimer = New DispatcherTimer(New TimeSpan(0, 0, 1), DispatcherPriority.Normal, Sub()
                                                                                                                 Dim dateTimeFormat = CultureInfo.CurrentCulture.DateTimeFormat
                                                                                                                 ' The pattern is rebuilt every tick from the current
                                                                                                                 ' culture, so a culture change shows up on the next
                                                                                                                 ' second. For example, a short date pattern of
                                                                                                                 ' "M/d/yyyy" and a long time pattern of "h:mm:ss tt"
                                                                                                                 ' combine into "M/d/yyyy h:mm:ss tt".
                                                                                                                 Dim format = String.Intern(String.Format("{0} {1}", dateTimeFormat.ShortDatePattern, dateTimeFormat.LongTimePattern))
                                                                                                                 CurrentDateTime.Content = DateTime.Now.ToString(format)
                                                                                                             End Sub, Dispatcher)
    End Sub

    ''' <summary>
    ''' Stopping before setting the field to Nothing ends the ticks. A second call finds Nothing and
    ''' does nothing.
    ''' </summary>
    Private Sub StopGetCurrentDateTime()
        If _CurrentDateDispatcherTimer IsNot Nothing Then
            _CurrentDateDispatcherTimer.Stop()
            _CurrentDateDispatcherTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only when the view model reports that another detail is in progress does this close the open
    ''' detail item, passing False. Any other DataContext type is left untouched.
    ''' </summary>
    Public Sub DetailAlarmIsOpenning()
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) AndAlso DirectCast(Me.DataContext, LiveEventResultViewModel).HasAnotherProgressing() Then
            DirectCast(Me.DataContext, LiveEventResultViewModel).CloseDetailAlarmItem(False)
        End If
    End Sub

    ''' <summary>
    ''' Invoke runs synchronously on the application's UI thread, so callers on any thread can ask
    ''' for a refresh.
    ''' </summary>
    Public Sub ApplyFilterClicked()
        Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                             ' Refresh on the default view of the grid's source
                                                             ' runs the filter and sort again for every item,
                                                             ' which is how a changed FlagApplyByFilter or filter
                                                             ' setting reaches the visible rows.
                                                             Dim gridlistCollectionView As ICollectionView = CollectionViewSource.GetDefaultView(gridLiveResult.ItemsSource)
                                                             gridlistCollectionView.Refresh()
                                                         End Sub))
    End Sub

    ''' <summary>
    ''' An alarm is shown only when the camera test and the event condition test pass and its
    ''' ConfirmedStatus is in the status filter list; VI access-control, LPR and VCA rows always pass.
    ''' FilterEventArgs.Accepted starts True, so every early return leaves the item visible.
    ''' </summary>
    Private Sub LiveAlarms_Filter(sender As Object, e As FilterEventArgs)
        Try
            ' Multi-server mode bypasses every test below, so all items show.
            If (_ShowMultiServerLiveAlarm) Then
                e.Accepted = True
            Else
                ' Check again for DataContext
                Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
                ' DirectCast of a Nothing DataContext yields Nothing. A DataContext of another
                ' type throws here and ends up in the Catch, which leaves the item accepted.
                If (vmDataContext Is Nothing) Then
                    ' Do nothing for filter or sorting if the datacontext is not ready
                    Return
                End If

                Dim alarm = TryCast(e.Item, AlarmItemViewModel)
                If (alarm Is Nothing) Then
                    Return
                End If
                ' Server event rows return before any filter test.
                If EventMonitorAgent.IsServerEventType(alarm.EventType) Then
                    Return
                End If
                If (Me.FlagApplyByFilter) Then
                    Dim flagCamera = vmDataContext.FilterAlarmByCameraSelect(alarm)
                    ' The host fills this through the ByRef event before the condition test reads
                    ' it.
                    Dim dics As Dictionary(Of Constants.SystemType, Boolean) = Nothing
                    RaiseEvent OnHandleGetStatus(dics)
                    ' The camera test and the name/condition test are computed separately and
                    ' combined below.
                    Dim flagNameEvent = vmDataContext.FilterAlarmItemByCondition(alarm, dics)
                    Dim flag = True
                    ' For example, an alarm whose ConfirmedStatus is "viewed" while the status
                    ' filter list holds only "unchecked" gets flag False. It is then hidden even
                    ' when the camera and condition tests pass.
                    flag = IIf(vmDataContext.GetStatusFilterConditions().Contains(alarm.ConfirmedStatus), True, False)
                    ' Both the camera and condition tests must pass before the status flag
                    ' decides. If either fails, the item is hidden whatever its status.
                    If (flagCamera AndAlso flagNameEvent) Then
                        e.Accepted = flag
                    Else
                        e.Accepted = False
                    End If
                Else
                    ' With filtering switched off, every alarm is accepted, even those the tests
                    ' would reject.
                    e.Accepted = True
                End If
            End If
        Catch exception As Exception
            ' An exception during filtering is logged and leaves Accepted as it was at the throw,
            ' normally True.
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' The alarm to show comes from the button's DataContext, which is the row's item, not from the
    ''' grid selection.
    ''' </summary>
    Private Sub LiveVideoButton_Click(sender As Object, e As MouseButtonEventArgs)
        ' Check again for DataContext
        If (Me.DataContext Is Nothing OrElse Me.DataContext.GetType() IsNot GetType(LiveEventResultViewModel)) Then
            Return
        End If
        Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)

        ' The sender must be a Button. The row's AlarmItemViewModel is taken from its DataContext,
        ' and a non-alarm context does nothing.
        Dim button = DirectCast(sender, Button)
        If (button IsNot Nothing) Then
            Dim alarm = TryCast(button.DataContext, AlarmItemViewModel)
            If (alarm IsNot Nothing) Then
                vmDataContext.OpenLiveVideoWindow(alarm)
            End If
        End If
    End Sub
    ''' <summary>
    ''' DetectedImage_PreviewMouseLeftButtonDown
    ''' </summary>
    Private Sub DetectedImage_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' The export permission check comes first. When it fails, the event is left unhandled and
        ' only the permission message appears.
        If (Not ASM300Service.GetCurrentUser().AllowExport) Then
            Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
            Return
        End If

        ' Marking the press handled before the drag starts keeps the grid from treating it as a
        ' row click.
        e.Handled = True
        ' Check again for DataContext
        If (Me.DataContext Is Nothing OrElse Me.DataContext.GetType() IsNot GetType(LiveEventResultViewModel)) Then
            Return
        End If
        Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)

        ' False asks the view model for a drag of the detected image. The registered image handler
        ' below passes True.
        vmDataContext.DragDropThumbnail(sender, False)
    End Sub


    ''' <summary>
    ''' RegisteredImage_PreviewMouseLeftButtonDown
    ''' </summary>
    Private Sub RegisteredImage_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Same permission gate as the detected image. A denied user gets the message and no drag.
        If (Not ASM300Service.GetCurrentUser().AllowExport) Then
            Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
            Return
        End If

        e.Handled = True
        ' Check again for DataContext
        If (Me.DataContext Is Nothing OrElse Me.DataContext.GetType() IsNot GetType(LiveEventResultViewModel)) Then
            Return
        End If
        Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)

        ' True selects the registered image for the drag-and-drop.
        vmDataContext.DragDropThumbnail(sender, True)
    End Sub


    ''' <summary>
    ''' GridLiveResult_PreviewMouseLeftButtonDown
    ''' </summary>
    Private Sub GridLiveResult_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Cannot open a new window while another one is actived
        If (Utilities.IsWindowActivated(Of LiveAlarmDetailControl)()) Then
            ' While a LiveAlarmDetailControl window is active, clicks on the grid do nothing.
            Return
        End If

        ' Only open Live Alarm Details when clicking on image
        ' Check again for DataContext
        If (Me.DataContext Is Nothing OrElse Me.DataContext.GetType() IsNot GetType(LiveEventResultViewModel)) Then
            Return
        End If

        ' Dont open Live Alarm Details in case Show Multi Server Live Alarm is true
        If (_ShowMultiServerLiveAlarm) Then
            Return
        End If

        Dim selectedAlarm As AlarmItemViewModel = Nothing
        ' Only a click whose original source is exactly an Image named "PlayIcon" is used. Other
        ' clicks, including on other images, leave selectedAlarm Nothing and return.
        If (e.OriginalSource.GetType() Is GetType(Image) AndAlso DirectCast(e.OriginalSource, Image).Name.Equals("PlayIcon")) Then
            Dim playIcon As Image = DirectCast(e.OriginalSource, Image)
            If (playIcon IsNot Nothing) Then
                selectedAlarm = DirectCast(playIcon.DataContext, AlarmItemViewModel)
            End If
        End If

        If (selectedAlarm Is Nothing) Then
            Return
        End If
        ' Check again for DataContext
        Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
        If (vmDataContext Is Nothing) Then
            Return
        End If

        ' The view model is primed with the chosen alarm, the live tab and the grid before the
        ' window is created, because the detail window is built from that same view model.
        vmDataContext.OpenDetailAlarmItem(selectedAlarm, Constants.EventMonitorTabSelected.LiveEventTab, Me.gridLiveResult)
        Utilities.OpenWindowDialog(New LiveAlarmDetailControl(vmDataContext))

    End Sub

    ''' <summary>
    ''' Opens the view model's alarm-select action. Any exception is logged rather than passed to
    ''' WPF.
    ''' </summary>
    Private Sub btnAlarmSelect_Click(sender As Object, e As RoutedEventArgs)
        Try

            If (Me.DataContext Is Nothing OrElse Me.DataContext.GetType() IsNot GetType(LiveEventResultViewModel)) Then
                Return
            End If

            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
            vmDataContext.OpenActionAlarmSelect()

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Mouse move event handler for listbox
    ''' </summary>
    Private Sub ListBox_MouseMove(sender As Object, e As MouseEventArgs)
        ' False means the pointer is over a row's ListBox, so GridLiveResult_PreviewMousewheel
        ' reroutes the wheel to that list instead of scrolling the grid.
        isStopScrollParent = False
    End Sub

    ''' <summary>
    ''' Mouse leave event handler for listbox
    ''' </summary>
    Private Sub ListBox_MouseLeave(sender As Object, e As MouseEventArgs)
        ' Leaving the list restores normal wheel scrolling of the grid.
        isStopScrollParent = True
    End Sub

    ''' <summary>
    ''' Shared by the three ListBox handlers and the grid's wheel handler. It starts True, so the
    ''' grid scrolls until the pointer moves over a list.
    ''' </summary>
    Private isStopScrollParent As Boolean = True
    ''' <summary>
    ''' Mouse scroll event handler for listbox
    ''' </summary>
    Private Sub ListBox_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Scrolls the ListBox's inner ScrollViewer by the opposite of the wheel delta. For
        ' example, one notch up gives Delta 120, so the vertical offset drops by 120 and the list
        ' moves toward its top.
        Dim listBoxTarget = DirectCast(sender, ListBox)
        If Not listBoxTarget Is Nothing Then
            Dim FindScrollviewerResult = Utilities.FindVisualChild(Of ScrollViewer)(listBoxTarget)
            If Not FindScrollviewerResult Is Nothing Then
                FindScrollviewerResult.ScrollToVerticalOffset(FindScrollviewerResult.VerticalOffset + e.Delta * -1)
            End If
        End If
        ' Handled is set even when no ScrollViewer is found, so the wheel never bubbles from the
        ' list on to the grid.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Runs before the grid scrolls. When the pointer is over a row's ListBox, the grid's own
    ''' scroll is cancelled and the wheel is replayed on that ListBox.
    ''' </summary>
    Private Sub GridLiveResult_PreviewMousewheel(sender As Object, e As MouseWheelEventArgs) Handles gridLiveResult.PreviewMouseWheel
        Try
            ' Close People Search Option when scroll the gridview
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
                ' Any open people search option is closed on every wheel move, whether or not the
                ' wheel is rerouted.
                DirectCast(Me.DataContext, LiveEventResultViewModel).ClosePeopleSearchOption()

            End If
            Dim grid As DataGrid = CType(sender, DataGrid)
            ' Rerouting happens only when no earlier handler took the event and the pointer is
            ' inside a list, as tracked by isStopScrollParent.
            If Not grid Is Nothing AndAlso Not e.Handled AndAlso (Not isStopScrollParent) Then
                e.Handled = True
                ' A new MouseWheelEvent is built from the same device, time and delta, because the
                ' original preview event is already marked handled and cannot be reraised.
                Dim eventArg As New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
                eventArg.RoutedEvent = UIElement.MouseWheelEvent
                eventArg.Source = sender
                Dim datagridrow As DataGridRow = Nothing
                ' Types are matched exactly, so only a TextBlock, ScrollViewer or Border under the
                ' pointer leads to a row. Any other source leaves the row Nothing, and the wheel,
                ' already handled, scrolls nothing.
                Select Case (e.OriginalSource.GetType())
                    Case GetType(TextBlock)
                        datagridrow = Utilities.FindVisualParent(Of DataGridRow)(DirectCast(e.OriginalSource, TextBlock), Nothing)
                        Exit Select
                    Case GetType(ScrollViewer)
                        datagridrow = Utilities.FindVisualParent(Of DataGridRow)(DirectCast(e.OriginalSource, ScrollViewer), Nothing)
                        Exit Select
                    Case GetType(Border)
                        datagridrow = Utilities.FindVisualParent(Of DataGridRow)(DirectCast(e.OriginalSource, Border), Nothing)
                        Exit Select
                    Case Else
                        Exit Select
                End Select

                ' The first ListBox found in the row gets the event, which ListBox_MouseWheel
                ' turns into scrolling.
                If Not datagridrow Is Nothing Then
                    Dim FindListBox = Utilities.FindVisualChild(Of ListBox)(datagridrow)
                    If Not FindListBox Is Nothing Then
                        ' Throw the event to the parent datagrid
                        FindListBox.RaiseEvent(eventArg)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' CloseDetailAlarmItem_Clicked
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">e</param>
    ''' <remarks>CloseDetailAlarmItem_Clicked</remarks>
    Private Sub CloseDetailAlarmItem_Clicked(sender As Object, e As RoutedEventArgs)
        ' Any exception from closing or reloading is logged here.
        Try
            ' Invoke runs the body on the UI thread and waits for it, so the close has finished
            ' when the handler returns.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      ' Check again for DataContext
                                                      If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
                                                          Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
                                                          ' The detail item is closed before the list is
                                                          ' reloaded from the cache, so the reload sees the
                                                          ' state left after closing.
                                                          vmDataContext.CloseDetailAlarmItem(False)
                                                          vmDataContext.UpdateListAlarmFromCache()
                                                      End If
                                                  End Sub)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the view model's face registration window when DataContext is the expected view model;
    ''' otherwise the click is ignored.
    ''' </summary>
    Private Sub FaceRegistrationButton_Click(sender As Object, e As RoutedEventArgs)
        ' Check again for DataContext
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
            vmDataContext.OpenFaceRegistrationWindow()

        End If
    End Sub

    Private Sub ResearchPeopleButton_Click(sender As Object, e As RoutedEventArgs)
        ' Check again for DataContext
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
            vmDataContext.OpenPeopleSearchOption()

        End If
    End Sub

    Private Sub ResearchVehicleButton_Click(sender As Object, e As RoutedEventArgs)
        ' Check again for DataContext
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
            vmDataContext.OpenVehicleSearchOption()

        End If
    End Sub

    ''' <summary>
    ''' Both option buttons call the same search. True marks option 1 and False option 2.
    ''' </summary>
    Private Sub ResearchPeopleOption1_Click(sender As Object, e As RoutedEventArgs)
        ' Check again for DataContext
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
            vmDataContext.ResearchPeopleByOption(True)

        End If
    End Sub

    ''' <summary>
    ''' Passes False to the same people search that option 1 calls with True.
    ''' </summary>
    Private Sub ResearchPeopleOption2_Click(sender As Object, e As RoutedEventArgs)
        ' Check again for DataContext
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)
            vmDataContext.ResearchPeopleByOption(False)

        End If
    End Sub

    ''' <summary>
    ''' SaveThumbnailMenu_Click
    ''' </summary>
    Private Sub SaveThumbnailMenu_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Snapshot permission, not export permission, gates saving a thumbnail. A denied user
            ' sees the message and nothing is saved.
            If (Not ASM300Service.GetCurrentUser().AllowSnapshot) Then
                Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.SnapshotPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
                Return
            End If

            ' The click is marked handled only after the permission check passes.
            e.Handled = True
            ' Check again for DataContext
            If (Me.DataContext Is Nothing OrElse Me.DataContext.GetType() IsNot GetType(LiveEventResultViewModel)) Then
                Return
            End If
            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)

            ' The alarm is the menu item's DataContext, which the context menu inherits from the
            ' row. Any other context type is skipped.
            Dim menuItem = DirectCast(sender, MenuItem)
            If (menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing AndAlso TypeOf menuItem.DataContext Is AlarmItemViewModel) Then
                vmDataContext.SaveThumbnailFromMenu(DirectCast(menuItem.DataContext, AlarmItemViewModel))
            End If
        Catch exception As Exception
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' ExportVideoPlayerMenu_Click
    ''' </summary>
    Private Sub ExportVideoPlayerMenu_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Video export uses the same export permission as dragging images out.
            If (Not ASM300Service.GetCurrentUser().AllowExport) Then
                Utilities.OpenSubWindowDialog(New MessageBoxUI(My.Resources.ExportPermissionMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
                Return
            End If

            e.Handled = True
            ' Check again for DataContext
            If (Me.DataContext Is Nothing OrElse Me.DataContext.GetType() IsNot GetType(LiveEventResultViewModel)) Then
                Return
            End If
            Dim vmDataContext = DirectCast(Me.DataContext, LiveEventResultViewModel)

            Dim menuItem = DirectCast(sender, MenuItem)
            If (menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing AndAlso TypeOf menuItem.DataContext Is AlarmItemViewModel) Then
                vmDataContext.ExportVideoPlayerFromMenu(DirectCast(menuItem.DataContext, AlarmItemViewModel))
            End If
        Catch exception As Exception
            Logger.WriteException(exception, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' An unhandled error code leaves the message empty, so no popup appears for it.
    ''' </summary>
    Public Async Sub ReceivedErrorEvent(sender As Object, e As EventInfoArgs)
        Try
            ' The LongRunning task only hands the work back to the UI dispatcher and waits there.
            ' An exception inside the dispatched code passes out of Invoke and the task, is
            ' rethrown at Await and is logged by the Catch below.
            Await Task.Factory.StartNew(Sub()
                                            Application.Current.Dispatcher.Invoke(Sub()
                                                                                      ' The type check is exact, so an ErrorInfo of a type
                                                                                      ' derived from AlarmError is ignored.
                                                                                      If e.ErrorInfo.GetType() Is GetType(AlarmError) Then
                                                                                          Dim errorInfo As AlarmError = e.ErrorInfo
                                                                                          If errorInfo IsNot Nothing Then
                                                                                              Dim message As String = String.Empty
                                                                                              If Not String.IsNullOrEmpty(errorInfo.ErrorCode) Then
                                                                                                  ' Each listed error code selects one of nine popup
                                                                                                  ' texts, and several codes share a text. A code not
                                                                                                  ' listed, or an empty code, leaves message empty.
                                                                                                  Select Case errorInfo.ErrorCode
                                                                                                      Case "0x000102"
                                                                                                          message = My.Resources.PopupSystemAlarm_1
                                                                                                      Case "0x000204", "0x010108", "0x010203"
                                                                                                          message = My.Resources.PopupSystemAlarm_2
                                                                                                      Case "0x000401", "0x000402", "0x000403", "0x000404", "0x001001", "0x001002", "0x001003",
                                                                                                           "0x010201", "0x010202", "0x010401", "0x010402", "0x010403", "0x010404",
                                                                                                           "0x011001", "0x011002", "0x011003"
                                                                                                          message = My.Resources.PopupSystemAlarm_3
                                                                                                      Case "0x001004", "0x001101", "0x001102", "0x001105", "0x001201", "0x001202", "0x001203"
                                                                                                          message = My.Resources.PopupSystemAlarm_4
                                                                                                      Case "0x001103", "0x001104", "0x001106"
                                                                                                          message = My.Resources.PopupSystemAlarm_5
                                                                                                      Case "0x010103"
                                                                                                          message = My.Resources.PopupSystemAlarm_6
                                                                                                      Case "0x011202"
                                                                                                          message = My.Resources.PopupSystemAlarm_7
                                                                                                      Case "0x010204", "0x010205"
                                                                                                          message = My.Resources.PopupSystemAlarm_8
                                                                                                      Case "0x001204"
                                                                                                          message = My.Resources.PopupSystemAlarm_9
                                                                                                  End Select
                                                                                              End If
                                                                                              ' While a MessageSystemError window is already
                                                                                              ' active, new messages are dropped rather than
                                                                                              ' stacked, so at most one system error popup shows
                                                                                              ' at a time.
                                                                                              If Not String.IsNullOrEmpty(message) AndAlso Not Utilities.IsWindowActivated(Of MessageSystemError)() Then
                                                                                                  ' The resource text stores line breaks as the
                                                                                                  ' literal "&#10;". A plain string does not interpret
                                                                                                  ' XML entities, so they are replaced here.
                                                                                                  If message.Contains("&#10;") Then
                                                                                                      message = message.Replace("&#10;", Environment.NewLine)
                                                                                                  End If
                                                                                                  ' The popup is shown from the UI thread, because
                                                                                                  ' this whole block runs inside Dispatcher.Invoke.
                                                                                                  Utilities.ShowMessageBox(New MessageSystemError(String.Format("{0}", message), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
                                                                                              End If
                                                                                          End If
                                                                                      End If
                                                                                  End Sub)
                                        End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Alarm notifications are added to the live list through the view model on the UI thread.
    ''' </summary>
    Public Async Sub ReceivedAlarmEvent(sender As Object, e As EventInfoArgs)
        Try
            Await Task.Factory.StartNew(Sub()
                                            ' Background priority queues the list update behind
                                            ' input and rendering work, so a burst of alarms does
                                            ' not freeze the UI.
                                            Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                                                                                ' An EventInfo whose type is not exactly AlarmEvent,
                                                                                                                                ' or a DataContext of another type, is ignored.
                                                                                                                                If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is LiveEventResultViewModel AndAlso e.EventInfo.GetType() Is GetType(AlarmEvent) Then
                                                                                                                                    Dim alarmInfo As AlarmEvent = e.EventInfo
                                                                                                                                    If alarmInfo IsNot Nothing Then
                                                                                                                                        DirectCast(Me.DataContext, LiveEventResultViewModel).UpdateListAlarmResult(alarmInfo)
                                                                                                                                    End If
                                                                                                                                End If
                                                                                                                            End Sub))
                                        End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' VI access-control, LPR and VCA events join the live list like alarms.
    ''' </summary>
    Public Sub ReceivedServerEvent(sender As Object, e As EventInfoArgs)
        Try
            ' This handler calls the view model directly on the raising thread, without
            ' dispatching, unlike the alarm and error handlers. A DataContext of another type,
            ' including Nothing, is skipped.
            If TypeOf Me.DataContext Is LiveEventResultViewModel Then
                DirectCast(Me.DataContext, LiveEventResultViewModel).UpdateListServerEvent(e.ServerEventInfo)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' The four action buttons differ only in the action name they pass to ActionAlarmRequest, and
    ''' each shows the same failure message when the awaited result is False.
    ''' </summary>
    Private Async Sub btnAlarmChangeStatus_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
                ' The action name string tells the view model which request to send. The awaited
                ' Boolean reports success.
                Dim result As Boolean = Await DirectCast(Me.DataContext, LiveEventResultViewModel).ActionAlarmRequest("ActionAlarmChangeStatus")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the change-status button, with the close action name.
    ''' </summary>
    Private Async Sub btnAlarmSendCGIClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
                Dim result As Boolean = Await DirectCast(Me.DataContext, LiveEventResultViewModel).ActionAlarmRequest("ActionAlarmSendCGIClose")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the change-status button, with the open action name.
    ''' </summary>
    Private Async Sub btnAlarmSendCGIOpen_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
                Dim result As Boolean = Await DirectCast(Me.DataContext, LiveEventResultViewModel).ActionAlarmRequest("ActionAlarmSendCGIOpen")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the change-status button, with the suspend action name.
    ''' </summary>
    Private Async Sub btnAlarmSendCGISuspend_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel) Then
                Dim result As Boolean = Await DirectCast(Me.DataContext, LiveEventResultViewModel).ActionAlarmRequest("ActionAlarmSendCGISuspend")
                If Not result Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ActionAlarmFailedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Set at the end of every Dispose(Boolean) call, so cleanup runs at most once.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' The timer is stopped first so that no tick runs while the rest is torn down.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Cleanup runs only when called with disposing True, as the public Dispose does.
                StopGetCurrentDateTime()
                ' Dispose all disposable components
                WeakEventManager(Of EventMonitorAgent, EventArgs).RemoveHandler(EventMonitorAgent.GetInstance(), LiveEventResultControl.EventNotificationName, AddressOf Me.ReceivedAlarmEvent)
                WeakEventManager(Of EventMonitorAgent, EventArgs).RemoveHandler(EventMonitorAgent.GetInstance(), "ServerEventNotification", AddressOf Me.ReceivedServerEvent)

                ' The menu setting child is disposed and released so it is not disposed a second
                ' time.
                If (LiveEventMenuSetting IsNot Nothing) Then
                    LiveEventMenuSetting.Dispose()
                    LiveEventMenuSetting = Nothing
                End If
                ' Setting DataContext to Nothing after disposing the view model makes the later
                ' handlers' DataContext checks fail, so events arriving after disposal do nothing.
                If (Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(LiveEventResultViewModel)) Then
                    DirectCast(Me.DataContext, LiveEventResultViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If

            ' Indicate object is now disposed
        End If
        ' Set outside the If, so a call with disposing False also marks the control disposed.
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime no finalizer needs to run, because cleanup has been done.
        GC.SuppressFinalize(Me)
    End Sub


#End Region
#Region "Filter and Order By Datagrid Live event result"
    ''' <summary>
    ''' Backing field for FlagSearchByFilter. The property stores and returns it without other
    ''' logic.
    ''' </summary>
    Private _FlagSearchByFilter As Boolean

    Public Property FlagSearchByFilter As Boolean
        Get
            Return _FlagSearchByFilter
        End Get
        Set(value As Boolean)
            _FlagSearchByFilter = value
        End Set
    End Property
    ''' <summary>
    ''' One direction flag per sortable column, flipped after each click on that column's header.
    ''' Date starts True, so the first date click sorts ascending; the other three start False, so
    ''' their first click sorts ascending too. A column's flag is not reset when another column is
    ''' clicked.
    ''' </summary>
    Public Property IsCameraOrderByDescending As Boolean = False
    Public Property IsEventOrderByDescending As Boolean = False
    Public Property IsDateOrderByDescending As Boolean = True
    Public Property IsSimilarityOrderByDescending As Boolean = False


    ''' <summary>
    ''' Toggles the status filter popup: each click flips IsOpenPopupStatusFilter on the view model.
    ''' </summary>
    Private Sub OpenFilterPopup(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenPopupStatusFilter = Not DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenPopupStatusFilter
    End Sub

    ''' <summary>
    ''' Applies the status filter through the view model.
    ''' </summary>
    Private Sub OnFilterByStatus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DirectCast(Me.DataContext, LiveEventResultViewModel).FilterAlarmByStatus()
    End Sub


    ''' <summary>
    ''' The three single-row menu handlers set the alarm's status to "unchecked", "viewed" or
    ''' "checked" and then refilter by status when the view model flag they check is False.
    ''' </summary>
    Private Sub MnuNew_Clicked(sender As Object, e As RoutedEventArgs)

        Try
            ' The menu item is taken from OriginalSource, not sender, and its DataContext is the
            ' row's alarm.
            Dim menuItem = DirectCast(e.OriginalSource, MenuItem)

            If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing Then
                Dim item As AlarmItemViewModel = DirectCast(menuItem.DataContext, AlarmItemViewModel)

                ' Choosing the status the alarm already has returns early, skipping both the
                ' update and the refilter.
                If item.ConfirmedStatus.Equals("unchecked") Then
                    Return
                End If

                item.UpdateAlarm("unchecked")
            End If
            ' The refilter runs only while this view model flag is False.
            If DirectCast(Me.DataContext, LiveEventResultViewModel).IsFilterByStatusViewed = False Then

                DirectCast(Me.DataContext, LiveEventResultViewModel).FilterAlarmByStatus()
            End If
        Catch ex As Exception
            ' Failures are written to WriteLogFile with the message only, unlike the handlers
            ' above that log through Logger.
            WriteLogFile.LogError(ex.Message())

        End Try


    End Sub
    ''' <summary>
    ''' Sets the row's alarm to "viewed", with the same early return on an unchanged status and the
    ''' same conditional refilter.
    ''' </summary>
    Private Sub MnuViewed_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim menuItem = DirectCast(e.OriginalSource, MenuItem)

            If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing Then
                Dim item As AlarmItemViewModel = DirectCast(menuItem.DataContext, AlarmItemViewModel)
                If item.ConfirmedStatus.Equals("viewed") Then
                    Return
                End If
                item.UpdateAlarm("viewed")
            End If
            If DirectCast(Me.DataContext, LiveEventResultViewModel).IsFilterByStatusViewed = False Then
                DirectCast(Me.DataContext, LiveEventResultViewModel).FilterAlarmByStatus()
            End If
        Catch ex As Exception
            WriteLogFile.LogError(ex.Message())

        End Try


    End Sub
    ''' <summary>
    ''' Sets the row's alarm to "checked".
    ''' </summary>
    Private Sub MnuDismissed_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim menuItem = DirectCast(e.OriginalSource, MenuItem)

            If menuItem IsNot Nothing AndAlso menuItem.DataContext IsNot Nothing Then
                Dim item As AlarmItemViewModel = DirectCast(menuItem.DataContext, AlarmItemViewModel)
                If item.ConfirmedStatus.Equals("checked") Then
                    Return
                End If
                item.UpdateAlarm("checked")
            End If
            ' Unlike the two handlers above, this one checks the IsFilterByStatusDismissed flag
            ' before refiltering.
            If DirectCast(Me.DataContext, LiveEventResultViewModel).IsFilterByStatusDismissed = False Then
                DirectCast(Me.DataContext, LiveEventResultViewModel).FilterAlarmByStatus()
            End If
        Catch ex As Exception
            WriteLogFile.LogError(ex.Message())

        End Try


    End Sub

    ''' <summary>
    ''' Changes every selected alarm to "unchecked", one at a time.
    ''' </summary>
    Private Async Sub OnChangeAlarmSelectedToNew(sender As Object, e As RoutedEventArgs)
        Try
            ' With nothing selected, the code goes straight to clearing the selection below. The
            ' Finally restores the processing state, tab lock and grid on every path, also when an
            ' update throws.
            If gridLiveResult.SelectedItems.Count > 0 Then
                ' Configured limit. For example, with a limit of 50 and 60 rows selected, the
                ' limit message shows and nothing is updated.
                Dim maxRows As Integer = Utilities.GetMaxRowsCanSelectToUpdateConfig()
                If gridLiveResult.SelectedItems.Count > maxRows Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.LimitAlarmSelectMessage, maxRows), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                End If
                ' The processing message is shown, the tab lock is released and the grid is
                ' disabled before the loop, keeping the user from clicking the grid while the loop
                ' awaits.
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsDisplayMessageProcessing = True
                DirectCast(Me.DataContext, LiveEventResultViewModel)._EventMonitorViewModel.IsLockedTab = False
                ' Disabling the grid keeps the selection unchanged while SelectedItems is
                ' enumerated across the awaits.
                gridLiveResult.IsEnabled = False
                For Each item In gridLiveResult.SelectedItems
                    DirectCast(item, AlarmItemViewModel).UpdateAlarm("unchecked")
                    ' The 500 ms pause spaces out the updates. For example, 10 selected rows take
                    ' about five seconds.
                    Await Task.Delay(500)
                Next
            End If
            ' Clearing the selection after the loop returns the grid to no selected row.
            gridLiveResult.SelectedIndex = -1
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        Finally
            ' These restore steps also run after the early return for too many rows, so the grid
            ' is re-enabled and the tab lock set True on that path as well.
            DirectCast(Me.DataContext, LiveEventResultViewModel).IsDisplayMessageProcessing = False
            DirectCast(Me.DataContext, LiveEventResultViewModel)._EventMonitorViewModel.IsLockedTab = True
            gridLiveResult.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same batch flow as OnChangeAlarmSelectedToNew, with the limit check, the 500 ms pause and
    ''' the Finally restore, writing "viewed".
    ''' </summary>
    Private Async Sub OnChangeAlarmSelectedToViewed(sender As Object, e As RoutedEventArgs)
        Try
            If gridLiveResult.SelectedItems.Count > 0 Then
                Dim maxRows As Integer = Utilities.GetMaxRowsCanSelectToUpdateConfig()
                If gridLiveResult.SelectedItems.Count > maxRows Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.LimitAlarmSelectMessage, maxRows), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                End If
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsDisplayMessageProcessing = True
                DirectCast(Me.DataContext, LiveEventResultViewModel)._EventMonitorViewModel.IsLockedTab = False
                gridLiveResult.IsEnabled = False
                For Each item In gridLiveResult.SelectedItems
                    DirectCast(item, AlarmItemViewModel).UpdateAlarm("viewed")
                    Await Task.Delay(500)
                Next
            End If
            gridLiveResult.SelectedIndex = -1
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        Finally
            DirectCast(Me.DataContext, LiveEventResultViewModel).IsDisplayMessageProcessing = False
            DirectCast(Me.DataContext, LiveEventResultViewModel)._EventMonitorViewModel.IsLockedTab = True
            gridLiveResult.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same batch flow, writing "checked".
    ''' </summary>
    Private Async Sub OnChangeAlarmSelectedToDismissed(sender As Object, e As RoutedEventArgs)
        Try
            If gridLiveResult.SelectedItems.Count > 0 Then
                Dim maxRows As Integer = Utilities.GetMaxRowsCanSelectToUpdateConfig()
                If gridLiveResult.SelectedItems.Count > maxRows Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Format(My.Resources.LimitAlarmSelectMessage, maxRows), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                End If
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsDisplayMessageProcessing = True
                DirectCast(Me.DataContext, LiveEventResultViewModel)._EventMonitorViewModel.IsLockedTab = False
                gridLiveResult.IsEnabled = False
                For Each item In gridLiveResult.SelectedItems
                    DirectCast(item, AlarmItemViewModel).UpdateAlarm("checked")
                    Await Task.Delay(500)
                Next
            End If
            gridLiveResult.SelectedIndex = -1
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        Finally
            DirectCast(Me.DataContext, LiveEventResultViewModel).IsDisplayMessageProcessing = False
            DirectCast(Me.DataContext, LiveEventResultViewModel)._EventMonitorViewModel.IsLockedTab = True
            gridLiveResult.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' On focus, moves the caret to the end of an existing comment so that typing appends rather
    ''' than replacing the text.
    ''' </summary>
    Private Sub OnCommentGotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim txtBoxComment = DirectCast(sender, TextBox)

        ' Empty or null text needs no caret move.
        If txtBoxComment IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtBoxComment.Text) Then
            txtBoxComment.SelectionLength = txtBoxComment.Text.Length
            txtBoxComment.SelectionStart = txtBoxComment.Text.Length
        End If
    End Sub


    ''' <summary>
    ''' Replaces the grid's built-in sorting: a click on a known header sets a two-key sort on the
    ''' LiveAlarmsSource view and the matching arrow icons on the view model.
    ''' </summary>
    Private Sub myDataGrid_PreviewMouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim senderElement = DirectCast(e.OriginalSource, DependencyObject)

        ' Walks up the visual tree from the click target. It stops at a cell, so clicks inside
        ' rows end the search without sorting, or at a header.
        While (senderElement IsNot Nothing AndAlso Not TypeOf senderElement Is DataGridCell AndAlso Not TypeOf senderElement Is DataGridColumnHeader)
            senderElement = VisualTreeHelper.GetParent(senderElement)
        End While

        ' Only a header click sorts. Reaching the top without a cell or header does nothing.
        If senderElement IsNot Nothing AndAlso TypeOf senderElement Is DataGridColumnHeader Then
            Dim clickedHeader = TryCast(senderElement, DataGridColumnHeader)
            Dim liveAlarmsSource = DirectCast(Me.FindResource("LiveAlarmsSource"), CollectionViewSource)
            ' Existing sorts are cleared before the header text is matched. A header whose text
            ' matches none of the four resource strings therefore leaves the view unsorted.
            liveAlarmsSource.SortDescriptions.Clear()

            ' Headers are identified by their displayed text, so each column header must equal its
            ' resource string exactly for this branch to run.
            If clickedHeader.Column.Header.ToString() = My.Resources.DisplayTextAlarmCamera Then
                If IsCameraOrderByDescending Then
                    ' Camera name is the primary key, and date descending breaks ties, so equal
                    ' cameras list their newest alarm first.
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("CameraInfo.CameraName", ListSortDirection.Descending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownCamera = True
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpCamera = False

                Else
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("CameraInfo.CameraName", ListSortDirection.Ascending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownCamera = False
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpCamera = True

                End If
                ' The flag flips after sorting. Starting from False, the first click sorts
                ' ascending and the second descending.
                IsCameraOrderByDescending = Not IsCameraOrderByDescending
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownEvent = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpEvent = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpSimilarity = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownDate = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpDate = False

            ElseIf clickedHeader.Column.Header.ToString() = My.Resources.DisplayTextAlarmEvent Then
                If IsEventOrderByDescending Then
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("EventName", ListSortDirection.Descending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownEvent = True
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpEvent = False
                Else
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("EventName", ListSortDirection.Ascending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownEvent = False
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpEvent = True
                End If
                IsEventOrderByDescending = Not IsEventOrderByDescending
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownCamera = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpCamera = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpSimilarity = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownDate = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpDate = False

            ElseIf clickedHeader.Column.Header.ToString() = My.Resources.DisplayTextSimilarity Then
                If IsSimilarityOrderByDescending Then
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("Similarity", ListSortDirection.Descending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownSimilarity = True
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpSimilarity = False
                Else
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("Similarity", ListSortDirection.Ascending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpSimilarity = True
                End If
                IsSimilarityOrderByDescending = Not IsSimilarityOrderByDescending
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownCamera = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpCamera = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownEvent = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpEvent = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownDate = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpDate = False
            ElseIf clickedHeader.Column.Header.ToString() = My.Resources.DisplayTextAlarmDateTime Then
                ' IsDateOrderByDescending starts True, so the first date click sorts oldest first,
                ' and the flag flips to False for the next click.
                If IsDateOrderByDescending Then
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Ascending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("Similarity", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownDate = True
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpDate = False
                Else
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("DateItem", ListSortDirection.Descending))
                    liveAlarmsSource.SortDescriptions.Add(New SortDescription("Similarity", ListSortDirection.Descending))
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownDate = False
                    DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpDate = True
                End If
                IsDateOrderByDescending = Not IsDateOrderByDescending
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownCamera = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpCamera = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownEvent = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpEvent = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowDownSimilarity = False
                DirectCast(Me.DataContext, LiveEventResultViewModel).IsOpenIconArrowUpSimilarity = False
            End If
        End If
    End Sub


#End Region
End Class
