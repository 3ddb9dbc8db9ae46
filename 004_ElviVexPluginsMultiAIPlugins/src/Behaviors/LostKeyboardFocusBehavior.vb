Namespace Behaviors
    ''' <summary>
    ''' Attached Enable: while True, a TextBox writes its Text binding back to the source when it
    ''' loses the keyboard focus.
    ''' </summary>
    Public Class LostKeyboardFocusBehavior
        Public Shared ReadOnly EnableProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Enable", GetType(Boolean), GetType(LostKeyboardFocusBehavior), New PropertyMetadata(False, AddressOf OnEnableChanged))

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
                AddHandler box.LostKeyboardFocus, AddressOf OnLostKeyboardFocus
            Else
                RemoveHandler box.LostKeyboardFocus, AddressOf OnLostKeyboardFocus
            End If
        End Sub

        Private Shared Sub OnLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            DirectCast(sender, TextBox).GetBindingExpression(TextBox.TextProperty)?.UpdateSource()
        End Sub
    End Class
End Namespace
