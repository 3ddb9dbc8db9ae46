' Code-behind for a photo upload panel. It lets the user pick an image file, rotate it, and
' confirm or cancel, reporting each action to its host through events. The chosen image and any
' rotation are passed to a NewRegistrationViewModel taken from DataContext. The panel's height is
' recalculated from that view model's flags whenever a bound label changes visibility. Typed
' threshold text is filtered so that only digits forming a value up to 100 get through.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class UploadPictureControl
    Public Event OnSelectPhoto()
    Public Event OnOkButtonClick()
    Public Event OnCancelButtonClick()
    Public Event OnchangeStayOpenDialog()

    Private _DisplatOnlyPhoto As Boolean
    ''' <summary>
    ''' True (SearchPeopleControl) shows the photo only, without the threshold and the OK/Cancel buttons.
    ''' </summary>
    Public Property DisplatOnlyPhoto As Boolean
        Get
            Return _DisplatOnlyPhoto
        End Get
        Set(value As Boolean)
            _DisplatOnlyPhoto = value
            SliderThreshold.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
            GridActionControl.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    Public Sub UpdateBorderBushColor()
        Try


            ' The height stays at 463 when DataContext is missing or is not a
            ' NewRegistrationViewModel.
            Dim h As Double = 463
            If Me.DataContext IsNot Nothing Then
                If (Me.DataContext.GetType = GetType(NewRegistrationViewModel)) Then
                    Dim viewModel As NewRegistrationViewModel
                    viewModel = Me.DataContext
                    If viewModel.IsShowImageList Then
                        h = 760
                    Else
                        h = 650
                    End If

                    ' Each later flag overrides the height set before it, so the last true flag
                    ' wins. For example, a shown image list plus no suitable face gives 660, not
                    ' 760.
                    If viewModel.IsGettingFaceDetect Then
                        h = 680
                    End If

                    If viewModel.IsNoSuitableWasDetected Then
                        h = 660
                    End If

                    If viewModel.IsVisibleNotMeetRecommendedPixelMessages Then
                        h = 790
                    End If
                End If
            End If

            Me.Height = h
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub Image_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim viewModel As NewRegistrationViewModel
            viewModel = Me.DataContext

            ' This is raised before the file dialog opens. OnSelectPhoto fires only after the user
            ' confirms a file, and before the image is loaded into the view model.
            RaiseEvent OnchangeStayOpenDialog()
            Using dialog As New System.Windows.Forms.OpenFileDialog
                dialog.InitialDirectory = "C:\"
                dialog.Filter = "Image Files (*.bmp;*.jpg;*.jpeg,*.png)|*.BMP;*.JPG;*.JPEG;*.PNG"
                If dialog.ShowDialog(Global.System.Windows.Application.Current.MainWindow.Owner) = Global.System.Windows.Forms.DialogResult.OK Then
                    RaiseEvent OnSelectPhoto()
                    ' The file is loaded unrotated; later turns go through RotateImage_Click.
                    viewModel.PreviewImage = viewModel.LoadImageFile(dialog.FileName, Global.System.Windows.Media.Imaging.Rotation.Rotate0)
                    viewModel.IsLoadingDefaultImage = False
                End If
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub


    Private Sub RotateImage_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing Then
                If (Me.DataContext.GetType = GetType(NewRegistrationViewModel)) Then
                    Dim viewModel As NewRegistrationViewModel
                    viewModel = Me.DataContext

                    ' Rotation is skipped without notice when no image has been loaded yet.
                    If viewModel IsNot Nothing AndAlso viewModel.PreviewImage IsNot Nothing Then
                        viewModel.RotateImage()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub Label_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Label visibility follows the view model flags, so the height is recomputed whenever it
        ' changes.
        UpdateBorderBushColor()
    End Sub

    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim inputBox As System.Windows.Controls.TextBox = sender
        Dim result As Boolean = False
        If Not String.IsNullOrWhiteSpace(e.Text) AndAlso Not String.IsNullOrWhiteSpace(inputBox.Text) Then
            Dim newValue As Integer
            ' The typed text is checked as if appended to the current text. For example, "10" plus
            ' "5" gives 105, which is over 100, so it is blocked. If parsing fails, newValue stays
            ' 0 and the input passes this range check.
            Integer.TryParse(inputBox.Text + e.Text, newValue)

            result = IIf(newValue <= 100, False, True)
        End If
        ' Any non-digit character is blocked whatever the range result. When the box is empty,
        ' only this digit check applies.
        e.Handled = System.Text.RegularExpressions.Regex.IsMatch(e.Text, "[^0-9]+") Or result
    End Sub

    Private Sub CancelClicked(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnCancelButtonClick()
    End Sub

    Private Sub OKClicked(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnOkButtonClick()
    End Sub
End Class
