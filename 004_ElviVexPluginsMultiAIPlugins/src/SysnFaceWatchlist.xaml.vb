' This window lets a user fetch the registered faces from a selected source AI server, narrow them
' with popup filters, and copy the selected faces to a target server. The constructor creates one
' SysnFaceWatchlistViewModel and makes it the DataContext, and every handler reads and writes that
' shared model. Most filter handlers set a criterion on SearchItem, call FilterFaceRegistered and
' close their popup. The Get and Copy buttons each work as a start/cancel toggle, with a
' CancellationTokenSource held in a field. Both operations first probe a server with
' CheckSeverAIComunicate and restore the idle controls when the probe fails.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports ElviVex.Plugins.Common.Utility.ResourceUtility
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.MultiAIPlugins.Controls.SysnFaceWatchlist
Imports ElviVex.Plugins.MultiAIPlugins.Controls.UIComponents
Imports ElviVex.Plugins.MultiAIPlugins.Packages
Imports ElviVex.Plugins.MultiAIPlugins.Utility
Partial Public Class SysnFaceWatchlist
    Implements IDisposable

#Region "Constant Def"
    ''' <summary>
    ''' NumberZero and NumberOne serve as combo box indexes in Window_Loaded and as count and text
    ''' constants elsewhere.
    ''' </summary>
    Public Const NumberZero As Integer = 0
    Public Const NumberOne As Integer = 1
    ''' <summary>
    ''' Joins the three copy-count phrases into the single summary line built in CopyFaceData.
    ''' </summary>
    Public Const Comma As String = ", "
    ''' <summary>
    ''' Format applied to the date picked in the validity-period calendar, as a four-digit year, a
    ''' two-digit month and a two-digit day separated by hyphens.
    ''' </summary>
    Public Const DateFormat_yyyyMMdd As String = "yyyy-MM-dd"
    ''' <summary>
    ''' Matches any run of one or more non-digit characters; OnPreviewTextInput rejects input that
    ''' matches, so "7" is accepted and "a" or "-" is blocked.
    ''' </summary>
    Public Const RegexExpression As String = "[^0-9]+"
    'For search name of checkbox control
    Public Const CheckboxFilterAge As String = "CheckboxFilterAge"
    ''' <summary>
    ''' Handlers compare these strings with the sender's Name in Select Case blocks, so each must
    ''' equal a control name declared in the XAML; a renamed control would fall through silently.
    ''' </summary>
    Public Const CheckboxFilterGender As String = "CheckboxFilterGender"
    Public Const CheckboxFilterCategory As String = "CheckboxFilterCategory"
    Public Const CheckboxFilterMatching As String = "CheckboxFilterMatching"
    Public Const CheckboxFilterTrackingId As String = "CheckboxFilterTrackingId"
    Public Const CheckboxFilterValidityPeriod As String = "CheckboxFilterValidityPeriod"
    Public Const CheckboxFilterDeleteType As String = "CheckboxFilterDeleteType"
    Public Const CheckboxFilterResult As String = "CheckboxFilterResult"
    Public Const RadioButtonMale As String = "radMale"
    Public Const RadioButtonFemale As String = "radFemale"
    Public Const RadioButtonArbitrary As String = "radArbitrary"
    ''' <summary>
    ''' Mapped to Matching.Enable and Matching.Disable in OnFilterMatchingStatus by comparing them
    ''' with the radio button's Name.
    ''' </summary>
    Public Const RadioButtonMatchingEnable As String = "radMatchingEnable"
    Public Const RadioButtonMatchingDisable As String = "radMatchingDisable"

    ''' <summary>
    ''' Mapped to the DeleteType members in OnFilterDeleteType; any other radio name leaves
    ''' SearchItem.DeleteType unchanged.
    ''' </summary>
    Public Const RadioButtonDeleteTypeDeleteRegistration As String = "radDeleteTypeDeleteRegistration"
    Public Const RadioButtonDeleteTypeDisableMatching As String = "radDeleteTypeDisableMatching"

    ''' <summary>
    ''' OnClearFilter uses these names to decide which single filter a clear button resets.
    ''' </summary>
    Public Const ButtonValidityPeriodFilter As String = "btnValidityPeriodFilter"
    Public Const ButtonCategoryFilter As String = "btnCategoryFilter"
    Public Const ButtonAgeClearFilter As String = "btnAgeClearFilter"
    Public Const ButtonGenderClearFilter As String = "btnGenderClearFilter"
    Public Const ButtonMatchingFilter As String = "btnMatchingFilter"
    Public Const ButtonAlarmThresholdFilter As String = "btnAlarmThresholdFilter"
    Public Const ButtonDeleteTypeFilter As String = "btnDeleteTypeFilter"
    Public Const ButtonResultFilter As String = "btnResultFilter"
