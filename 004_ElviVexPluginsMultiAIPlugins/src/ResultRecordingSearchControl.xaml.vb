''' <summary>
''' Result pane of the recording search (RecordingSearchControl's RecordingResultConntrol): the
''' found thumbnails grouped by date (list) or by camera and time (timeline), sort and display mode,
''' load-more by scrolling or button, the HTML export and, on a click, the thumbnail's detail window
''' with its playback. Its DataContext is the RecordingSearchViewModel of the screen.
''' </summary>
Partial Public Class ResultRecordingSearchControl
    Implements IDisposable

    ''' <summary>The result list was scrolled to its end: the screen loads the next page.</summary>
    Public Event OnHandleSearchRecordingByScrollChanged(IsScrollFlag As Boolean)
    ''' <summary>The load-more button was pressed: the screen loads the next page.</summary>
    Public Event OnHandleSearchRecordingByLoadMoreButton(IsLoadMoreFlag As Boolean)

    Private _DetailWindow As ThumbnailDetailControl
    Private _DisposedValue As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Private ReadOnly Property ViewModel As RecordingSearchViewModel
        Get
            Return TryCast(Me.DataContext, RecordingSearchViewModel)
        End Get
    End Property

    Private Sub ResultViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        ' Only a real scroll to the end loads more; a list that fits (offset 0) does not.
        If ResultViewer.VerticalOffset = ResultViewer.ScrollableHeight AndAlso e.VerticalOffset > 0 AndAlso e.VerticalChange > 0 Then
            RaiseEvent OnHandleSearchRecordingByScrollChanged(True)
        End If
    End Sub

    Private Sub LoadMoreButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnHandleSearchRecordingByLoadMoreButton(True)
    End Sub

    Private Async Sub ExportButton_Click(sender As Object, e As RoutedEventArgs)
        If ViewModel IsNot Nothing Then
            Await ViewModel.ExportRecordingSearchResult()
        End If
    End Sub

    ''' <summary>
    ''' Opens the detail window of the clicked thumbnail, with the recorder's playback at the
    ''' thumbnail's time. Any detail already open is closed first; an empty timeline cell opens nothing.
    ''' </summary>
    Private Sub ThumbnailItem_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim thumbnail As BaseThumbnail = TryCast(DirectCast(sender, FrameworkElement).DataContext, BaseThumbnail)
            Dim model As RecordingSearchViewModel = ViewModel
            If thumbnail Is Nothing OrElse thumbnail.ThumbnailImage Is Nothing OrElse model Is Nothing OrElse model.ResultSearch Is Nothing OrElse thumbnail.CameraInfo Is Nothing Then
                Return
            End If
            CloseDetailThumbnailItem(True, True)

            model.ResultSearch.DetailThumbnailSelectedItem = thumbnail
            thumbnail.IsSelected = True
            thumbnail.IsOpened = True
            Dim recorder As New RecoderInfo With {
                .IPAddress = thumbnail.CameraInfo.NXRIPAddr,
                .Port = thumbnail.CameraInfo.NXRPort,
                .UserName = Utilities.AES256Decrypt(thumbnail.CameraInfo.NXRUsername, RequestAPI.Salt),
                .Password = Utilities.AES256Decrypt(thumbnail.CameraInfo.NXRPassword, RequestAPI.Salt),
                .ChanelID = thumbnail.CameraInfo.NXRChannel,
                .CameraID = thumbnail.CameraInfo.CameraID,
                .Capability = thumbnail.CameraInfo.Capability,
                .PlayDate = thumbnail.DateThumbnailItem,
                .CameraTitle = thumbnail.CameraInfo.CameraName
            }
            ' The player fills the detail window's left part (the right 240 pixels hold the buttons).
            Dim player As New ASM300VideoPlayer(ResultViewer, CInt(ThumbnailDetailControl.WIDTH_OF_WINDOW - 240), CInt(ThumbnailDetailControl.WIDTH_OF_WINDOW * 9 / 16), recorder)
            If Not player.IsNVRConnected() Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.RecoderDisconnectMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
            End If
            thumbnail.VideoWorkspaceItem = player

            _DetailWindow = New ThumbnailDetailControl(model, player)
            _DetailWindow.VideoPlaybackControl.Content = player
            AddHandler _DetailWindow.OnHandleCloseThumbnailDetailButton, AddressOf DetailWindowClosed
            AddHandler _DetailWindow.Closed, AddressOf DetailWindowClosed
            _DetailWindow.Owner = Window.GetWindow(Me)
            _DetailWindow.Show()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub DetailWindowClosed(selectOtherThumbnail As Boolean)
        ForgetDetailWindow()
    End Sub

    Private Sub DetailWindowClosed(sender As Object, e As EventArgs)
        ForgetDetailWindow()
    End Sub

    Private Sub ForgetDetailWindow()
        If _DetailWindow IsNot Nothing Then
            RemoveHandler _DetailWindow.OnHandleCloseThumbnailDetailButton, AddressOf DetailWindowClosed
            RemoveHandler _DetailWindow.Closed, AddressOf DetailWindowClosed
            _DetailWindow = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Closes the open thumbnail detail (window and playback). With clearSelection, a selected
    ''' thumbnail whose window is already gone is unselected too (a new search or sort).
    ''' </summary>
    Public Sub CloseDetailThumbnailItem(selectOtherThumbnail As Boolean, clearSelection As Boolean)
        Try
            If _DetailWindow IsNot Nothing Then
                Dim window As ThumbnailDetailControl = _DetailWindow
                ForgetDetailWindow()
                window.ClosePlayBackWindow()
            End If
            Dim model As RecordingSearchViewModel = ViewModel
            If clearSelection AndAlso model IsNot Nothing AndAlso model.ResultSearch IsNot Nothing AndAlso model.ResultSearch.DetailThumbnailSelectedItem IsNot Nothing Then
                model.ResultSearch.DetailThumbnailSelectedItem.IsSelected = False
                model.ResultSearch.DetailThumbnailSelectedItem.IsOpened = False
                model.ResultSearch.DetailThumbnailSelectedItem.ClosePlaybackDetailThumbnailItem()
                model.ResultSearch.DetailThumbnailSelectedItem = Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                CloseDetailThumbnailItem(False, True)
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
