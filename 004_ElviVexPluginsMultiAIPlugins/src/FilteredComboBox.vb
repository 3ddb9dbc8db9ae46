' Turns an editable ComboBox of DataItem objects into a type-to-filter box. Setting an ItemsSource
' installs FilterItem on that collection's default view. The key handlers then keep the typed
' text, refresh the view and open the drop-down as the user types. PreviewKeyDown records the text
' before each key in _OldFilter, so OnKeyUp can tell whether the key changed it. When typing ends
' by Tab, Return or losing focus with nothing selected, the first item containing the text is
' selected, or else the text is cleared. The toggle button shows the whole list until the next key
' press.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Text.RegularExpressions
Imports System.Windows.Threading

Public Class FilteredComboBox
    Inherits ComboBox

    ''' <summary>
    ''' Text as it stood at the end of the last PreviewKeyDown; OnKeyUp compares against it to tell
    ''' whether the key edited the text.
    ''' </summary>
    Private _OldFilter As String = String.Empty
    ''' <summary>
    ''' Last text typed as a filter. Escape puts it back into Text, and OnKeyUp re-applies it after
    ''' the base handler changes the box.
    ''' </summary>
    Private _CurrentFilter As String = String.Empty
    ''' <summary>
    ''' True after the toggle button is clicked, which makes FilterItem pass every item; the next
    ''' PreviewKeyDown sets it back to False.
    ''' </summary>
    Private _IsShowAll As Boolean = False

    ''' <summary>
    ''' Set by the LPR views' markup; the filtering here does not read them.
    ''' </summary>
    Public Shared ReadOnly IsFullRowItemProperty As DependencyProperty = DependencyProperty.Register("IsFullRowItem", GetType(Boolean), GetType(FilteredComboBox), New PropertyMetadata(False))
    Public Shared ReadOnly DelayTimeoutProperty As DependencyProperty = DependencyProperty.Register("DelayTimeout", GetType(Integer), GetType(FilteredComboBox), New PropertyMetadata(0))
    Public Shared ReadOnly IsNotBlankItemProperty As DependencyProperty = DependencyProperty.Register("IsNotBlankItem", GetType(Boolean), GetType(FilteredComboBox), New PropertyMetadata(False))

    Public Property IsFullRowItem As Boolean
        Get
            Return CBool(GetValue(IsFullRowItemProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsFullRowItemProperty, value)
        End Set
    End Property

    Public Property DelayTimeout As Integer
        Get
            Return CInt(GetValue(DelayTimeoutProperty))
        End Get
        Set(value As Integer)
            SetValue(DelayTimeoutProperty, value)
        End Set
    End Property

    Public Property IsNotBlankItem As Boolean
        Get
            Return CBool(GetValue(IsNotBlankItemProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsNotBlankItemProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Looked up from the template on each access and Nothing until the template is applied. The
    ''' key and focus handlers and OnApplyTemplate rely on the template containing a part with this
    ''' name.
    ''' </summary>
    Protected ReadOnly Property EditableTextBox() As TextBox
        Get
            Return TryCast(GetTemplateChild("PART_EditableTextBox"), TextBox)
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the template has no part named ToggleButton; OnApplyTemplate checks for that
    ''' case.
    ''' </summary>
    Protected ReadOnly Property ToggeButton() As ToggleButton
        Get
            Return TryCast(GetTemplateChild("ToggleButton"), ToggleButton)
        End Get
    End Property

    ''' <summary>
    ''' The filter goes on the collection's default view, which WPF shares among all controls bound
    ''' to the same collection, so they are filtered too. The old collection's view has its filter
    ''' removed, so it shows all items again.
    ''' </summary>
    Protected Overrides Sub OnItemsSourceChanged(ByVal oldValue As IEnumerable, ByVal newValue As IEnumerable)
        If newValue IsNot Nothing Then
            CollectionViewSource.GetDefaultView(newValue).Filter = AddressOf FilterItem
        End If
        If oldValue IsNot Nothing Then
            Dim view = CollectionViewSource.GetDefaultView(oldValue)
            If view IsNot Nothing Then
                view.Filter = Nothing
            End If
        End If
        MyBase.OnItemsSourceChanged(oldValue, newValue)
    End Sub

    ''' <summary>
    ''' Tab, Return, Escape and LeftCtrl are handled here and never reach the base class, so the
    ''' built-in ComboBox handling of those keys is skipped. All other keys go to the base, and Down
    ''' also opens the drop-down.
    ''' </summary>
    Protected Overrides Sub OnPreviewKeyDown(ByVal e As KeyEventArgs)
        Select Case e.Key
            Case Key.Tab, Key.Return
                Me.IsDropDownOpen = False
            Case Key.Escape
                Me.IsDropDownOpen = False
                ' Escape drops the selection and puts back the last typed filter text.
                Me.SelectedIndex = -1
                Text = _CurrentFilter
            Case Key.LeftCtrl
                Me.IsDropDownOpen = True
            Case Else
                If e.Key = Key.Down Then
                    Me.IsDropDownOpen = True
                End If
                MyBase.OnPreviewKeyDown(e)
        End Select
        ' Runs after every key, so one key press ends show-all mode, and the text is captured
        ' before the key changes it.
        _IsShowAll = False
        _OldFilter = Text
    End Sub

    ''' <summary>
    ''' Handles each key after the text box has applied it; every case that returns skips the typing
    ''' logic in Case Else.
    ''' </summary>
    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        Select Case e.Key
            Case Key.Up
                ' Up and Down move the current item of the Items view while staying within 0 to
                ' Count - 1; at either end nothing happens.
                If Items.CurrentPosition > 0 Then
                    Items.MoveCurrentToPrevious()
                    Return
                End If
            Case Key.Down
                If Items.CurrentPosition < Items.Count - 1 Then
                    Items.MoveCurrentToNext()
                    Return
                End If
            ' This case comes before Case Else, so releasing Ctrl only refreshes the filter and
            ' skips the typing handling below.
            Case Key.LeftCtrl, Key.RightCtrl
                RefreshFilter()
                Return
            Case Key.Tab, Key.Return
                ' With no selection, the search runs over the whole ItemsSource, not the filtered
                ' view. It takes the first item whose DisplayText contains the trimmed text,
                ' ignoring case, so " ford" selects "Ford" or "Bradford", whichever comes first.
                ' No match clears the text. With an item selected, only the filter is cleared.
                If SelectedItem Is Nothing Then
                    If Not String.IsNullOrWhiteSpace(Text.Trim) Then
                        Application.Current.Dispatcher.Invoke(Sub()
                                                                  Dim itemToBeSelected = New List(Of DataItem)(ItemsSource).FirstOrDefault(Function(p) p.DisplayText.ToLower.Contains(Text.Trim.ToLower))
                                                                  If itemToBeSelected IsNot Nothing Then
                                                                      SelectedItem = itemToBeSelected
                                                                  Else
                                                                      Text = String.Empty
                                                                  End If
                                                              End Sub)
                        Return
                    End If
                Else
                    ClearFilter()
                    Return
                End If
            Case Key.Back, Key.Delete
                ' When the whole text was selected, deleting it also clears the selection and
                ' opens the list; either way the filter runs again.
                If EditableTextBox.SelectionStart = 0 AndAlso EditableTextBox.SelectionLength = EditableTextBox.Text.Length Then
                    IsDropDownOpen = True
                    SelectedIndex = -1
                    Text = String.Empty
                End If
                RefreshFilter()
                Return
            Case Else
                ' Only keys that pass IsSpecialKey and actually changed the text are treated as
                ' typing.
                If Not IsSpecialKey(e.Key) AndAlso Text <> _OldFilter Then
                    If EditableTextBox.SelectionStart = 0 AndAlso EditableTextBox.SelectionLength = EditableTextBox.Text.Length Then
                        Text = String.Empty
                    End If
                    Dim currentFilter = Text
                    If Text <> _OldFilter Then
                        RefreshFilter()
                        SelectedIndex = -1
                        IsDropDownOpen = True
                    End If
                    MyBase.OnKeyUp(e)
                    'change focus and selection happens here, so we have to re-set those
                    _CurrentFilter = currentFilter
                    EditableTextBox.Text = currentFilter
                    EditableTextBox.CaretIndex = currentFilter.Length
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Tests the Key enum member's name, not the character typed. Key.A gives "A" and Key.D1 gives
    ''' "D1"; both match, so neither counts as special.
    ''' </summary>
    Private Function IsSpecialKey(ByVal pressedKey As Key) As Boolean
        Dim regexAlphaNumeric As Regex = New Regex("^[a-zA-Z0-9]+$")
        Return Not regexAlphaNumeric.IsMatch(pressedKey.ToString())
    End Function

    ''' <summary>
    ''' Runs FilterItem again over every item of the default view; does nothing before an
    ''' ItemsSource is set.
    ''' </summary>
    Private Sub RefreshFilter()
        If ItemsSource IsNot Nothing Then
            Dim view = CollectionViewSource.GetDefaultView(ItemsSource)
            view.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Clears both the inner text box and Text and forgets the stored filter, so the refresh that
    ''' follows passes every item.
    ''' </summary>
    Private Sub ClearFilter()
        EditableTextBox.Text = String.Empty
        Text = String.Empty
        _CurrentFilter = String.Empty
        RefreshFilter()
    End Sub

    ''' <summary>
    ''' Items must be DataItem objects, since the cast throws otherwise. An empty Text or show-all
    ''' mode passes everything. Otherwise an item passes when its DisplayText contains Text,
    ''' ignoring case: Text "to" keeps "Toyota" and "Pluto" but drops "Honda".
    ''' </summary>
    Private Function FilterItem(ByVal value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If
        If Text.Length = 0 Then
            Return True
        End If
        If _IsShowAll Then
            Return True
        End If

        Dim itemValue As String = DirectCast(value, DataItem).DisplayText.ToLower()
        Dim startsWithMatch As Boolean = itemValue.StartsWith(Text, StringComparison.OrdinalIgnoreCase)
        Dim containsMatch As Boolean = (itemValue.IndexOf(Text.ToLower(), StringComparison.OrdinalIgnoreCase) >= 0)
        Return (startsWithMatch Or containsMatch)
    End Function

    ''' <summary>
    ''' Turning off IsTextSearchEnabled stops the ComboBox's own prefix search from selecting and
    ''' completing items while the user types over the filter text.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        AddHandler EditableTextBox.LostFocus, AddressOf EditableTextBox_LostFocus
        If ToggeButton IsNot Nothing Then
            AddHandler ToggeButton.Click, AddressOf ToggleButton_Click
        End If
        Me.IsTextSearchEnabled = False
    End Sub

    ''' <summary>
    ''' Same resolution as Tab or Return in OnKeyUp, so leaving the box by mouse also ends with
    ''' either a selected item or empty text.
    ''' </summary>
    Private Sub EditableTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If SelectedItem Is Nothing Then
            If Not String.IsNullOrWhiteSpace(Text.Trim) Then
                Application.Current.Dispatcher.Invoke(Sub()
                                                          Dim itemToBeSelected = New List(Of DataItem)(ItemsSource).FirstOrDefault(Function(p) p.DisplayText.ToLower.Contains(Text.Trim.ToLower))
                                                          If itemToBeSelected IsNot Nothing Then
                                                              SelectedItem = itemToBeSelected
                                                          Else
                                                              Text = String.Empty
                                                          End If
                                                      End Sub)
            End If
        Else
            ClearFilter()
        End If
    End Sub

    ''' <summary>
    ''' Reapplies the filter with show-all on, so opening the list by the button shows every item
    ''' whatever text is typed.
    ''' </summary>
    Private Sub ToggleButton_Click(sender As Object, e As RoutedEventArgs)
        _IsShowAll = True
        RefreshFilter()
    End Sub

    ''' <summary>
    ''' The scroll is posted at Loaded priority so the drop-down's item containers exist first. If
    ''' the selected item's container still is not generated, nothing scrolls.
    ''' </summary>
    Protected Overrides Sub OnDropDownOpened(e As EventArgs)
        MyBase.OnDropDownOpened(e)
        If SelectedItem IsNot Nothing Then
            Me.Dispatcher.BeginInvoke(
                DispatcherPriority.Loaded,
                New Action(Sub()
                               Dim index As Integer = Me.SelectedIndex
                               If index >= 0 Then
                                   Dim item As ComboBoxItem = TryCast(Me.ItemContainerGenerator.ContainerFromIndex(index), ComboBoxItem)
                                   If item IsNot Nothing Then
                                       item.BringIntoView()
                                   End If
                               End If
                           End Sub))
        End If
    End Sub

End Class
