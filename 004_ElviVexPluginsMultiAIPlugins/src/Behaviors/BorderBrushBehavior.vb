Namespace Behaviors
    ''' <summary>
    ''' Attached Enable: while True, the control's border is drawn in its foreground brush.
    ''' </summary>
    Public Class BorderBrushBehavior
        Public Shared ReadOnly EnableProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Enable", GetType(Boolean), GetType(BorderBrushBehavior), New PropertyMetadata(False, AddressOf OnEnableChanged))

        Public Shared Function GetEnable(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(EnableProperty))
        End Function

        Public Shared Sub SetEnable(element As DependencyObject, value As Boolean)
            element.SetValue(EnableProperty, value)
        End Sub

        Private Shared Sub OnEnableChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim target = TryCast(d, Control)
            If target Is Nothing Then
                Return
            End If
            If CBool(e.NewValue) Then
                target.SetBinding(Control.BorderBrushProperty, New Binding("Foreground") With {.RelativeSource = RelativeSource.Self})
            Else
                BindingOperations.ClearBinding(target, Control.BorderBrushProperty)
            End If
        End Sub
    End Class
End Namespace
