''' <summary>
''' Window that shows what a suitable face picture looks like (opened from the face search's and
''' the registration's "example" button). SuitablExampleViewModel keeps which of maximize and
''' restore is offered.
''' </summary>
Partial Public Class SuitablExampleControl
    Private ReadOnly _ViewModel As New SuitablExampleViewModel()

    Public Sub New()
        InitializeComponent()
        Me.DataContext = _ViewModel
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me.DragMove()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub Maximize_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Maximized
        _ViewModel.IsVisbleMaximize = False
        _ViewModel.IsVisbleRestore = True
    End Sub

    Private Sub Restore_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Normal
        _ViewModel.IsVisbleMaximize = True
        _ViewModel.IsVisbleRestore = False
    End Sub
End Class
