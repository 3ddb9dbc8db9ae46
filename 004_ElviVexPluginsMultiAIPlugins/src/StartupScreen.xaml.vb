' Shows a startup message, with each literal "&#10;" turned into a line break, and a link that
' opens the given URL through LaunchWebBrowser; when no URL is given, the link text is blanked
' instead.
Imports System.Windows
Imports System.Windows.Navigation
Imports ElviVex.Plugins.MultiAIPlugins.Utilities

Partial Public Class StartupScreen
    Inherits System.Windows.Controls.UserControl

    Public Sub New(ByVal messsage As String, ByVal nxrUrl As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If messsage.Contains("&#10;") Then
            messsage = messsage.Replace("&#10;", Environment.NewLine)
        End If
        If Not String.IsNullOrEmpty(nxrUrl) Then
            txtDownloadText.Text = messsage
            ' New Uri throws UriFormatException when nxrUrl is not a valid absolute address.
            linkWebAccess.NavigateUri = New Uri(nxrUrl)
        Else
            txtDownloadText.Text = messsage
            txtWebAccess.Text = String.Empty
        End If
    End Sub

    Private Sub LinkWebAccess_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        If Not String.IsNullOrEmpty(e.Uri.AbsoluteUri) Then
            LaunchWebBrowser(e.Uri.AbsoluteUri, True)
        End If
    End Sub
End Class
