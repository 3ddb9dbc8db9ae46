Namespace Behaviors
    ''' <summary>
    ''' Attached Enable: while True, a TextBox selects all its text when it gets the keyboard focus,
    ''' also when the focus comes from a mouse click.
    ''' </summary>
    Public Class SelectAllTextBehavior
        Public Shared ReadOnly EnableProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Enable", GetType(Boolean), GetType(SelectAllTextBehavior), New PropertyMetadata(False, AddressOf OnEnableChanged))

        Public Shared Function GetEnable(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(EnableProperty))
        End Function

        Public Shared Sub SetEnable(element As DependencyObject, value As Boolean)
            element.SetValue(EnableProperty, value)
        End Sub

        Private Shared Sub OnEnableChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = TryCast(d, TextBox)
            If box Is Nothing Then
                Return
            End If
            If CBool(e.NewValue) Then
                AddHandler box.GotKeyboardFocus, AddressOf OnGotKeyboardFocus
                AddHandler box.PreviewMouseLeftButtonDown, AddressOf OnPreviewMouseLeftButtonDown
            Else
                RemoveHandler box.GotKeyboardFocus, AddressOf OnGotKeyboardFocus
                RemoveHandler box.PreviewMouseLeftButtonDown, AddressOf OnPreviewMouseLeftButtonDown
            End If
        End Sub

        Private Shared Sub OnGotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            DirectCast(sender, TextBox).SelectAll()
        End Sub

        ' A click on an unfocused box would place the caret after the focus selected all; taking
        ' the focus here and swallowing the click keeps the selection.
        Private Shared Sub OnPreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            Dim box = DirectCast(sender, TextBox)
            If Not box.IsKeyboardFocusWithin Then
                box.Focus()
                e.Handled = True
            End If
        End Sub
    End Class
End Namespace
