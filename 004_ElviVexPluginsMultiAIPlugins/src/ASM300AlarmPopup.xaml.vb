''' <summary>
''' The plug-in's own alarm pop-up (LiveEventResultViewModel.CreateAlarmPopup): shows the latest
''' alarm of the shared ASM300AlarmPopupViewModel and how many came while it was open.
''' </summary>
Partial Public Class ASM300AlarmPopup
    Public Sub New(viewModel As ASM300AlarmPopupViewModel)
        InitializeComponent()
        DataContext = viewModel
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
