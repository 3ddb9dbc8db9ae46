' Notice window whose hyperlink opens the link's absolute URI in a new process and marks the
' navigation handled; both the close button and OK simply close it.
Imports System.Windows

Public Class NoticeUpdateVersionControl
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    Private Sub CloseWindowButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Me.Close()
    End Sub
End Class
