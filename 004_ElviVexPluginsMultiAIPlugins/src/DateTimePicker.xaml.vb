Imports System.Collections.ObjectModel 'Provides the ObservableCollection object
Imports System.ComponentModel 'Provides INotifyPropertyChanged and PropertyChangedEventArgs
Imports System.Globalization 'Provides the CultureInfo used to get date time formatting info and so it can be changed at run-time
Imports System.Text.RegularExpressions  'Provides use-of Regex
Imports System.Windows 'Provides use-of DropDownOpenedEvent
Imports System.Windows.Controls 'Provides SelectionChangedEventArgs

Public Class DateTimePicker
  Implements INotifyPropertyChanged

  Public Event PropertyChanged(ByVal obj As Object, ByVal args As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

  Public Sub OnPropertyChanged(ByVal propertyName As String)

    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

  End Sub

  Public Sub New()
    InitializeComponent()
    ' WPF elements format bindings with their own Language, not CurrentCulture, so this aligns
    ' them with the user's culture. th-TH keeps the control's default language.
    If Not CultureInfo.CurrentCulture.Name.Equals("th-TH") Then
      Me.Language = Markup.XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)
    End If
  End Sub

#Region "Variables"
  ''' <summary>
  ''' Contains the PM designator based on the CultureInfo.
  ''' </summary>
  Private ReadOnly PMDesignator As String = My.Resources.DisplayTextCalendarPM

  ''' <summary>
  ''' Contains the AM designator based on the CultureInfo.
  ''' </summary>
  Private ReadOnly AMDesignator As String = My.Resources.DisplayTextCalendarAM

  Private Const FormatLengthOfLast As Integer = 2

  ''' <summary>
  ''' Stores whether or not the SelectedDateProp should be updated when SelectedTime is changed.
  ''' </summary>
  Private Shared IsNotUpdateSelectedDate As Boolean
#End Region

#Region "Properties"
  ''' <summary>
  ''' The 24 hours in a day.
  ''' </summary>
  Public Property Hours As New ObservableCollection(Of Int32)

  ''' <summary>
  ''' The 60 minutes in an hour.
  ''' </summary>
  Public Property Minutes As New ObservableCollection(Of Int32)

  ''' <summary>
  ''' The 60 seconds in a minute.
  ''' </summary>
  Public Property Seconds As New ObservableCollection(Of Int32)

  ''' <summary>
  ''' AM and PM designators.
  ''' </summary>
  Public Property Designators As New ObservableCollection(Of String)

  ''' <summary>
  ''' The current 12-hour format.  If 24-hour format is used, it will
  ''' still return a 12-hour format.
  ''' </summary>
  Public Property Selected12Hour As Integer

  ''' <summary>
  ''' Gets the status of whether SelectedDate should be displayed on the calendar or 1 / 1 / 1 (or vice-vera).
  ''' </summary>
  Public Property IsShowSelectedDate As Boolean
    Get
      Return _IsShowSelectedDate
    End Get
    Set(value As Boolean)
      _IsShowSelectedDate = value
      OnPropertyChanged("IsShowSelectedDate")
    End Set
  End Property

  Private _IsShowSelectedDate As Boolean

  ''' <summary>
  ''' Get/Sets the SelectedHour.  Not a DependencyProperty.
  ''' </summary>
  Public Property SelectedHour As Integer
    Get

      If Not Is24Hour() Then
        Return Selected12Hour
      Else
        Return SelectedTime.Hours
      End If

    End Get
    Set(value As Integer)
      Selected12Hour = value
      ' While updates are suppressed, only the 12-hour value is stored and SelectedTime stays as
      ' is.
      If Not IsNotUpdateSelectedDate Then SelectedTime = New TimeSpan(value, SelectedTime.Minutes, SelectedTime.Seconds)
      OnPropertyChanged("SelectedTime")
    End Set
  End Property

  ''' <summary>
  ''' Get/Sets the SelectedMinute.  Not a DependencyProperty.
  ''' </summary>
  Public Property SelectedMinute As Integer
    Get
      Return SelectedTime.Minutes
    End Get
    Set(value As Integer)
      SelectedTime = New TimeSpan(SelectedTime.Hours, value, SelectedTime.Seconds)
      OnPropertyChanged("SelectedTime")
    End Set
  End Property

  ''' <summary>
  ''' Get/Sets the SelectedSecond.  Not a DependencyProperty.
  ''' </summary>
  Public Property SelectedSecond As Integer
    Get
      Return SelectedTime.Seconds
    End Get
    Set(value As Integer)
      Dim second As Integer = value
      ' Seconds are forced to 0 while the control has no content.
      If Not Me.HasContent Then
        second = 0
      End If
      SelectedTime = New TimeSpan(SelectedTime.Hours, SelectedTime.Minutes, second)
      OnPropertyChanged("SelectedTime")
    End Set
  End Property

  ''' <summary>
  ''' Get/Sets the designator AM/PM.  Not a DependencyProperty.
  ''' </summary>
  Public Property SelectedDesignator() As String
    Get
      Return _SelectedDesignator
    End Get
    Set(value As String)
      _SelectedDesignator = value
      'Updates the SelectedTime only if the SelectedDate has been set by the user
      If SelectedDate.HasValue Then
        ' Selected12Hour is in 1–12. The SelectedTime setter then calls UpdateSelectedDate,
        ' which applies the designator through GetNewHours.
        SelectedTime = New TimeSpan(Selected12Hour, SelectedTime.Minutes, SelectedTime.Seconds)
      End If
      OnPropertyChanged("SelectedDesignator")
    End Set
  End Property

  Private _SelectedDesignator As String

  ''' <summary>
  ''' Gets/Sets whether the Designators are visible.
  ''' </summary>
  Public Property IsVisibleDesignator() As Boolean
    Get
      Return _IsVisibleDesignator
    End Get
    Set(value As Boolean)
      _IsVisibleDesignator = value
      OnPropertyChanged("IsVisibleDesignator")
    End Set
  End Property

  Private _IsVisibleDesignator As Boolean

#End Region

#Region "Methods"
  ''' <summary>
  ''' Get if the current user culture uses 24 hour formatting.
  ''' </summary>
  Public Shared Function Is24Hour() As Boolean
    ' "tt" is the AM/PM designator specifier, and its presence in the long time pattern means
    ' the culture uses a 12-hour clock.
    If DateTimeFormatInfo.CurrentInfo.LongTimePattern.Contains("tt") Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' The 12-hour format designator based on the 24-hour format.  If it is 0, then return 12.
  ''' </summary>
  Public Function Get12HourFormat(Optional hours As Integer = -1) As String
    Dim designator As String = AMDesignator

    If hours.Equals(-1) Then
      hours = SelectedTime.Hours
    End If

    ' Only the designator is returned: hours 0–11 give AM and 12–23 give PM, so 15 gives PM and
    ' 0 gives AM.
    If hours = 0 Then
      hours = 12
    ElseIf hours = 12 Then
      designator = PMDesignator
    ElseIf hours > 12 Then
      hours = hours - 12
      designator = PMDesignator
    End If

    Return designator
  End Function

  ''' <summary>
  ''' Get the SelectedHour by 12-hour format.
  ''' </summary>
  ''' <returns>The 12-hour format.</returns>
  Public Function GetSelectedHourBy12HourFormat() As Integer
    Dim hours = SelectedTime.Hours

    ' 0 becomes 12, 13–23 become 1–11, and 1–12 are kept, so 13 gives 1 and 12 stays 12.
    If hours = 0 Then
      hours = 12
    ElseIf hours > 12 Then
      hours = hours - 12
    End If

    Return hours
  End Function

  ''' <summary>
  ''' See SelectedHour.
  ''' </summary>
  Private Function GetNewHours() As Integer
    Dim hour As Integer

    hour = SelectedHour
    If Not Is24Hour() Then
      hour = Selected12Hour

      If PMDesignator.Equals(SelectedDesignator) Then
        ' PM maps 12 to 12 and 1–11 to 13–23, so 3 PM gives 15. AM values pass through
        ' unchanged, and 12 AM is handled in UpdateSelectedDate.
        hour = (hour Mod 12) + 12
      End If
    End If

    Return hour
  End Function

  Private Sub UpdateSelectedDate()
    Dim date1 As New DateTime(Year(CalDisplay.SelectedDate), Month(CalDisplay.SelectedDate), Day(CalDisplay.SelectedDate),
                             GetNewHours(), SelectedMinute, SelectedSecond)

    ' 12 AM is midnight, so the hour is rebuilt as 0 instead of 12.
    If Not Is24Hour() AndAlso (GetNewHours() = 12 AndAlso AMDesignator.Equals(SelectedDesignator)) Then
      date1 = New DateTime(Year(CalDisplay.SelectedDate), Month(CalDisplay.SelectedDate), Day(CalDisplay.SelectedDate),
                             0, SelectedMinute, SelectedSecond)
    End If

    Dim date2 As New DateTime(date1.Ticks)

    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.Equals("th-TH") Then
      ' The th-TH culture counts years in the Thai Buddhist era, 543 years ahead of the
      ' Gregorian year, so a calendar year of 2567 is stored as 2024.
      Dim year = date2.Year - 543
      date2 = New DateTime(year, date1.Month, date1.Day, date1.Hour, date1.Minute, date1.Second)
    End If
    SelectedDate = date2
  End Sub
