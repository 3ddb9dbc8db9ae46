' An error dialog built much like MessageBoxUI that turns a literal "&#10;" in the first message
' into a line break. Its header always shows the resource title. It sets no close flag, so
' DialogResult alone carries the outcome: True for OK or Yes, False for No or the close button.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms

Public Class MessageSystemError

    Public Property Message As String
    Public Property MessageType As MessageBoxButtons = MessageBoxButtons.OK
    Public Property MessageIcon As MessageBoxIcon = MessageBoxIcon.None
    Public Property ButtonClicked As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(message1 As String, title As String, Optional layoutType As Constants.MessageLayoutType = Constants.MessageLayoutType.OKLayout, Optional message2 As String = Nothing, Optional warning As Boolean = True)
        InitializeComponent()
        ' message1 must not be Nothing, because Contains is called on it below.
        Dim msg1 = message1
        ' A literal "&#10;" becomes a line break, because entities are parsed only in XAML and not
        ' when Text is set from code.
        If msg1.Contains("&#10;") Then
            ' For "Save failed.&#10;Retry?" the block shows "Save failed." and "Retry?" on
            ' separate lines. The second message is not converted.
            msg1 = message1.Replace("&#10;", Environment.NewLine)
        End If
        txtMessageContentOne.Text = msg1

        If Not String.IsNullOrEmpty(message2) Then
            TxtMessageContentTwo.Text = message2
        End If
        ' An empty or missing title falls back to the resource title.
        Me.Title = IIf(String.IsNullOrEmpty(title), My.Resources.TitleMessageBoxUI, title)
        Select Case layoutType
            Case Constants.MessageLayoutType.OKLayout
                ' OK spans the three grid columns that the collapsed Yes and No buttons would use.
                Grid.SetColumnSpan(BtnOK, 3)
                BtnOK.Visibility = Visibility.Visible
                BtnYes.Visibility = Visibility.Collapsed
                BtnNo.Visibility = Visibility.Collapsed
            Case Constants.MessageLayoutType.YesNoLayout
                BtnYes.Visibility = Visibility.Visible
                BtnNo.Visibility = Visibility.Visible
                BtnOK.Visibility = Visibility.Collapsed
        End Select
        ' Unlike MessageBoxUI, no header parameter exists, so every instance shows the same
        ' header.
        HeaderText.Text = My.Resources.TitleMessageBoxUI
        InvalidIcon.Visibility = IIf(warning, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub BtnYes_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub BtnNo_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub CloseWindowButton_Click(sender As Object, e As RoutedEventArgs)
        ' Closing from the title bar gives the same result as No.
        DialogResult = False
        Close()
    End Sub

    Private Sub WindowBar_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ClickCount = 1 Then
            DragMove()
        End If
    End Sub

End Class
