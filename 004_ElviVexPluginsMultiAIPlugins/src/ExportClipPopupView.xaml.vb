' A floating window that lists the video download jobs held in a shared collection on the download
' process, and docks itself against the right edge of the work area. Each row's buttons read that
' row's VideoDownloadViewModel from the sender's DataContext. They either pass its ID to the
' download process to cancel or close the task, or open the downloaded file or its folder through
' the shell. Failures while launching the shell are logged rather than thrown.
Imports System.Windows
Imports System.Windows.Controls

Public Class ExportClipPopupView
    Inherits Window
    Implements IDisposable
    Private disposedValue As Boolean ' To detect redundant calls
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Left is the work area width minus the window's designer-set Width, so the right edge of
        ' the window sits on the right edge of the work area.
        Me.Left = System.Windows.SystemParameters.WorkArea.Width - Me.Width
        Me.Top = 75
        ' Height subtracts the same 75-unit top offset, so the bottom of the window lines up with
        ' the bottom of the work area.
        Me.Height = System.Windows.SystemParameters.WorkArea.Height - 75
        ' The list binds to the shared collection itself, so rows appear and disappear as the
        ' download process changes that collection.
        Me.DownloadClip.ItemsSource = GenetecDownloadProcess.ModelDownloads
    End Sub
    Private Sub ClosedButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The button inherits the row's view model as its DataContext; a sender without that
        ' DataContext would fail the cast.
        GenetecDownloadProcess.ClosedGenetecDownloadTask(CType(CType(sender, Control).DataContext, VideoDownloadViewModel).ID)
    End Sub
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        GenetecDownloadProcess.CancelGenetecDownloadTask(CType(CType(sender, Control).DataContext, VideoDownloadViewModel).ID)
    End Sub

    Private Sub OpenDownloadButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim objVideoDownload As VideoDownloadViewModel = CType(CType(sender, Control).DataContext, VideoDownloadViewModel)
        ' The file is opened only if it exists, using the application the shell associates with
        ' it.
        If (IO.File.Exists(objVideoDownload.FileName)) Then
            Try
                Process.Start(objVideoDownload.FileName)
            Catch ex As Exception
                WriteLogException(ex.Message, Reflection.MethodBase.GetCurrentMethod().Name)
            End Try
        End If
    End Sub
    Private Sub ShowInFolderDownloadButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim objVideoDownload As VideoDownloadViewModel = CType(CType(sender, Control).DataContext, VideoDownloadViewModel)
        If IO.Directory.Exists(System.IO.Path.GetDirectoryName(objVideoDownload.FileName)) Then
            Try
                ' The /select switch makes Explorer open the folder with the file highlighted, and
                ' the quotes keep a path that contains spaces as one argument.
                Process.Start("explorer.exe", $"/select,""{objVideoDownload.FileName}""")
            Catch ex As Exception
                WriteLogException(ex.Message, Reflection.MethodBase.GetCurrentMethod().Name)
            End Try
        End If
    End Sub
    Private Sub ExportClipPopup_Closed(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Dispose(True)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Cho phép drag kéo window
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Window_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' WPF throws if DragMove is called while the left button is not pressed.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
