' Code-behind for a draggable dialog where the user picks an image file, rotates it, and sees the
' window height adjusted to the state of its NewRegistrationViewModel. Handlers pass user actions
' to listeners through events. Picking a file loads it into the view model and raises
' OnSelectPhoto with the path, canvas and rectangle. The OK, Cancel and close buttons each raise
' their own event and then close the window. The height, rotate and file-pick handlers log
' exceptions through Logger and swallow them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class UploadImageWindow

    ''' <summary>
    ''' Hands listeners this window's imageCanvas and imageRecTangle along with the chosen path, so
    ''' they can act on the preview elements directly.
    ''' </summary>
    Public Event OnSelectPhoto(imageFile As String, ByVal canvas As Canvas, ByVal rectangle As Shapes.Rectangle)

    Public Event OnOkButtonClick()

    Public Event OnCancelButtonClick()

    Public Event OnchangeStayOpenDialog()

    Public Event OnHandleReOpenParentPopup()

    Private Sub Grid_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        DragMove()
    End Sub

    ''' <summary>
    ''' Raises OnHandleReOpenParentPopup rather than the cancel event, so listeners can tell the
    ''' close button apart from Cancel. Each button raises its event before Close, while the window
    ''' is still open.
    ''' </summary>
    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        RaiseEvent OnHandleReOpenParentPopup()
        Me.Close()
    End Sub

    Private Sub CancelClicked(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        RaiseEvent OnCancelButtonClick()
        Me.Close()
    End Sub

    Private Sub OKClicked(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        RaiseEvent OnOkButtonClick()
        Me.Close()
    End Sub

    Private Sub Label_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        UpdateBorderBushColor()
    End Sub

    Public Sub UpdateBorderBushColor()
        Try
            ' Later checks override earlier ones, so the last true flag wins. For example,
            ' IsShowImageList and IsGettingFaceDetect both true gives 680, not 760. Any other data
            ' context leaves 463.
            Dim heightWindow As Double = 463
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(NewRegistrationViewModel) Then
                Dim vm = DirectCast(Me.DataContext, NewRegistrationViewModel)
                If vm.IsShowImageList Then
                    heightWindow = 760
                Else
                    heightWindow = 650
                End If
                If vm.IsGettingFaceDetect Then heightWindow = 680
                If vm.IsNoSuitableWasDetected Then heightWindow = 660
                If (vm.IsVisibleNotMeetRecommendedPixelMessages) Then heightWindow = 790
            End If
            Me.Height = heightWindow
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub RotateImage_Click(sender As Object, e As Windows.RoutedEventArgs)
        Try
            ' The exact type match means a subclass of the view model is ignored. Rotation happens
            ' only when a preview image exists.
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(NewRegistrationViewModel) Then
                Dim vm = TryCast(Me.DataContext, NewRegistrationViewModel)
                If vm IsNot Nothing Then
                    If vm.PreviewImage IsNot Nothing Then
                        vm.RotateImage()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub Image_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' If DataContext is another type, DirectCast throws here and the exception is logged,
            ' so no event is raised and no file dialog opens.
            Dim obj As NewRegistrationViewModel = DirectCast(Me.DataContext, NewRegistrationViewModel)
            RaiseEvent OnchangeStayOpenDialog()
            Using openFileDlg As New System.Windows.Forms.OpenFileDialog
                openFileDlg.InitialDirectory = "C:\"
                openFileDlg.Filter = "Image Files (*.bmp;*.jpg;*.jpeg,*.png)|*.BMP;*.JPG;*.JPEG;*.PNG"
                If openFileDlg.ShowDialog(System.Windows.Application.Current.MainWindow.Owner) = System.Windows.Forms.DialogResult.OK Then
                    ' The image is loaded unrotated, and the flags and eye mask are reset before
                    ' OnSelectPhoto, so listeners see the new image's state.
                    obj.PreviewImage = obj.LoadImageFile(openFileDlg.FileName, Rotation.Rotate0)
                    obj.IsLoadingDefaultImage = False
                    obj.IsCheckArea = False
                    obj.ImageGrid = Me.gridImagePreview
                    obj.ResetEyeMask()
                    RaiseEvent OnSelectPhoto(openFileDlg.FileName, imageCanvas, imageRecTangle)
                End If
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
