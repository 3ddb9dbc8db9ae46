Namespace Behaviors
    ''' <summary>
    ''' Attached For: when the bound value turns True, the element takes the keyboard focus.
    ''' </summary>
    Public Class FocusSetBehavior
        Public Shared ReadOnly ForProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "For", GetType(Boolean), GetType(FocusSetBehavior), New PropertyMetadata(False, AddressOf OnForChanged))

        Public Shared Function GetFor(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(ForProperty))
        End Function

        Public Shared Sub SetFor(element As DependencyObject, value As Boolean)
            element.SetValue(ForProperty, value)
        End Sub

        Private Shared Sub OnForChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim element = TryCast(d, UIElement)
            If element IsNot Nothing AndAlso CBool(e.NewValue) Then
                element.Focus()
            End If
        End Sub
    End Class
End Namespace
