' Displays a tray indicator for the download total reported through GenetecDownloadProcess and
' opens one export clip popup window when clicked. The constructor subscribes to the
' TotalDownloadProcessing event and makes the view its own DataContext, so the XAML bindings read
' HasDownload and NumberOfDownload. Each of those setters raises PropertyChanged so the bindings
' refresh. The popup reference is kept until the window's Closed event clears it, and Dispose
' closes any popup still open.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Workspace
Imports VideoCenter.Common.ClientCore
Imports VideoCenter.Common.Localization

Partial Public Class DownloadTrayView
    Implements IDisposable
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Holds the single open popup; Nothing means no popup is open, which ShowPopup and Dispose
    ''' both test.
    ''' </summary>
    Private _ExportClipPopupView As ExportClipPopupView = Nothing
    Private _WorkSpace As Workspace

    Public Property Workspace As Workspace
        Get
            Return _WorkSpace
        End Get
        Private Set(value As Workspace)
            _WorkSpace = value
        End Set
    End Property

    Private _NumberOfDownload As String
    Public Property NumberOfDownload As String
        Get
            Return _NumberOfDownload
        End Get
        Set(value As String)
            _NumberOfDownload = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumberOfDownload"))
        End Set
    End Property

    Private _HasDownload As Boolean = False
    Public Property HasDownload As Boolean
        Get
            Return _HasDownload
        End Get
        Set(value As Boolean)
            _HasDownload = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasDownload"))
        End Set
    End Property


    Public Sub New()
        InitializeComponent()
        AddHandler GenetecDownloadProcess.TotalDownloadProcessing, AddressOf GenetecTotalDownloadProcessing
        ' Binding to itself lets the XAML read HasDownload and NumberOfDownload directly.
        Me.DataContext = Me
    End Sub

    Public Sub Initialize(workspace As Workspace)
    End Sub

    Private Sub GenetecTotalDownloadProcessing(total As Integer)
        ' A total of 3 gives HasDownload True and the text "3"; a total of 0 or below gives False,
        ' though the text is still set, for example "0".
        If total > 0 Then
            HasDownload = True
        Else
            HasDownload = False
        End If
        NumberOfDownload = total.ToString
    End Sub

    Public Sub ShowPopup()
        ' A second click while the window is open only activates it, so no duplicate window is
        ' created.
        If _ExportClipPopupView Is Nothing Then
            _ExportClipPopupView = New ExportClipPopupView()
            ' The handler is attached before Show, so the field is cleared whenever the user
            ' closes the window.
            AddHandler _ExportClipPopupView.Closed, AddressOf OnExportClipPopupClosed
            _ExportClipPopupView.Show()
            _ExportClipPopupView.Topmost = True
            _ExportClipPopupView.Focus()
        Else
            _ExportClipPopupView.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Event handler for when the ExportClipPopupView is closed
    ''' </summary>
    Private Sub OnExportClipPopupClosed(sender As Object, e As EventArgs)
        ' Clearing the field lets the next ShowPopup create a fresh window.
        _ExportClipPopupView = Nothing
    End Sub

    Private Sub Grid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ShowPopup()
        ' Marking the click handled stops it from also reaching parent elements.
        e.Handled = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _ExportClipPopupView IsNot Nothing Then
            ' The handler is removed before Close so that closing during disposal does not call
            ' OnExportClipPopupClosed; the field is cleared directly instead.
            RemoveHandler _ExportClipPopupView.Closed, AddressOf OnExportClipPopupClosed
            _ExportClipPopupView.Close()
            _ExportClipPopupView = Nothing
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