#End Region
#Region "Enum Def"
    ''' <summary>
    ''' All is the first member, so it is the zero value an unassigned field of this type holds.
    ''' </summary>
    Public Enum Gender
        All
        Male
        Female
        Arbitrary
    End Enum
    ''' <summary>
    ''' Only Enable and Disable are assigned by handlers in this class; All is the enum's zero
    ''' value.
    ''' </summary>
    Public Enum Matching
        All
        Enable
        Disable
    End Enum
    Public Enum DeleteType
        All
        DeleteRegistration
        DisableMatching
    End Enum
#End Region
    ''' <summary>
    ''' Created once in the constructor and never replaced, so the bindings and every handler share
    ''' the same model instance.
    ''' </summary>
    Private _ViewModel As SysnFaceWatchlistViewModel
    ''' <summary>
    ''' Cancellation source for a copy run: created just before CopyFaceData, then cancelled and
    ''' disposed when the Copy button is clicked while it reads Cancel.
    ''' </summary>
    Private _CancelTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Cancellation source for a fetch run: replaced at every Get start and cancelled by the next
    ''' click on the Get button.
    ''' </summary>
    Private _CancelGetFaceTokenSource As CancellationTokenSource
    Private _inStateChange As Boolean = False
    ''' <summary>
    ''' Set after the first Dispose(Boolean) call whatever its argument, so the memory trim in
    ''' Dispose runs at most once.
    ''' </summary>
    Private _Disposing As Boolean = False
    Public Sub New()
        InitializeComponent()
        ' Insert code required on object creation below this point.
        _ViewModel = New SysnFaceWatchlistViewModel()
        DataContext = _ViewModel
        ' Initial button visibility follows the same rule as SysnFaceWatchlistView_StateChanged:
        ' Restore shows only when the window is maximized.
        If Me.WindowState = WindowState.Maximized Then
            RestoreButton.Visibility = Visibility.Visible
            MaximizeButton.Visibility = Visibility.Collapsed
        Else
            RestoreButton.Visibility = Visibility.Collapsed
            MaximizeButton.Visibility = Visibility.Visible
        End If
        ' SystemParameters.WorkArea excludes the taskbar, so this cap keeps a maximized window
        ' inside the usable desktop area.
        Me.MaxHeight = SystemParameters.WorkArea.Height

    End Sub
#Region "Win8 winform form UI"
    ''' <summary>
    ''' close form
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Closes the window directly; unlike CommandBinding_Executed_Close, this path does not
        ' call Dispose(True) first.
        Close()
    End Sub

    ''' <summary>
    ''' set New win8 winform form maximize/ down in restore button Click 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ResizeWindow_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Only switches WindowState; the Restore and Maximize buttons are swapped afterwards by
        ' SysnFaceWatchlistView_StateChanged.
        If WindowState = WindowState.Maximized Then
            WindowState = WindowState.Normal
        Else
            WindowState = WindowState.Maximized
        End If
    End Sub
    ''' <summary>
    ''' set Win8's form move
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Window_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim pos As Point = e.GetPosition(Me)
            ' A drag starts only when the press falls in the top 40 device-independent pixels, the
            ' custom title bar area; presses lower in the window are left to other controls.
            If (pos.Y) < 40 Then
                ' DragMove throws when the left button is no longer down; the catch below logs
                ' that case instead of letting it escape.
                DragMove()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region
#Region "Event"
    Private Sub buttonGet_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' GetFaceRegistered decides from IsShowProcessGet whether this click starts a fetch or
        ' cancels the one in progress.
        GetFaceRegistered()
    End Sub

    ''' <summary>
    ''' Event on window loaded
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' The source combo selects the first server when at least one exists. The target
            ' selects the second only when at least two exist, so with three servers the source is
            ' the first and the target the second. With a single server the target stays
            ' unselected.
            If cbbServerSource.Items.Count > NumberZero Then
                cbbServerSource.SelectedIndex = NumberZero
            End If
            If cbbServerTarget.Items.Count > NumberOne Then
                cbbServerTarget.SelectedIndex = NumberOne
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Handle to check Preview text input in TextBox
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnPreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Try
            ' Setting Handled to True stops the character from reaching the TextBox, so keystrokes
            ' that contain a non-digit are dropped.
            e.Handled = Regex.IsMatch(e.Text, RegexExpression)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Handle to Filter Age
    ''' </summary> 
    Private Sub buttonAgeFilter_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The order check runs only when both ends are set ("-" means no bound) and neither
            ' is "100+"; the bounds are compared as numbers. An invalid range shows the message
            ' and leaves the popup open so the values can be corrected.
            If Not _ViewModel.SearchItem.AgeFromItem.Equals("-") AndAlso Not _ViewModel.SearchItem.AgeToItem.Equals("-") AndAlso Not _ViewModel.SearchItem.AgeFromItem.Equals("100+") AndAlso Not _ViewModel.SearchItem.AgeToItem.Equals("100+") AndAlso CInt(_ViewModel.SearchItem.AgeFromItem) > CInt(_ViewModel.SearchItem.AgeToItem) Then
                ' For example, From "30" and To "20" compares 30 > 20 and lands here, while From
                ' "20" and To "100+" skips the check and applies the filter. If CInt meets a value
                ' it cannot convert, it throws, and the catch logs it.
                _ViewModel.UIHasError = True
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.InvalidAgeRangeMessage, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            Else
                ' Applies all current criteria before closing the popup, so the grid reflects the
                ' age range as soon as the popup disappears.
                _ViewModel.FilterFaceRegistered()
                _ViewModel.IsOpenPopupAgeFilter = False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' select all text of text box when click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TextBoxGotFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim txt As TextBox = DirectCast(sender, TextBox)
            ' Selecting the whole text on focus means the first keystroke replaces the old value
            ' instead of appending to it.
            txt.SelectionStart = 0
            txt.SelectionLength = txt.Text.Length
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' On Click open filter's popup
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OpenFilterPopup(sender As Object, e As RoutedEventArgs)
        Try
            ' DirectCast throws for a sender of another type instead of returning Nothing, so the
            ' Nothing check below only covers a null sender.
            Dim chk As CheckBox = DirectCast(sender, CheckBox)
            If chk IsNot Nothing Then
                ' Each filter checkbox toggles its own popup, so a second click closes it. Note
                ' that the tracking-id checkbox drives the alarm-threshold popup.
                Select Case chk.Name
                    Case CheckboxFilterAge
                        _ViewModel.IsOpenPopupAgeFilter = Not _ViewModel.IsOpenPopupAgeFilter
                        Exit Select
                    Case CheckboxFilterGender
                        _ViewModel.IsOpenPopupGenderFilter = Not _ViewModel.IsOpenPopupGenderFilter
                        Exit Select
                    Case CheckboxFilterCategory
                        _ViewModel.IsOpenPopupCategoryFilter = Not _ViewModel.IsOpenPopupCategoryFilter
                        Exit Select
                    Case CheckboxFilterMatching
                        _ViewModel.IsOpenPopupMatchingFilter = Not _ViewModel.IsOpenPopupMatchingFilter
                        Exit Select
                    Case CheckboxFilterTrackingId
                        _ViewModel.IsOpenPopupAlarmThresholdFilter = Not _ViewModel.IsOpenPopupAlarmThresholdFilter
                        Exit Select
                    Case CheckboxFilterValidityPeriod
                        _ViewModel.IsOpenPopupValidityPeriodFilter = Not _ViewModel.IsOpenPopupValidityPeriodFilter
                        Exit Select
                    Case CheckboxFilterDeleteType
                        _ViewModel.IsOpenPopupDeleteTypeFilter = Not _ViewModel.IsOpenPopupDeleteTypeFilter
                        Exit Select
                    Case CheckboxFilterResult
                        _ViewModel.IsOpenPopupResultFilter = Not _ViewModel.IsOpenPopupResultFilter
                        Exit Select
                End Select
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' On selected date
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnSelectDate(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim calendar As Calendar = DirectCast(sender, Calendar)

            If calendar IsNot Nothing Then
                ' SelectedDate is Nothing when the selection is cleared; the filter is then left
                ' as it was and the popup stays open.
                Dim selectedDate As Date? = calendar.SelectedDate
                If selectedDate IsNot Nothing Then
                    ' The criterion is stored as text in the yyyy-MM-dd form, then the list is
                    ' re-filtered and the popup closed.
                    _ViewModel.SearchItem.Validityperiod = selectedDate.Value.ToString(DateFormat_yyyyMMdd)
                    ' Reload data
                    _ViewModel.FilterFaceRegistered()
                    ' Close popup
                    _ViewModel.IsOpenPopupValidityPeriodFilter = False
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Handle to check Age is focused or not
    ''' </summary> 
    Private Sub OnAgeLostFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim tb As TextBox = DirectCast(sender, TextBox)
            If tb IsNot Nothing Then
                ' A box left empty is refilled with "0" when it loses focus, so it never stays
                ' blank; clearing it and tabbing away shows "0".
                If String.IsNullOrEmpty(tb.Text) Then
                    tb.Text = NumberZero.ToString()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub txtAlarmThresholdSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            ' Re-filters on every keystroke without closing the popup, so the grid follows the
            ' threshold while it is typed.
            _ViewModel.FilterFaceRegistered()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub OnSettingAllItemCanCopy(sender As Object, e As RoutedEventArgs)
        Try
            ' No item to copy => discard
            If _ViewModel.ListFaceRegistered.Count = NumberZero Then
                Return
            End If
            ' Get status
            Dim chk As Boolean? = (DirectCast(sender, CheckBox)).IsChecked
            ' Set status
            For Each face As FaceRegisteredItem In _ViewModel.ListFaceRegistered
                ' The header checkbox state is copied to every row, so checking it selects all
                ' rows for copying and unchecking clears them all; the filter is not re-run.
                face.IsSelectToCopy = chk.Value
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub OnFilterMatchingStatus(sender As Object, e As RoutedEventArgs)
        Try
            Dim rad As RadioButton = DirectCast(sender, RadioButton)
            If rad IsNot Nothing Then
                ' Only the two matching radio names change the criterion; the list is re-filtered
                ' and the popup closed in every case.
                Select Case rad.Name
                    Case RadioButtonMatchingEnable
                        _ViewModel.SearchItem.Matching = Matching.Enable
                        Exit Select
                    Case RadioButtonMatchingDisable
                        _ViewModel.SearchItem.Matching = Matching.Disable
                        Exit Select
                End Select
            End If
            ' Reload data
            _ViewModel.FilterFaceRegistered()
            ' Close popup
            _ViewModel.IsOpenPopupMatchingFilter = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub OnFilterDeleteType(sender As Object, e As RoutedEventArgs)
        Try
            Dim rad As RadioButton = DirectCast(sender, RadioButton)
            If rad IsNot Nothing Then
                ' Same pattern as OnFilterMatchingStatus: the radio's name picks the DeleteType,
                ' then the list is re-filtered and the popup closed.
                Select Case rad.Name
                    Case RadioButtonDeleteTypeDeleteRegistration
                        _ViewModel.SearchItem.DeleteType = DeleteType.DeleteRegistration
                        Exit Select
                    Case RadioButtonDeleteTypeDisableMatching
                        _ViewModel.SearchItem.DeleteType = DeleteType.DisableMatching
                        Exit Select
                End Select
            End If
            ' Reload data
            _ViewModel.FilterFaceRegistered()
            ' Close popup
            _ViewModel.IsOpenPopupDeleteTypeFilter = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Handle to Clear Filter
    ''' </summary> 

    Private Sub OnClearFilter(sender As Object, e As RoutedEventArgs)
        Try
            Dim bu As Button = DirectCast(sender, Button)
            If bu IsNot Nothing Then
                ' List-based filters are reset through their Get…FilterList method, and text
                ' criteria are reset by clearing the string. Age is reset by hand.
                Select Case bu.Name
                    Case ButtonValidityPeriodFilter
                        _ViewModel.GetValidityPeriodFilterList()
                        _ViewModel.IsOpenPopupValidityPeriodFilter = False
                        Exit Select
                    Case ButtonCategoryFilter
                        _ViewModel.GetCategoryFilterList()
                        _ViewModel.IsOpenPopupCategoryFilter = False
                        Exit Select
                    Case ButtonAgeClearFilter
                        ' Clearing age also unticks the blank-age option and re-enables both
                        ' inputs, undoing what OnAgeBlankClick disables.
                        _ViewModel.SearchItem.IsFilterByBlankAge = False
                        _ViewModel.SearchItem.AgeFromItem = "-"
                        _ViewModel.SearchItem.AgeToItem = "-"
                        _ViewModel.SearchItem.IsActiveAgeFromItem = True
                        _ViewModel.SearchItem.IsActiveAgeToItem = True
                        _ViewModel.IsOpenPopupAgeFilter = False
                        Exit Select
                    Case ButtonGenderClearFilter
                        _ViewModel.GetGenderFilterList()
                        _ViewModel.IsOpenPopupGenderFilter = False
                        Exit Select
                    Case ButtonMatchingFilter
                        _ViewModel.GetMatchingFilterList()
                        _ViewModel.IsOpenPopupMatchingFilter = False
                        Exit Select
                    Case ButtonAlarmThresholdFilter
                        _ViewModel.SearchItem.AlarmThreshold = String.Empty
                        _ViewModel.IsOpenPopupAlarmThresholdFilter = False
                        Exit Select
                    Case ButtonDeleteTypeFilter
                        _ViewModel.GetDeleteTypeFilterList()
                        _ViewModel.IsOpenPopupDeleteTypeFilter = False
                        Exit Select
                    Case ButtonResultFilter
                        _ViewModel.SearchItem.Result = String.Empty
                        _ViewModel.IsOpenPopupResultFilter = False
                        Exit Select
                End Select
                ' Reload data
                _ViewModel.FilterFaceRegistered()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Handle on text changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnTextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            ' Shared by text boxes whose criteria apply as the user types.
            _ViewModel.FilterFaceRegistered()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub OnAgeBlankClick(sender As Object, e As RoutedEventArgs)
        Dim chk As CheckBox = DirectCast(sender, CheckBox)
        If chk IsNot Nothing Then
            ' IsChecked is a nullable Boolean; VB treats Nothing as False in an If, so an
            ' indeterminate checkbox takes the Else branch.
            If chk.IsChecked Then
                ' Filtering by blank age disables both range inputs and resets them to "-", so no
                ' range is combined with it. The list is not re-filtered here.
                _ViewModel.SearchItem.IsActiveAgeToItem = False
                _ViewModel.SearchItem.IsActiveAgeFromItem = False
                _ViewModel.SearchItem.AgeFromItem = "-"
                _ViewModel.SearchItem.AgeToItem = "-"
            Else
                ' Unticking re-enables the inputs but keeps their current values.
                _ViewModel.SearchItem.IsActiveAgeToItem = True
                _ViewModel.SearchItem.IsActiveAgeFromItem = True
            End If
        End If
    End Sub
    Private Sub OnCheckBoxFilter_Click(sender As Object, e As RoutedEventArgs)
        ' Plain checkbox filters apply immediately, with no popup to close.
        _ViewModel.FilterFaceRegistered()
    End Sub
#End Region
#Region "CommandBinding MinMaxClose"
    Private Sub SysnFaceWatchlistView_StateChanged(sender As Object, e As EventArgs)
        ' Any state other than Normal, such as Minimized or Maximized, shows Restore and hides
        ' Maximize.
        If Me.WindowState.Equals(WindowState.Normal) Then
            RestoreButton.Visibility = Visibility.Collapsed
            MaximizeButton.Visibility = Visibility.Visible
        Else
            RestoreButton.Visibility = Visibility.Visible
            MaximizeButton.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As Windows.Input.CanExecuteRoutedEventArgs)
        ' The minimize, maximize, restore and close commands are always enabled.
        e.CanExecute = True
    End Sub

    Private Sub CommandBinding_Executed_Minimize(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        SystemCommands.MinimizeWindow(Me)
    End Sub
    Private Sub CommandBinding_Executed_Maximize(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        SystemCommands.MaximizeWindow(Me)
    End Sub
    Private Sub CommandBinding_Executed_Restore(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        SystemCommands.RestoreWindow(Me)
    End Sub
    Private Sub CommandBinding_Executed_Close(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Dispose(True) runs before the window closes; if it throws, CloseWindow is skipped
            ' and the error is logged.
            Dispose(True)
            SystemCommands.CloseWindow(Me)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region


#Region "IDisposable Support"

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' The public Dispose always asks for the full path, which includes the working-set trim.
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Passing -1 for both the minimum and the maximum working-set size asks Windows to trim the
    ''' process working set; the return value is ignored by the caller.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetProcessWorkingSetSize",
     CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Private Shared Function SetProcessWorkingSetSize(ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' Overriding Dispose method
    ''' This instance will configure current control state before closing, like save status, last position etc
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub Dispose(dispose As Boolean)
        ' On the first call with True it forces a full collection, waits for finalizers and then
        ' trims the working set. Later calls do nothing because _Disposing is already set.
        If Not _Disposing Then
            If dispose Then
                GC.Collect()
                GC.WaitForPendingFinalizers()
                SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
            End If
        End If
        _Disposing = True
    End Sub
#End Region

    Public Async Sub GetFaceRegistered()
        Try
            ' IsShowProcessGet True means idle, so this click starts a fetch; False means a fetch
            ' is running and the click cancels it.
            If _ViewModel.IsShowProcessGet Then
                ' Switches the UI to the running state: the button turns into Cancel, both server
                ' selectors lock, search criteria reset and earlier copy results are cleared.
                _ViewModel.IsShowProcessGet = False
                _ViewModel.ButtonGetContent = My.Resources.Resources.Cancel
                _ViewModel.IsEnabledServerSourceSelector = False
                _ViewModel.InitItemSearch()
                _ViewModel.CopyResultString = String.Empty
                _ViewModel.IsActiveCopyButton = False
                _ViewModel.IsEnabledServerTargetSelector = False
                _ViewModel.ResultDisplay = String.Empty

                ' Old rows are removed first so a new fetch never mixes with the previous server's
                ' data.
                _ViewModel.ListFaceRegistered.Clear()
                ' A new source per run means cancelling later affects only this fetch.
                _CancelGetFaceTokenSource = New CancellationTokenSource()
                Dim getFaceToken As CancellationToken = _CancelGetFaceTokenSource.Token
                Dim TestResult = Await _ViewModel.CheckSeverAIComunicate(_ViewModel.ServerSourceSelected.AIServer, _CancelGetFaceTokenSource.Token)
                ' The server counts as reachable only when a result exists, is non-empty and
                ' differs from WebExceptionStatus.ConnectFailure's integer value written as text.
                If TestResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(TestResult.Result) AndAlso Not TestResult.Result.Equals(CInt(WebExceptionStatus.ConnectFailure).ToString()) Then
                    Await _ViewModel.GetMatchingFaceByServer(getFaceToken)
                    ' HasInternalServerError is a shared flag read after the fetch; on error the
                    ' idle UI is restored and the message is shown in the result area.
                    If Utilities.HasInternalServerError Then
                        _ViewModel.IsShowProcessGet = True
                        _ViewModel.ResultDisplay = My.Resources.Resources.ConnectToServerErrorMessage
                        _ViewModel.ButtonGetContent = My.Resources.Resources.BtnGet
                        _ViewModel.IsEnabledServerSourceSelector = True
                        Return
                    End If
                    ' A cancelled run stops here, since the cancel click has already restored the
                    ' idle controls, and the filter lists are not rebuilt.
                    If getFaceToken.IsCancellationRequested Then
                        Return
                    End If
                    ' The five filter lists are rebuilt only after a fetch that succeeded and was
                    ' not cancelled.
                    _ViewModel.GetGenderFilterList()
                    _ViewModel.GetCategoryFilterList()
                    _ViewModel.GetMatchingFilterList()
                    _ViewModel.GetDeleteTypeFilterList()
                    _ViewModel.GetValidityPeriodFilterList()
                Else
                    ' Unreachable source: the idle state is restored and a message box names the
                    ' server that failed.
                    _ViewModel.IsShowProcessGet = True
                    _ViewModel.ResultDisplay = My.Resources.Resources.ConnectToServerErrorMessage
                    Utilities.ShowMessageBox(New MessageBoxUI(_ViewModel.ServerSourceSelected.AIServer.ServerName, String.Empty, MessageLayoutType.OKLayout, My.Resources.Resources.ConnectToServerErrorMessage, True), False, True, 1)
                    _ViewModel.ButtonGetContent = My.Resources.Resources.BtnGet
                    _ViewModel.IsEnabledServerSourceSelector = True
                    Return
                End If
            Else
                ' The source is Nothing when no fetch has started yet. The UI returns to idle at
                ' once, without waiting for the fetch to observe the cancellation.
                If _CancelGetFaceTokenSource IsNot Nothing Then
                    _CancelGetFaceTokenSource.Cancel()
                End If
                _ViewModel.IsShowProcessGet = True
                _ViewModel.ButtonGetContent = My.Resources.Resources.BtnGet
                _ViewModel.IsEnabledServerSourceSelector = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Async Function CopyFaceData(cancelTokenSource As CancellationTokenSource) As Task
        Try
            ' The copy runs on a thread-pool task. Passing the token to Task.Run means a source
            ' cancelled before the task starts yields a cancelled task, whose exception is caught
            ' and logged below.
            Await Task.Run(Async Function()
                               ' The view model receives the same source that the Cancel click
                               ' cancels, which links the UI button to CopyData.
                               _ViewModel.CancelTokenSource = cancelTokenSource
                               ' Counts only rows ticked for copying, for example 3 when 3 of 10
                               ' rows are checked.
                               Dim numSelected As Integer = _ViewModel.ListFaceRegistered.Where(Function(x) x.IsSelectToCopy).Count
                               Dim result As MessageItem = Await _ViewModel.CopyData(numSelected)
                               ' The summary joins the succeeded, not-copied and error counters
                               ' with ", ", for example the three formatted phrases for 5, 1 and
                               ' 0.
                               _ViewModel.CopyResultString = (String.Format(My.Resources.Resources.SyncFacewatchlist_TotalSucceeded, _ViewModel.CopySuccessCount) + Comma + String.Format(My.Resources.Resources.SyncFacewatchlist_TotalNotCopied, _ViewModel.NotCopiedCount) + Comma + String.Format(My.Resources.Resources.SyncFacewatchlist_TotalError, _ViewModel.NotCopiedOver1000Count))
                               ' On completion the Copy button text and the Get button are
                               ' restored; the selectors are re-enabled by the caller after the
                               ' Await.
                               _ViewModel.IsShowProcessCopy = True
                               _ViewModel.IsActiveGetButton = True
                               _ViewModel.ButtonContent = My.Resources.Resources.Copy
                               Return True

                           End Function, cancelTokenSource.Token)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Function

    Private Async Sub CopyFaceWatchlist(sender As Object, e As RoutedEventArgs)
        Try
            ' The button text decides the mode: while it reads the Cancel resource, a click stops
            ' the running copy instead of starting one.
            If _ViewModel.ButtonContent.Equals(My.Resources.Resources.Cancel) Then
                _ViewModel.IsShowProcessCopy = True
                _ViewModel.IsActiveGetButton = True
                _ViewModel.IsEnabledServerSourceSelector = True
                _ViewModel.IsEnabledServerTargetSelector = True
                _ViewModel.ButtonContent = My.Resources.Resources.Copy
                ' Cancelling signals CopyData through the view model. The earlier click's Await
                ' then resumes and reaches the shared re-enable lines at the end.
                If _CancelTokenSource IsNot Nothing Then
                    _CancelTokenSource.Cancel()
                    _CancelTokenSource.Dispose()
                End If
            Else
                ' Copying onto the source server is refused before any UI state changes.
                If _ViewModel.ServerTargetSelected.Equals(_ViewModel.ServerSourceSelected) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SyncFacewatchlist_ErrorMessageSameServer, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return
                Else
                    ' The selection check only applies when rows exist; an empty list proceeds
                    ' with zero selected.
                    If _ViewModel.ListFaceRegistered.Count > 0 Then
                        If _ViewModel.ListFaceRegistered.Where(Function(x) x.IsSelectToCopy).Count = 0 Then
                            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SyncFacewatchlist_ErrorMessageNotSelecteFace, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                            Return
                        End If
                    End If
                    ' Locks the controls and flips the button to Cancel before the probe, so a
                    ' second click during the probe takes the cancel path.
                    _ViewModel.ButtonContent = My.Resources.Resources.Cancel
                    _ViewModel.IsShowProcessCopy = False
                    _ViewModel.IsActiveGetButton = False
                    _ViewModel.IsEnabledServerSourceSelector = False
                    _ViewModel.IsEnabledServerTargetSelector = False
                    ' Only the target server is probed here; the source was already checked when
                    ' the faces were fetched.
                    Dim TestResult = Await _ViewModel.CheckSeverAIComunicate(_ViewModel.ServerTargetSelected.AIServer, Nothing)
                    If TestResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(TestResult.Result) AndAlso Not TestResult.Result.Equals(CInt(WebExceptionStatus.ConnectFailure).ToString()) Then
                        ' Copying needs the target to pass CheckServerSupportFace; otherwise the
                        ' idle state is restored with a message.
                        If _ViewModel.CheckServerSupportFace() Then
                            ' A fresh source per copy run, so a cancel affects only the current
                            ' run.
                            _CancelTokenSource = New CancellationTokenSource()
                            Await CopyFaceData(_CancelTokenSource)
                        Else
                            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoFaceCamera, String.Empty, MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                            _ViewModel.IsShowProcessCopy = True
                            _ViewModel.IsActiveGetButton = True
                            _ViewModel.IsEnabledServerSourceSelector = True
                            _ViewModel.IsEnabledServerTargetSelector = True
                            _ViewModel.ButtonContent = My.Resources.Resources.Copy
                            Return
                        End If
                    Else
                        ' Unreachable target: a message box names the server and the idle controls
                        ' are restored.
                        Utilities.ShowMessageBox(New MessageBoxUI(_ViewModel.ServerTargetSelected.AIServer.ServerName, String.Empty, MessageLayoutType.OKLayout, My.Resources.Resources.ConnectToServerErrorMessage, True), False, True, 1)
                        _ViewModel.IsShowProcessCopy = True
                        _ViewModel.IsActiveGetButton = True
                        _ViewModel.IsEnabledServerSourceSelector = True
                        _ViewModel.IsEnabledServerTargetSelector = True
                        _ViewModel.ButtonContent = My.Resources.Resources.Copy
                        Return
                    End If
                End If
            End If
            ' Reached after a copy finishes or after a cancel click, and re-enables both selectors
            ' and the Get button.
            _ViewModel.IsShowProcessCopy = True
            _ViewModel.IsActiveGetButton = True
            _ViewModel.IsEnabledServerSourceSelector = True
            _ViewModel.IsEnabledServerTargetSelector = True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
