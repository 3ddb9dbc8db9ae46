' A message dialog that the constructor fills with up to two message lines, a title, a header and
' a warning icon, and sets to an OK or a Yes/No button layout. Each button handler sets
' DialogResult and IsDialogClose before closing, so a caller that opened it with ShowDialog can
' tell which choice ended it. A single click on the window bar drags the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms

Public Class MessageBoxUI

    Public Property Message As String
    Public Property MessageType As MessageBoxButtons = MessageBoxButtons.OK
    Public Property MessageIcon As MessageBoxIcon = MessageBoxIcon.None
    Public Property ButtonClicked As Boolean
    Public Property IsDialogClose As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(message1 As String, strTitle As String, Optional layoutType As Constants.MessageLayoutType = Constants.MessageLayoutType.OKLayout, Optional message2 As String = Nothing, Optional warning As Boolean = True, Optional headerMessage As String = Nothing)
        InitializeComponent()
        ' The text is shown as given. "&#10;" is not turned into a line break here.
        txtMessageContentOne.Text = message1
        ' An empty or missing second message leaves the second text block as the XAML defines it.
        If Not String.IsNullOrEmpty(message2) Then
            TxtMessageContentTwo.Text = message2
        End If
        ' IIf evaluates both arguments and returns Object; an empty or missing title falls back to
        ' the resource title.
        Me.Title = IIf(String.IsNullOrEmpty(strTitle), My.Resources.TitleMessageBoxUI, strTitle)
        ' Any other layout value leaves every button's visibility as the XAML sets it.
        Select Case layoutType
            Case Constants.MessageLayoutType.OKLayout
                ' With Yes and No collapsed, OK spans three grid columns so it fills the button
                ' row alone.
                Grid.SetColumnSpan(BtnOK, 3)
                BtnOK.Visibility = Visibility.Visible
                BtnYes.Visibility = Visibility.Collapsed
                BtnNo.Visibility = Visibility.Collapsed
            Case Constants.MessageLayoutType.YesNoLayout
                BtnYes.Visibility = Visibility.Visible
                BtnNo.Visibility = Visibility.Visible
                BtnOK.Visibility = Visibility.Collapsed
        End Select
        HeaderText.Text = IIf(String.IsNullOrEmpty(headerMessage), My.Resources.TitleMessageBoxUI, headerMessage)
        ' The warning parameter defaults to True, so the icon shows unless a caller passes False.
        InvalidIcon.Visibility = IIf(warning, Visibility.Visible, Visibility.Collapsed)

    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' In WPF, setting DialogResult works only when the window was opened with ShowDialog.
        DialogResult = True
        IsDialogClose = True
        Close()
    End Sub

    Private Sub BtnYes_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        IsDialogClose = True
        Close()
    End Sub

    Private Sub BtnNo_Click(sender As Object, e As RoutedEventArgs)
        ' No and the close button both give False, so a caller cannot tell them apart.
        DialogResult = False
        IsDialogClose = True
        Close()
    End Sub

    Private Sub CloseWindowButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        IsDialogClose = True
        Close()
    End Sub

    Private Sub WindowBar_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ClickCount = 1 Then
            DragMove()
        End If
    End Sub

End Class
