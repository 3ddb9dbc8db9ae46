' Code-behind for a window that closes itself, can be dragged by its header, and opens one product
' web page from two different buttons.
Imports System.Windows
Imports System.Windows.Input
Public Class UpdateSoftware
    Inherits Window
    Private Sub CloseWindowButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub BtnOpenLink_Click(sender As Object, e As RoutedEventArgs)
        System.Diagnostics.Process.Start("https://products.example/global/en/surveillance/products/multi-ai-system-for-asm300")

    End Sub

    Private Sub WindowHeader_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        ' Only a single click starts a drag, so the second click of a double-click does not call
        ' DragMove again.
        If e.ClickCount = 1 Then
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Opens the same page as BtnOpenLink_Click.
    ''' </summary>
    Private Sub BtnGotoUpdate_Click(sender As Object, e As RoutedEventArgs)
        System.Diagnostics.Process.Start("https://products.example/global/en/surveillance/products/multi-ai-system-for-asm300")

    End Sub
End Class
