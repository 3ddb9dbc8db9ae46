' Provides a WPF date-and-time picker that keeps a formatted text box, a calendar shown in a
' popup, and hour, minute, second and AM/PM selections in step. SelectedDate and SelectedTime are
' the central state: the hour, minute, second and designator properties rebuild SelectedTime,
' whose setter merges it with the calendar's day into SelectedDate, and the SelectedDate change
' callback pushes the new value back into SelectedTime, the calendar and the text. The shared flag
' _IsNotUpdateSelectedDate is raised around each push from a date into the time parts, so the time
' setter does not rebuild the date again and loop. After a selection or month change, day buttons
' are restyled on the dispatcher by finding their Border parts through string Tags. 12-hour or
' 24-hour behaviour follows whether the current culture's long time pattern contains "tt".
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports <xmlns:s="clr-namespace:System;assembly=mscorlib">

Partial Public Class DateTimePickerV2
    Implements INotifyPropertyChanged

#Region "Declarations"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters call this for dependent names as well; for example, setting SelectedTime announces
    ''' SelectedHour, SelectedMinute, SelectedSecond and SelectedDesignator so their bound selectors
    ''' refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Designator strings are read once per instance from the culture current at construction. The
    ''' Designators list and the PM/AM comparisons in GetNewHours and
    ''' DatetimePicker_SelectedDateUpdate use these same strings, so a designator counts as PM only
    ''' when it equals PMDesignator exactly.
    ''' </summary>
    Private ReadOnly PMDesignator As String = DateTimeFormatInfo.CurrentInfo.PMDesignator
    Private ReadOnly AMDesignator As String = DateTimeFormatInfo.CurrentInfo.AMDesignator
    Private Const FormatLengthOfLast As Integer = 2
    ''' <summary>
    ''' Shared across every instance of the control, not kept per picker. While True, the
    ''' SelectedTime and SelectedHour setters leave SelectedDate alone, and the calendar selection
    ''' handler only refreshes the 12-hour parts. It is set to True before, and back to False after,
    ''' each step that copies a date into the time parts.
    ''' </summary>
    Private Shared _IsNotUpdateSelectedDate As Boolean
    ''' <summary>
    ''' Set when the user picks a day in the calendar. CalDisplay_DisplayDateChanged consumes it
    ''' once to choose which month to show, then clears it. It is shared across instances like the
    ''' flag above.
    ''' </summary>
    Private Shared _IsSelectedDateChanged As Boolean = False
    ''' <summary>
    ''' Item lists for the time selectors, filled once by InitTime; their contents depend on the
    ''' 12/24-hour mode seen at construction.
    ''' </summary>
    Private _Hours As New ObservableCollection(Of Integer)
    Private _Minutes As New ObservableCollection(Of Integer)
    Private _Seconds As New ObservableCollection(Of Integer)
    Private _Designators As New ObservableCollection(Of String)
    ''' <summary>
    ''' Hour as chosen in the hour selector: 1 to 12 in 12-hour mode. The SelectedHour setter stores
    ''' any value here, so in 24-hour mode it holds 0 to 23.
    ''' </summary>
    Private _Selected12Hour As Integer
    Private _IsShowSelectedDate As Boolean
    Private _SelectedDesignator As String
    Private _IsVisibleDesignator As Boolean

    Public Sub New()
        InitializeComponent()
        ' Chooses the calendar's display language: any CultureLanguge string containing "ja" gives
        ' Japanese, while Nothing or any other value gives English.
        If Plugin.CultureLanguge IsNot Nothing AndAlso Plugin.CultureLanguge.Contains("ja") Then
            CalDisplay.Language = System.Windows.Markup.XmlLanguage.GetLanguage("ja-JP")
        Else

            CalDisplay.Language = System.Windows.Markup.XmlLanguage.GetLanguage("en-US")
        End If

        ' Runs after InitializeComponent to fill the selector lists and set the designator
        ' visibility.
        InitTime()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fills the selector lists according to the current culture. 24-hour mode lists hours 0 to 23
    ''' and hides the designator; 12-hour mode lists 1 to 12 along with the AM and PM strings. Items
    ''' are appended, not replaced, so this is meant to run once per instance, as the constructor
    ''' does.
    ''' </summary>
    Private Sub InitTime()
        Dim indexHour As Integer
        If Is24Hour() Then
            For indexHour = 0 To 23
                Hours.Add(indexHour)
            Next
            IsVisibleDesignator = False
        Else
            For indexHour = 1 To 12
                Hours.Add(indexHour)
            Next
            Designators.Add(AMDesignator)
            Designators.Add(PMDesignator)
            IsVisibleDesignator = True
        End If

        For index As Integer = 0 To 59
            Minutes.Add(index)
            Seconds.Add(index)
        Next

        IsShowSelectedDate = True
    End Sub

    ''' <summary>
    ''' Reports 24-hour mode unless the current culture's LongTimePattern contains the "tt"
    ''' designator token. For example, a pattern of h:mm:ss tt gives False and HH:mm:ss gives True.
    ''' The pattern is read on every call, so the result follows culture changes, while the Hours
    ''' list keeps the mode seen at construction.
    ''' </summary>
    Public Shared Function Is24Hour() As Boolean
        Dim result As Boolean

        If DateTimeFormatInfo.CurrentInfo.LongTimePattern.Contains("tt") Then
            result = False
        Else
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the AM or PM string for the hour in SelectedTime: hours 0 to 11 give AMDesignator
    ''' and 12 to 23 give PMDesignator. For example, hour 0 gives AM and hour 12 gives PM.
    ''' </summary>
    Public Function Get12HourFormat() As String
        Dim designator As String = AMDesignator
        Dim hour As Integer
        hour = SelectedTime.Hours
        If hour = 0 Then
            hour = 12
        ElseIf hour = 12 Then
            designator = PMDesignator
        ElseIf hour > 12 Then
            hour = hour - 12
            designator = PMDesignator
        End If

        Return designator
    End Function

    ''' <summary>
    ''' Converts SelectedTime's 0 to 23 hour to the 1 to 12 clock: 0 becomes 12, 13 to 23 lose 12,
    ''' and 1 to 12 are kept. So 15 gives 3 and 12 stays 12.
    ''' </summary>
    Public Function GetSelectedHourBy12HourFormat() As Integer
        Dim hour As Integer
        hour = SelectedTime.Hours
        If hour = 0 Then
            hour = 12
        ElseIf hour > 12 Then
            hour = hour - 12
        End If

        Return hour
    End Function

    ''' <summary>
    ''' Computes the 24-hour value to store from the selectors. In 24-hour mode it is SelectedHour.
    ''' In 12-hour mode it is Selected12Hour, with PM mapped by Mod 12 + 12, so 3 PM gives 15 and 12
    ''' PM gives 0 + 12 = 12. AM values are returned unchanged, so 12 AM comes back as 12 and the
    ''' caller turns it into 0.
    ''' </summary>
    Private Function GetNewHours() As Integer
        Dim newHours As Integer
        newHours = SelectedHour

        If Not Is24Hour() Then
            newHours = Selected12Hour
            If PMDesignator.Equals(SelectedDesignator) Then
                newHours = newHours Mod 12 + 12
            End If
        End If

        Return newHours
    End Function

    ''' <summary>
    ''' Rebuilds SelectedDate from the calendar's selected day plus the selected hour, minute and
    ''' second. CalDisplay.SelectedDate must have a value, since .Value throws otherwise. The flag
    ''' stays raised while SelectedDate is assigned, so time changes caused by that assignment do
    ''' not call back into this method.
    ''' </summary>
    Private Sub DatetimePicker_SelectedDateUpdate()
        _IsNotUpdateSelectedDate = True

        Dim newSelectedDate As DateTime = CalDisplay.SelectedDate.Value
        Dim updatedDate As DateTime
        Dim gregorian As New GregorianCalendar
        updatedDate = New DateTime(gregorian.GetYear(newSelectedDate), gregorian.GetMonth(newSelectedDate), gregorian.GetDayOfMonth(newSelectedDate), GetNewHours(), SelectedMinute, SelectedSecond)
        ' Handles 12 AM: GetNewHours returns 12 for it, so the hour is replaced with 0. For
        ' example, 12:30 AM is stored as 00:30 rather than 12:30.
        If Not Is24Hour() AndAlso GetNewHours() = 12 AndAlso AMDesignator.Equals(SelectedDesignator) Then
            updatedDate = New DateTime(gregorian.GetYear(newSelectedDate), gregorian.GetMonth(newSelectedDate), gregorian.GetDayOfMonth(newSelectedDate), 0, SelectedMinute, SelectedSecond)
        End If

        ' Assigning through the property wrapper runs CoerceDate and OnSelectedDateChanged, which
        ' copy the result back into SelectedTime, the calendar and the text box.
        SelectedDate = New DateTime(updatedDate.Ticks)
        _IsNotUpdateSelectedDate = False
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' The default TimeOfDay is read once, when the shared field is initialized, so every instance
    ''' starts from the same time of day rather than the moment it was created.
    ''' </summary>
    Public Shared ReadOnly SelectedTimeProperty As DependencyProperty = DependencyProperty.Register("SelectedTime", GetType(TimeSpan), GetType(DateTimePickerV2), New FrameworkPropertyMetadata(DateTime.Now.TimeOfDay, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Every new DateFormat is checked by ValidateDateFormat and, when accepted, reformats the text
    ''' box through OnDateFormatChanged. A rejected value makes SetValue throw an ArgumentException.
    ''' </summary>
    Public Shared ReadOnly DateFormatProperty As DependencyProperty = DependencyProperty.Register("DateFormat", GetType(String), GetType(DateTimePickerV2), New FrameworkPropertyMetadata(AddressOf OnDateFormatChanged), AddressOf ValidateDateFormat)

    ''' <summary>
    ''' Holds a nullable date, and the DateTime.Now default is likewise read once at type
    ''' initialization. CoerceDate turns any value on the first day of year 1 into Nothing, and
    ''' OnSelectedDateChanged keeps the time parts, calendar and text in step with it.
    ''' </summary>
    Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate", GetType(Nullable(Of DateTime)), GetType(DateTimePickerV2), New FrameworkPropertyMetadata(DateTime.Now, AddressOf OnSelectedDateChanged, AddressOf CoerceDate))

    Public Shared ReadOnly HasSecondFormatProperty As DependencyProperty = DependencyProperty.Register("HasSecondFormat", GetType(Boolean), GetType(DateTimePickerV2), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Setting through this wrapper also writes the formatted text and raises PropertyChanged.
    ''' Bindings and direct SetValue calls skip the wrapper, which is why OnSelectedDateChanged
    ''' formats the text as well.
    ''' </summary>
    Public Property SelectedDate() As Nullable(Of DateTime)
        Get
            Return CType(GetValue(SelectedDateProperty), Nullable(Of DateTime))
        End Get

        Set(ByVal value As Nullable(Of DateTime))
            SetValue(SelectedDateProperty, value)
            If value.HasValue Then DateDisplay.Text = Format(value, DateFormat)
            OnPropertyChanged("SelectedDate")
        End Set
    End Property

    Public Property DateFormat() As String
        Get
            Return CStr(GetValue(DateFormatProperty))
        End Get

        Set(ByVal value As String)
            SetValue(DateFormatProperty, value)
        End Set
    End Property

    Public Property HasSecondFormat() As Boolean
        Get
            Return CBool(GetValue(HasSecondFormatProperty))
        End Get

        Set(ByVal value As Boolean)
            SetValue(HasSecondFormatProperty, value)
        End Set
    End Property

    Public Property SelectedTime() As TimeSpan
        Get
            Dim time As Object
            time = GetValue(SelectedTimeProperty)

            If time Is Nothing Then
                Return New TimeSpan()
            End If

            Return CType(time, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            ' Announces the derived hour, minute, second and designator parts first. Then, unless
            ' a date is currently being copied into the time (flag raised), the new time is merged
            ' with the calendar's day into SelectedDate.
            SetValue(SelectedTimeProperty, value)
            OnPropertyChanged("SelectedHour")
            OnPropertyChanged("SelectedMinute")
            OnPropertyChanged("SelectedSecond")
            OnPropertyChanged("SelectedDesignator")

            If Not _IsNotUpdateSelectedDate Then
                DatetimePicker_SelectedDateUpdate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Item source for the hour selector, filled by InitTime with either 0 to 23 or 1 to 12.
    ''' </summary>
    Public Property Hours() As ObservableCollection(Of Integer)
        Get
            Return _Hours
        End Get
        Set(ByVal value As ObservableCollection(Of Integer))
            _Hours = value
        End Set
    End Property

    Public Property Minutes() As ObservableCollection(Of Integer)
        Get
            Return _Minutes
        End Get
        Set(ByVal value As ObservableCollection(Of Integer))
            _Minutes = value
        End Set
    End Property

    Public Property Seconds() As ObservableCollection(Of Integer)
        Get
            Return _Seconds
        End Get
        Set(ByVal value As ObservableCollection(Of Integer))
            _Seconds = value
        End Set
    End Property

    Public Property Designators() As ObservableCollection(Of String)
        Get
            Return _Designators
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _Designators = value
        End Set
    End Property

    Public Property Selected12Hour() As Integer
        Get
            Return _Selected12Hour
        End Get
        Set(ByVal value As Integer)
            _Selected12Hour = value
        End Set
    End Property

    ''' <summary>
    ''' InitTime sets this to True; the setter only stores the value and notifies bindings.
    ''' </summary>
    Public Property IsShowSelectedDate() As Boolean
        Get
            Return _IsShowSelectedDate
        End Get
        Set(ByVal value As Boolean)
            _IsShowSelectedDate = value
            OnPropertyChanged("IsShowSelectedDate")
        End Set
    End Property

    ''' <summary>
    ''' In 12-hour mode this reads the selector value in Selected12Hour (1 to 12); in 24-hour mode
    ''' it reads the hour of SelectedTime.
    ''' </summary>
    Public Property SelectedHour() As Integer
        Get
            Dim hourValue As Integer

            If Not Is24Hour() Then
                hourValue = Selected12Hour
            Else
                hourValue = SelectedTime.Hours
            End If

            Return hourValue
        End Get
        Set(ByVal value As Integer)
            ' The raw value goes into SelectedTime's hour even in 12-hour mode, and the PM shift
            ' happens afterwards. For example, with PM selected, choosing 3 gives a time of 3:mm.
            ' The SelectedTime setter then rebuilds the date with GetNewHours = 3 Mod 12 + 12 =
            ' 15, and OnSelectedDateChanged writes 15:mm back into SelectedTime.
            Selected12Hour = value

            If Not _IsNotUpdateSelectedDate Then
                SelectedTime = New TimeSpan(value, SelectedTime.Minutes, SelectedTime.Seconds)
            End If

            OnPropertyChanged("SelectedTime")
        End Set
    End Property

    Public Property SelectedMinute() As Integer
        Get
            Return SelectedTime.Minutes
        End Get
        Set(ByVal value As Integer)
            ' Keeps the hour and seconds. Because SelectedTime's setter runs, a minute change also
            ' rebuilds SelectedDate when not suppressed.
            SelectedTime = New TimeSpan(SelectedTime.Hours, value, SelectedTime.Seconds)

            OnPropertyChanged("SelectedTime")
        End Set
    End Property

    Public Property SelectedSecond() As Integer
        Get
            Return SelectedTime.Seconds
        End Get
        Set(ByVal value As Integer)
            Dim second As Integer = value
            ' Seconds are forced to 0 when HasContent is False, so the selector's value is ignored
            ' in that case.
            If Not HasContent Then
                second = 0
            End If

            SelectedTime = New TimeSpan(SelectedTime.Hours, SelectedTime.Minutes, second)
            OnPropertyChanged("SelectedTime")
        End Set
    End Property

    Public Property SelectedDesignator() As String
        Get
            Return _SelectedDesignator
        End Get
        Set(ByVal value As String)
            _SelectedDesignator = value

            ' Re-applies the time with Selected12Hour as its hour, so the SelectedTime setter
            ' rebuilds SelectedDate and GetNewHours applies the new designator. For example, with
            ' 9 selected, switching to PM yields 21. Nothing is rebuilt while SelectedDate is
            ' Nothing.
            If SelectedDate.HasValue Then
                SelectedTime = New TimeSpan(Selected12Hour, SelectedTime.Minutes, SelectedTime.Seconds)
            End If

            OnPropertyChanged("SelectedDesignator")
        End Set
    End Property

    ''' <summary>
    ''' Bound to the designator selector's visibility; InitTime sets it to False in 24-hour mode and
    ''' True in 12-hour mode.
    ''' </summary>
    Public Property IsVisibleDesignator() As Boolean
        Get
            Return _IsVisibleDesignator
        End Get
        Set(ByVal value As Boolean)
            _IsVisibleDesignator = value
            OnPropertyChanged("IsVisibleDesignator")
        End Set
    End Property
#End Region

#Region "Event Handlers"
    ' ##### Update selected date when changing in the date or designator ("AM"/"PM") ######
    Private Sub CalDisplay_SelectedDatesChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles CalDisplay.SelectedDatesChanged

        ' Ignores a cleared selection and any date on the first day of year 1, which CoerceDate
        ' treats as no date.
        If CalDisplay.SelectedDate.HasValue AndAlso Not CalDisplay.SelectedDate.Value.Date = New DateTime(1, 1, 1).Date Then
            ' ##### Update selected date when changing in the date or designator ("AM"/"PM") ######
            If Not _IsNotUpdateSelectedDate Then
                ' A user pick (flag lowered) is recorded for CalDisplay_DisplayDateChanged and
                ' merged with the current time into SelectedDate.
                _IsSelectedDateChanged = True
                DatetimePicker_SelectedDateUpdate()
            End If
            ' ##### Detect designator ("AM"/"PM") changed when switching month/year ######
            If Not Is24Hour() AndAlso _IsNotUpdateSelectedDate Then
                ' When code pushed the selection in, the 12-hour selectors are refreshed from
                ' SelectedTime instead. Selected12Hour is set first because the SelectedDesignator
                ' setter reads it.
                Selected12Hour = GetSelectedHourBy12HourFormat()
                SelectedDesignator = Get12HourFormat()
            End If

            ' Both restyle calls are queued on the dispatcher at Background priority and later run
            ' in this order: every other day loses its highlight, then SelectedDate's day gets it.
            ' SelectedDate must have a value here.
            ResetStyleCalendarDayButton()
            SetStyleCalendarDayButton(Me.SelectedDate.Value)
        End If
    End Sub

    ' ##### Detect date has been changed when switching month/year ######
    Private Sub CalDisplay_DisplayDateChanged(ByVal sender As Object, ByVal e As CalendarDateChangedEventArgs) Handles CalDisplay.DisplayDateChanged
        ' Errors are logged and swallowed. For example, CalDisplay.SelectedDate.Value throws when
        ' nothing is selected, and the month switch is then skipped.
        Try
            If Not CalDisplay.SelectedDate.Value.Date = New DateTime(1, 1, 1).Date Then
                ' ##### Detect date has been changed when switching month/year ######
                If _IsSelectedDateChanged Then
                    Dim displayDate As DateTime
                    Dim newDisplayDate As DateTime
                    Dim oldDisplayDate As DateTime
                    Dim currentMonthDays As Integer
                    Dim MonthOfYearsToDays As Integer ' ##### Determine current month / year #####

                    ' After a user pick, this decides which month to show from where the picked
                    ' day falls. currentMonthDays counts whole days from the first of the previous
                    ' month to the picked date, and the threshold is that month's length plus half
                    ' of it. For example, with a 30-day previous month the threshold is 30 + 15 =
                    ' 45. Picking day 20 gives 30 + 19 = 49, so the next month is shown, while day
                    ' 10 gives 39, so the previous month is shown.
                    displayDate = New DateTime(CalDisplay.SelectedDate.Value.Year, CalDisplay.SelectedDate.Value.Month, 1)
                    oldDisplayDate = displayDate.AddMonths(-1)
                    currentMonthDays = CalDisplay.SelectedDate.Value.Subtract(oldDisplayDate).Days
                    MonthOfYearsToDays = (DateTime.DaysInMonth(oldDisplayDate.Year, oldDisplayDate.Month) + (DateTime.DaysInMonth(oldDisplayDate.Year, oldDisplayDate.Month) \ 2))
                    If currentMonthDays > MonthOfYearsToDays Then
                        displayDate = New DateTime(CalDisplay.SelectedDate.Value.Year, CalDisplay.SelectedDate.Value.Month, 1)
                        newDisplayDate = displayDate.AddMonths(1)
                    Else
                        newDisplayDate = oldDisplayDate
                    End If

                    ' If setting DisplayDate raises this event again while the flag is still set,
                    ' the nested call computes the same month, so the assignment makes no further
                    ' change.
                    CalDisplay.DisplayDate = newDisplayDate

                    ' Cleared so that later month navigation by the user is not redirected.
                    _IsSelectedDateChanged = False
                End If
                ' Re-applies the highlight after every display change, since the visible day
                ' buttons may now stand for other dates.
                ResetStyleCalendarDayButton()
                SetStyleCalendarDayButton(Me.SelectedDate.Value)

            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Function FindVisualParent(Of T As {DependencyObject})(ByVal child As DependencyObject) As T
        'get parent item
        If child Is Nothing Then Return Nothing
        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)

        'we've reached the end of the tree
        If parentObject Is Nothing Then Return Nothing

        'check if the parent matches the type we're looking for
        Dim parentMatch As T = TryCast(parentObject, T)
        If parentMatch IsNot Nothing Then
            Return parentMatch
        Else
            Return FindVisualParent(Of T)(parentObject)
        End If
    End Function

    ''' <summary>
    ''' Walks the visual tree depth first and lazily yields every descendant of type T, each parent
    ''' before its own descendants. The starting object itself is never yielded, and a Nothing start
    ''' yields nothing.
    ''' </summary>
    Private Iterator Function FindVisualChildren(Of T As DependencyObject)(ByVal parentObject As DependencyObject) As IEnumerable(Of T)
        If parentObject IsNot Nothing Then
            For index As Integer = 0 To VisualTreeHelper.GetChildrenCount(parentObject) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(parentObject, index)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Yield DirectCast(child, T)
                End If

                For Each childOfChild As T In FindVisualChildren(Of T)(child)
                    Yield childOfChild
                Next
            Next
        End If
    End Function

    Private Sub SetStyleCalendarDayButton(ByVal dayDate As DateTime)
        ' Queued at Background priority, so it runs after higher-priority work already queued,
        ' such as layout and rendering of the day buttons. It finds the day button whose
        ' DataContext date matches dayDate; if none is visible, selectedDateButtons is Nothing and
        ' no border is touched. Among that button's Borders with string Tags, the selected-day
        ' border is rounded and shown, the search border is shown, and the today marker is hidden.
        System.Windows.Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, _
            Sub()
                Dim selectedDateButtons As CalendarDayButton = Me.FindVisualChildren(Of CalendarDayButton)(Me.CalDisplay).Where(Function(x) (x.DataContext IsNot Nothing AndAlso CDate(x.DataContext).Date = _
                             dayDate.Date)).FirstOrDefault
                Dim CalendarButtonList = Me.FindVisualChildren(Of Border)(selectedDateButtons).Where(Function(x) (x.Tag IsNot Nothing AndAlso x.Tag.GetType() = GetType(String))).ToList()
                Dim selectedBorder = CalendarButtonList.Where(Function(x) x.Tag.ToString().Equals("CalendarSelectDateButton")).FirstOrDefault()
                Dim selectedBorderSearch = CalendarButtonList.Where(Function(x) x.Tag.ToString().Equals("CalendarSelectDateSearchButton")).FirstOrDefault()
                Dim todayBorder = CalendarButtonList.Where(Function(x) x.Tag.ToString().Equals("CalendarTodayButton")).FirstOrDefault()
                If Not selectedBorder Is Nothing Then
                    selectedBorder.CornerRadius = New CornerRadius(16.0)
                    selectedBorder.Opacity = 1
                End If
                If Not selectedBorderSearch Is Nothing Then
                    selectedBorderSearch.Opacity = 1
                End If
                If Not todayBorder Is Nothing Then
                    todayBorder.Opacity = 0
                End If
            End Sub)

    End Sub

    Private Sub ResetStyleCalendarDayButton()
        ' Clears the highlight from every day button whose date differs from SelectedDate:
        ' selected borders are squared and hidden, and the search border and today marker are
        ' hidden too. SelectedDate is read when the queued callback runs, not when it is queued,
        ' and nothing happens if it is Nothing at that time.
        System.Windows.Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, _
            Sub()
                If SelectedDate.HasValue Then
                    Dim selectedDateButtons As List(Of CalendarDayButton) = Me.FindVisualChildren(Of CalendarDayButton)(Me.CalDisplay).Where(Function(x) x.DataContext IsNot Nothing).ToList()
                    Dim nolstCalendarButton As List(Of CalendarDayButton) = Me.FindVisualChildren(Of CalendarDayButton)(Me.CalDisplay).Where(Function(x) (x.DataContext IsNot Nothing AndAlso Not CDate(x.DataContext).Date = _
                                           SelectedDate.Value.Date)).ToList()
                    For Each dayButton As CalendarDayButton In nolstCalendarButton
                        Dim CalendarButtonList = Me.FindVisualChildren(Of Border)(dayButton).Where(Function(x) (x.Tag IsNot Nothing AndAlso x.Tag.GetType() = GetType(String))).ToList()
                        Dim selectedBorder = CalendarButtonList.Where(Function(x) x.Tag.ToString().Equals("CalendarSelectDateButton")).FirstOrDefault()
                        Dim selectedBorderSearch = CalendarButtonList.Where(Function(x) x.Tag.ToString().Equals("CalendarSelectDateSearchButton")).FirstOrDefault()
                        Dim todayBorder = CalendarButtonList.Where(Function(x) x.Tag.ToString().Equals("CalendarTodayButton")).FirstOrDefault()
                        If Not selectedBorder Is Nothing Then
                            selectedBorder.CornerRadius = New CornerRadius(0)
                            selectedBorder.Opacity = 0
                        End If
                        If Not selectedBorderSearch Is Nothing Then
                            selectedBorderSearch.Opacity = 0
                        End If
                        If Not todayBorder Is Nothing Then
                            todayBorder.Opacity = 0
                        End If
                    Next
                End If
            End Sub)
    End Sub

    Private Sub CalDisplay_PreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CalDisplay.PreviewMouseUp
        ' The calendar's CalendarItem can keep mouse capture after a click, so a later click
        ' outside the calendar would first have to release it. Capture is released here, and a
        ' bubbling Click is raised from the element under the pointer so that Click handlers on an
        ' enclosing button still run.
        If TypeOf Mouse.Captured Is System.Windows.Controls.Primitives.CalendarItem Then
            Mouse.Capture(Nothing)

            Dim source As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            If source IsNot Nothing Then
                source.RaiseEvent(New RoutedEventArgs(Primitives.ButtonBase.ClickEvent))
            End If
        End If
    End Sub

    Private Sub DateDisplay_PreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DateDisplay.PreviewMouseUp
        Dim currentSelectionStart As Integer

        ' Selects the whole date part under the caret after a click in the text box.
        currentSelectionStart = DateDisplay.SelectionStart
        FocusOnDatePart(currentSelectionStart)
    End Sub

    ''' <summary>
    ''' Parses text strictly: the culture's short date pattern, then a space, then a time in one of
    ''' the listed shapes (12- or 24-hour, with or without seconds, designator before or after).
    ''' Text holding only a date matches none of them. On success dateConvert receives the parsed
    ''' value; on failure TryParseExact leaves it at DateTime.MinValue.
    ''' </summary>
    Private Function ValidateTimeSpanFomat(ByVal par As Object, ByRef dateConvert As DateTime) As Boolean
        Dim TimeSpanFomat() As String
        Dim ShortDatePattern As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        Dim ShortTimePattern As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        TimeSpanFomat = New String() _
           {String.Format("{0} hhmm", ShortDatePattern), _
             String.Format("{0} hmm", ShortDatePattern), _
             String.Format("{0} h:mm", ShortDatePattern), _
             String.Format("{0} hh\:mm", ShortDatePattern), _
             String.Format("{0} h\:mm tt", ShortDatePattern), _
             String.Format("{0} hh\:mm tt", ShortDatePattern), _
             String.Format("{0} h\:mm\:ss", ShortDatePattern), _
             String.Format("{0} h\:mm\:ss tt", ShortDatePattern), _
             String.Format("{0} hh\:mm\:ss tt", ShortDatePattern), _
             String.Format("{0} H\:mm", ShortDatePattern), _
             String.Format("{0} HH\:mm", ShortDatePattern), _
             String.Format("{0} H\:mm\:ss", ShortDatePattern), _
             String.Format("{0} HH\:mm\:ss", ShortDatePattern), _
             String.Format("{0} tt h:mm", ShortDatePattern), _
             String.Format("{0} tt hh\:mm", ShortDatePattern), _
             String.Format("{0} tt h\:mm", ShortDatePattern), _
             String.Format("{0} tt hh\:mm", ShortDatePattern), _
             String.Format("{0} tt h\:mm\:ss", ShortDatePattern), _
             String.Format("{0} tt h\:mm\:ss", ShortDatePattern), _
             String.Format("{0} tt hh\:mm\:ss", ShortDatePattern), _
             String.Format("{0} tt H\:mm", ShortDatePattern), _
             String.Format("{0} tt HH\:mm", ShortDatePattern), _
             String.Format("{0} tt H\:mm\:ss", ShortDatePattern), _
             String.Format("{0} tt HH\:mm\:ss", ShortDatePattern), _
             String.Format("{0} {1}", ShortDatePattern, ShortTimePattern), _
             String.Format("{0} {1}", ShortDatePattern, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern)}

        ' Runs of two or more spaces are collapsed first, so a double space between date and time
        ' still matches the single space in each pattern. par is ByVal, so the caller's text is
        ' not changed.
        par = Regex.Replace(CStr(par), " {2,}", " ")
        Return DateTime.TryParseExact(CStr(par), TimeSpanFomat, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dateConvert)
    End Function

    Private Sub DateDisplay_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DateDisplay.LostFocus
        ' Undoes edits until the text is a date by IsDate's lenient rules or the undo history is
        ' empty. Typed non-date text therefore falls back to the last text that was a date.
        While Not IsDate(DateDisplay.Text) AndAlso DateDisplay.CanUndo
            DateDisplay.Undo()
        End While
        Dim dateConvert As DateTime = DateTime.MinValue
        ' If the text still fails the strict format check, it is replaced by the formatted
        ' SelectedDate when there is one; otherwise it stays as typed.
        If Not ValidateTimeSpanFomat(DateDisplay.Text, dateConvert) Then
            If SelectedDate.HasValue Then
                DateDisplay.Text = SelectedDate.Value.ToString(DateFormat)
            End If
        End If
        ' When SelectedDate is Nothing, the typed text is applied as well. Text that is not a date
        ' is left as it is.
        If IsDate(DateDisplay.Text) AndAlso (Not SelectedDate.HasValue OrElse SelectedDate.Value <> CDate(DateDisplay.Text)) Then
            ' Applies the text: assigning SelectedDate syncs the calendar and text, then
            ' SelectedTime is set to the parsed time of day. Because that assignment is
            ' unsuppressed, it merges the time with the calendar's day into SelectedDate again.
            SelectedDate = CDate(DateDisplay.Text)
            If SelectedDate.HasValue Then
                SelectedTime = SelectedDate.Value.TimeOfDay
            End If
            ResetStyleCalendarDayButton()
            SetStyleCalendarDayButton(SelectedDate.Value)

        End If

    End Sub

    Private Sub DateTimePicker_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles DateDisplay.PreviewKeyDown

    End Sub

    ''' <summary>
    ''' CDate converts Nothing to DateTime.MinValue, so both Nothing and any time on the first day
    ''' of year 1 end up as Nothing. Every other date is kept, time included.
    ''' </summary>
    Private Shared Function CoerceDate(ByVal d As DependencyObject, ByVal value As Object) As Object
        Dim dateValue As DateTime = CDate(value)
        If dateValue.Date = New DateTime(1, 1, 1).Date Then
            Return Nothing
        End If

        Return New Nullable(Of DateTime)(dateValue)
    End Function

    Public Shared Sub OnDateFormatChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
        ' Reformats the text box with the new format whenever DateFormat changes.
        Dim dp As DateTimePickerV2 = CType(obj, DateTimePickerV2)
        dp.DateDisplay.Text = Format(dp.SelectedDate, dp.DateFormat)
    End Sub

    Public Shared Sub OnSelectedDateChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
        Dim dp As DateTimePickerV2 = CType(obj, DateTimePickerV2)

        ' A cleared date is re-applied through the wrapper, which raises PropertyChanged, and the
        ' text box then shows the format string itself as a placeholder. Assigning the same
        ' Nothing does not call this method again, because the value does not change.
        If IsNothing(args.NewValue) Then
            dp.SelectedDate = CType(args.NewValue, Nullable(Of DateTime))
            dp.DateDisplay.Text = dp.DateFormat
            Exit Sub
        End If

        Dim newDate As DateTime = CDate(args.NewValue)

        ' With the flag raised, setting SelectedTime does not rebuild the date. Selecting the day
        ' in the calendar then makes CalDisplay_SelectedDatesChanged only refresh the 12-hour
        ' selectors, instead of treating it as a user pick.
        _IsNotUpdateSelectedDate = True
        dp.SelectedTime = newDate.TimeOfDay
        dp.CalDisplay.SelectedDate = CType(args.NewValue, Nullable(Of DateTime))
        _IsNotUpdateSelectedDate = False
        dp.DateDisplay.Text = Format(args.NewValue, dp.DateFormat)
    End Sub

    ''' <summary>
    ''' Accepts a format only if Now, formatted with it, reads back as a date through IsDate. Any
    ''' format whose output IsDate cannot parse is rejected.
    ''' </summary>
    Public Shared Function ValidateDateFormat(ByVal par As Object) As Boolean
        Dim parsed As Boolean
        Dim formatText As String
        formatText = CType(par, String)
        parsed = IsDate(Format(DateTime.Now, formatText))

        Return parsed
    End Function

    ''' <summary>
    ''' Selects the run of one format character around the caret, using DateFormat positions as text
    ''' positions, so each part of the text is assumed to be as wide as in the format. The caret is
    ''' clamped to the format's last index, and the selection spans from the character's first
    ''' occurrence to just past its last. For example, with yyyy/MM/dd and the caret at 6, 'M' gives
    ''' start 5 and length |5 - 7| = 2; with the caret on a '/' it gives start 4 and length 4.
    ''' </summary>
    Private Sub FocusOnDatePart(ByVal selstart As Integer)
        If String.IsNullOrEmpty(DateFormat) Then
            Exit Sub
        End If
        Dim separatorChar As Char
        If selstart > DateFormat.Length() - 1 Then
            selstart = DateFormat.Length() - 1
        End If
        separatorChar = CChar(DateFormat.Substring(selstart, 1))
        selstart = DateFormat.IndexOf(separatorChar)
        Dim len As Integer = Math.Abs(selstart - (DateFormat.LastIndexOf(separatorChar) + 1))
        DateDisplay.Focus()
        DateDisplay.Select(selstart, len)
    End Sub

    ''' <summary>
    ''' Opens the calendar popup after bringing the calendar in line with the text box.
    ''' </summary>
    Private Sub OpenCalendarPopup(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dateConvert As DateTime
        ' When the text passes the strict format check, it is pushed into the calendar with the
        ' flag raised. The calendar selects and shows that day, SelectedTime takes its time
        ' without rebuilding the date, and the 12-hour selectors are refreshed from it.
        If ValidateTimeSpanFomat(DateDisplay.Text, dateConvert) Then
            _IsNotUpdateSelectedDate = True
            Me.CalDisplay.SelectedDate = dateConvert
            If CalDisplay.SelectedDate.HasValue Then
                Me.CalDisplay.DisplayDate = dateConvert
                Me.SelectedTime = dateConvert.TimeOfDay
                If Not Is24Hour() AndAlso _IsNotUpdateSelectedDate Then
                    Me.Selected12Hour = GetSelectedHourBy12HourFormat()
                    Me.SelectedDesignator = Me.Get12HourFormat()
                End If
            End If
            _IsNotUpdateSelectedDate = False
        End If

        ' As in DateDisplay_LostFocus, the text is applied when SelectedDate is Nothing too.
        If IsDate(DateDisplay.Text) AndAlso (Not SelectedDate.HasValue OrElse SelectedDate.Value <> CDate(DateDisplay.Text)) Then
            SelectedDate = CDate(DateDisplay.Text)
            If SelectedDate.HasValue Then
                SelectedTime = SelectedDate.Value.TimeOfDay
            End If
        End If


        ' Whichever path was taken above, the calendar opens on SelectedDate's month when there is
        ' one.
        If SelectedDate.HasValue Then
            Me.CalDisplay.DisplayDate = SelectedDate.Value
        End If

        CalendarPopup.IsOpen = True
    End Sub
#End Region

    Private Enum Direction
        Previous = -1
        [Next] = 1
    End Enum

End Class