#End Region

#Region "Dependency Variables"
  ''' <summary>
  ''' Contains the selected date and time.
  ''' </summary>
  Public Shared ReadOnly SelectedTimeProperty As DependencyProperty = DependencyProperty.Register("SelectedTime", GetType(TimeSpan),
      GetType(DateTimePicker), New FrameworkPropertyMetadata(Date.Now.TimeOfDay, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
#End Region

#Region "Dependency Properties"
  ''' <summary>
  ''' Gets/Sets the DateFormat as a String.
  ''' </summary>
  Public Shared ReadOnly DateFormatProperty As DependencyProperty = DependencyProperty.Register("DateFormat",
             GetType(String), GetType(DateTimePicker), New FrameworkPropertyMetadata(AddressOf OnDateFormatChanged),
                                                      New ValidateValueCallback(AddressOf ValidateDateFormat))

  ''' <summary>
  ''' Gets/Sets the SelectedDate object.  This must be a Date!
  ''' </summary>
  Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate",
      GetType(DateTime?), GetType(DateTimePicker), New FrameworkPropertyMetadata(Nothing, AddressOf OnSelectedDateChanged,
                                                                                 AddressOf CoerceDate))

  Public Shared ReadOnly HasSecondFormatProperty As DependencyProperty =
  DependencyProperty.Register("HasSecondFormat",
                              GetType(Boolean), GetType(DateTimePicker),
                              New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

  Public Property SelectedDate() As DateTime?
    Get
      Return Me.GetValue(SelectedDateProperty)
    End Get
    Set(value As DateTime?)
      Me.SetValue(SelectedDateProperty, value)
      OnPropertyChanged("SelectedDate")
    End Set
  End Property

  ''' <summary>
  ''' A simple string method of setting the date format.
  ''' </summary>
  Public Property DateFormat() As String
    Get
      Return CType(Me.GetValue(DateFormatProperty), String)
    End Get
    Set(value As String)
      Me.SetValue(DateFormatProperty, value)
    End Set
  End Property

  Public Property HasSecondFormat() As Boolean
    Get
      Return CType(Me.GetValue(HasSecondFormatProperty), Boolean)
    End Get
    Set(value As Boolean)
      Me.SetValue(HasSecondFormatProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' The default value is Date.Now.TimeOfDay, captured once when the property is registered, not
  ''' when each control is created.
  ''' </summary>
  Public Property SelectedTime() As TimeSpan
    Get
      Dim temp As Object = Me.GetValue(SelectedTimeProperty)

      If temp Is Nothing Then
        Return New TimeSpan
      Else
        Return CType(temp, TimeSpan)
      End If
    End Get
    Set(value As TimeSpan)
      Me.SetValue(SelectedTimeProperty, value)
      OnPropertyChanged("SelectedHour")
      OnPropertyChanged("SelectedMinute")
      OnPropertyChanged("SelectedSecond")
      OnPropertyChanged("SelectedDesignator")

      ' Every write to SelectedTime rebuilds SelectedDate from the calendar date unless updates
      ' are suppressed.
      If Not IsNotUpdateSelectedDate Then UpdateSelectedDate()
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Sets the content on a SelectedDateChanged.
  ''' </summary>
  Private Sub CalDisplay_SelectedDatesChanged(sender As Object, e As SelectionChangedEventArgs) Handles CalDisplay.SelectedDatesChanged
    ' New Date().Date is 1/1/0001, the empty date, so a selection on that day changes nothing.
    If CalDisplay.SelectedDate.HasValue AndAlso Not (CalDisplay.SelectedDate.Value.Date = New Date().Date) Then
      If Not IsNotUpdateSelectedDate Then

        UpdateSelectedDate()

        If IsShowSelectedDate Then
          Dim tempCal As Controls.Calendar = CType(sender, Controls.Calendar)
          If tempCal IsNot Nothing Then
            If SelectedDate.HasValue Then
              tempCal.DisplayDate = SelectedDate
            End If
          End If
          IsShowSelectedDate = False
        End If
      End If

      If Not Is24Hour() Then
        If IsNotUpdateSelectedDate Then
          Selected12Hour = GetSelectedHourBy12HourFormat()
          SelectedDesignator = Get12HourFormat()
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Focuses the correct DatePart after an arrow key press or after-mouse selection in Date_PreviewMouseUp.
  ''' </summary>
  Private Sub DateDisplay_PreviewMouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles DateDisplay.PreviewMouseUp
    Dim SelStart As Integer = DateDisplay.SelectionStart
    FocusOnDatePart(SelStart)
  End Sub

  ''' <summary>
  ''' Setes the DateDisplay as the last selected date before
  ''' moments ago date was not in the correct format (text part)
  ''' </summary>
  Private Sub DateDisplay_LostFocus(sender As Object, e As RoutedEventArgs) Handles DateDisplay.LostFocus
    'Undo after LostFocus to make sure that the date is valid.
    Do Until IsDate(DateDisplay.Text)
      If Not DateDisplay.CanUndo Then Exit Do
      DateDisplay.Undo()
    Loop

    Dim date1 As DateTime
    ' The text must match DateFormat exactly under the invariant culture. Otherwise it is
    ' replaced with the current SelectedDate, and left as is when there is none.
    If Not DateTime.TryParseExact(DateDisplay.Text, DateFormat, CultureInfo.InvariantCulture,
                                  Globalization.DateTimeStyles.None, date1) Then
      If SelectedDate IsNot Nothing Then
        DateDisplay.Text = SelectedDate.Value.ToString(DateFormat)
      End If
    End If

    If IsDate(DateDisplay.Text) Then
      ' When SelectedDate is Nothing, the text is applied as well.
      If Not SelectedDate.HasValue OrElse SelectedDate.Value <> CDate(DateDisplay.Text) Then
        SelectedDate = CDate(DateDisplay.Text)
        If SelectedDate IsNot Nothing Then
          ' Keeps the hour, minute and second parts in step with the typed date.
          SelectedTime = SelectedDate.Value.TimeOfDay
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' This probably was not done correctly.
  ''' </summary>
  Private Sub DateTimePicker_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles DateDisplay.PreviewKeyDown

  End Sub

#Region "Callbacks"

  Private Shared Function CoerceDate(ByVal d As System.Windows.DependencyObject, ByVal value As Object) As Object
    ' CDate(Nothing) gives 1/1/0001, so both Nothing and any value falling on that day are
    ' coerced to Nothing, meaning no date selected.
    If CDate(value).Date.Equals(New DateTime(1, 1, 1).Date) Then
      Return Nothing
    End If

    Dim newDate As DateTime? = CDate(value)
    Return newDate
  End Function

  ''' <summary>
  ''' Sets a new DateFormat when DateFormat is changed.
  ''' </summary>
  Public Shared Sub OnDateFormatChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
    Dim picker As DateTimePicker = obj
    picker.DateDisplay.Text = Format(picker.SelectedDate, picker.DateFormat)
  End Sub

  ''' <summary>
  ''' Changes picker.SelectedDate when _SelectedDate is changed by the CalDisplay.  Model->UserControl.
  ''' </summary>
  Public Shared Sub OnSelectedDateChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)

    Dim picker As DateTimePicker = obj

    'Copied from the original class.
    If IsNothing(args.NewValue) Then

      ' Nothing leaves the text box showing the format string itself.
      picker.SelectedDate = args.NewValue
      picker.DateDisplay.Text = picker.DateFormat

    Else

      Dim tempDate As DateTime = CDate(args.NewValue)
      ' The flag is Shared, so while it is set every DateTimePicker instance skips rebuilding
      ' SelectedDate. Here it stops the SelectedTime setter and the calendar's
      ' SelectedDatesChanged handler from calling UpdateSelectedDate and writing SelectedDate
      ' again from inside this callback.
      IsNotUpdateSelectedDate = True
      picker.SelectedTime = tempDate.TimeOfDay
      picker.CalDisplay.SelectedDate = args.NewValue
      ' The flag must be cleared again, or every later time or calendar change on any picker
      ' stops updating SelectedDate.
      IsNotUpdateSelectedDate = False

      picker.DateDisplay.Text = Format(args.NewValue, picker.DateFormat)

    End If

  End Sub

  ''' <summary>
  ''' Validates a format as a value acceptable by IsDate.
  ''' </summary>
  ''' <param name="par">The date format to validate as an Object.</param>
  Public Shared Function ValidateDateFormat(ByVal par As Object) As Boolean
    Dim DateFormat As String = CType(par, String)
    ' A format whose output for today IsDate cannot read fails validation, and SetValue then
    ' throws ArgumentException.
    Return IsDate(Format(Date.Now, DateFormat))
  End Function

#End Region

#Region "Controls"

  ''' <summary>
  ''' Finds the next DatePart and focuses on that after removing focus from the DateDisplay.
  ''' </summary>
  Private Sub FocusOnDatePart(ByVal selstart As Integer)
    ' A caret at or past the end selects the format's last character. With "dd/MM/yyyy" and the
    ' caret at 3, 'M' gives start 3 and length 2. This relies on the text lining up character
    ' for character with the format.
    If (selstart > DateFormat.Length - 1) Then selstart = DateFormat.Length - 1

    Dim DatePart As Char = CChar(DateFormat.Substring(selstart, 1))
    selstart = DateFormat.IndexOf(DatePart)
    Dim sellen As Integer = CInt(Math.Abs(selstart - (DateFormat.LastIndexOf(DatePart) + 1)))
    DateDisplay.Focus()
    DateDisplay.Select(selstart, sellen)
  End Sub

  Private Sub OpenCalendarPopup(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    'Initialize The TimeCollections
    InitTime()

    Dim tempDate As Date

    ' Round-tripping through DateFormat drops every part the format does not show. With
    ' "dd/MM/yyyy" the time becomes midnight.
    If SelectedDate.HasValue AndAlso Date.TryParseExact(SelectedDate.Value.ToString(DateFormat, System.Globalization.CultureInfo.InvariantCulture), DateFormat,
                          CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, tempDate) Then
      SelectedDate = tempDate
      If CalDisplay.SelectedDate.HasValue Then
        CalDisplay.DisplayDate = tempDate
      End If
    End If

    If Not Is24Hour() Then
      ' The designator is taken from SelectedTime.
      SelectedDesignator = Get12HourFormat()
    End If

    CalendarPopup.IsOpen = True
  End Sub

  Private Sub InitTime()

    If Is24Hour() Then

      'Initialize 24-hour format.
      For Index As Integer = 0 To 23
        ' The collections are only appended to, so each check keeps repeated popup openings from
        ' adding duplicates.
        If Not Hours.Contains(Index) Then
          Hours.Add(Index)
        End If
      Next

      IsVisibleDesignator = False

    Else

      'Initialize 12-hour format, 1 to 12.
      For Index As Integer = 1 To 12
        If Not Hours.Contains(Index) Then
          Hours.Add(Index)
        End If
      Next

      'Add designators.
      Designators.Clear()
      Designators.Add(AMDesignator)
      Designators.Add(PMDesignator)

      IsVisibleDesignator = True

    End If

    'Add Minutes and Seconds.
    For Index As Integer = 0 To 59
      If Not Minutes.Contains(Index) Then
        Minutes.Add(Index)
      End If
      If Not Seconds.Contains(Index) Then
        Seconds.Add(Index)
      End If
    Next

    ' Makes the next calendar selection scroll the calendar to SelectedDate once, after which
    ' SelectedDatesChanged resets it.
    IsShowSelectedDate = True

  End Sub

#End Region

  Private Enum Direction As Integer
    Previous = -1
    [Next] = 1
  End Enum

End Class
