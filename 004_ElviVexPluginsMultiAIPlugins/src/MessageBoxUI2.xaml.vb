' Shows a borderless modal message dialog for the plugin, with one or two message lines and either
' a single OK button or a Yes/No pair. The constructor fills the texts, picks the button layout,
' sets the warning icon's visibility and color, and puts the plugin name in the title and header.
' Yes starts disabled and is enabled only while the agree checkbox is checked. Every button sets
' DialogResult, so the window must be opened with ShowDialog, which then returns True for OK or
' Yes and False for No or close.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class MessageBoxUI2
    Public Property Message As String
    Public Property MessageType As System.Windows.Forms.MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OK
    Public Property MessageIcon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.None
    Public Property ButtonClicked As Boolean

    Public Sub New(ByVal message1 As String, ByVal strTitle As String, Optional ByVal layoutType As Constants.MessageLayoutType = Constants.MessageLayoutType.OKLayout, Optional message2 As String = Nothing, Optional warning As Boolean = True, Optional isWarning As Boolean = False)
        InitializeComponent()
        txtMessageContentOne.Text = message1
        ' The second line is replaced only when it has text; otherwise it keeps whatever the XAML
        ' set.
        If Not String.IsNullOrEmpty(message2) Then TxtMessageContentTwo.Text = message2
        Select Case layoutType
            Case Constants.MessageLayoutType.OKLayout
                ' OK spans all three columns so it is centered on the row that Yes and No share.
                Grid.SetColumnSpan(BtnOK, 3)
                BtnOK.Visibility = Visibility.Visible
                BtnYes.Visibility = Visibility.Hidden
                BtnNo.Visibility = Visibility.Hidden
            Case Constants.MessageLayoutType.YesNoLayout
                BtnYes.Visibility = Visibility.Visible
                BtnNo.Visibility = Visibility.Visible
                BtnOK.Visibility = Visibility.Hidden
        End Select
        ' Collapsed, unlike Hidden, also removes the icon's layout space.
        InvalidIcon.Visibility = IIf(warning, Visibility.Visible, Visibility.Collapsed)
        If isWarning Then
            ' Without isWarning the icon keeps the fill set in XAML.
            InvalidIcon.Fill = New BrushConverter().ConvertFrom("#fad06b")
        End If
        Me.Title = My.Resources.PluginName
        HeaderText.Text = My.Resources.PluginName
        ' This runs in both layouts; only the Agree_Checked handler turns Yes back on.
        BtnYes.IsEnabled = False
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnYes_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnNo_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub

    Private Sub CloseWindowButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub

    Private Sub WindowHeader_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' DragMove is called only on a single press, so a double-click on the header does not
        ' start a drag.
        If e.ClickCount = 1 Then
            Me.DragMove()
        End If
    End Sub

    Private Sub Agree_Checked(sender As Object, e As RoutedEventArgs)
        BtnYes.IsEnabled = True
    End Sub

    Private Sub Agree_UnChecked(sender As Object, e As RoutedEventArgs)
        BtnYes.IsEnabled = False
    End Sub
End Class
