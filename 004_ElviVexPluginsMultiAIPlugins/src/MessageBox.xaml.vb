' A draggable window that shows the given InformationRegistrationViewModel through data binding
' and, when closed, lets its owner window take mouse input again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MessageBox
    Sub New(ByVal viewModel As InformationRegistrationViewModel)
        InitializeComponent()
        DataContext = viewModel
    End Sub

    Private Sub WindowClose(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SystemCommands.CloseWindow(Me)
        ' Makes the owner respond to the mouse again; Owner must be set, or this line throws.
        Owner.IsHitTestVisible = True
        Close()
    End Sub

    Private Sub WindowBar_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 1 Then
            DragMove()
        End If
    End Sub

End Class
