' Provides a WPF editor for one license plate entry, bound to a LicensePlateListViewModel that
' holds the selected item, lookup lists and image state. The owner photo arrives through a file
' dialog or drag-and-drop, and LoadImageFile turns it into a preview sized to the canvas plus a
' Base64 copy. A TransformGroup of scale then translate on ImageViewbox lets the user pan by
' dragging with the left button and zoom with the slider. The Loaded handler runs once to copy the
' item's stored text and image into the view model's selections. Save, cancel and close either
' raise CloseRequested (non-popup mode) or close the parent window, and unsaved edits block
' closing with a message box.
Option Explicit On
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading


''' <summary>
''' Interaction logic for UserControl.xaml
''' </summary>
Partial Public Class LicensePlateEditControl
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Leaves _ViewModel unset and attaches no Loaded handler, so the handlers that test _ViewModel
    ''' for Nothing return early.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Point in ImageViewbox's own coordinates that the slider zoom keeps fixed on screen;
    ''' Slider_ValueChanged resets it to (190, 144) on every change.
    ''' </summary>
    Dim _RelativePoint As Point
    ''' <summary>
    ''' Mouse position relative to this control when the left button went down; MouseMove measures
    ''' the drag from it.
    ''' </summary>
    Dim _StartPoint As Point
    ''' <summary>
    ''' Translate offset at the moment the drag started, so panning is computed from the start
    ''' rather than by summing small deltas.
    ''' </summary>
    Dim _Origin As Point
    Dim _ViewModel As LicensePlateListViewModel
    ''' <summary>
    ''' Set by LoadImageFile to the rotation the image was decoded with.
    ''' </summary>
    Dim _CurrenRotation As Rotation

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose(Boolean) call and never cleared.
    ''' </summary>
    Private _DisposedValue As Boolean 'To detect redundant calls to IDisposable

    ''' <summary>
    ''' Starts the zoom pair at ZoomValue 7 and ZoomImage 0.5, which agree through the slider
    ''' formula (7 - 2) / 10 = 0.5; btnClearPhoto_Click restores the same pair.
    ''' </summary>
    Public Sub New(ByVal viewModel As LicensePlateListViewModel, Optional isNewRegistration As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _ViewModel = viewModel
        viewModel.IsNewRegistration = isNewRegistration
        Me._ViewModel.ZoomValue = 7
        Me._ViewModel.ZoomImage = 0.5
        Me._ViewModel.GetGroupData()

        Me.DataContext = _ViewModel
        ' Scale is added before translate, so the translate offset is in parent units after
        ' scaling, and origin (0, 0) scales about the top-left corner; the zoom compensation in
        ' Slider_ValueChanged relies on both.
        Dim transformGroup As New TransformGroup()
        transformGroup.Children.Add(New ScaleTransform())
        transformGroup.Children.Add(New TranslateTransform())
        ImageViewbox.RenderTransform = transformGroup
        ImageViewbox.RenderTransformOrigin = New Point(0, 0)
        ImageViewbox.Width = 440
        ' Attached only in this constructor; Control_Loaded removes itself after its first run.
        AddHandler Me.Loaded, AddressOf Control_Loaded
    End Sub

#Region "Events"
    ''' <summary>
    ''' Handles the MouseLeftButtonDown event of the imageViewbox control.
    ''' </summary>
    Private Sub ImageViewbox_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If _ViewModel Is Nothing Then
            Exit Sub
        End If

        ' Capturing the mouse lets MouseMove and MouseLeftButtonUp reach the viewbox even when the
        ' cursor leaves it during the drag.
        Dim translateTransform = GetTranslateTransform(ImageViewbox)
        _StartPoint = e.GetPosition(Me)
        _Origin = New Point(translateTransform.X, translateTransform.Y)
        Me.Cursor = Cursors.ScrollAll
        ImageViewbox.CaptureMouse()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Handles the MouseMove event of the imageViewbox control.
    ''' </summary>
    Private Sub ImageViewbox_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Panning happens only between left-button down and up, because the capture is what marks
        ' the drag as active.
        If _ViewModel Is Nothing OrElse _ViewModel.PreviewImage Is Nothing OrElse Not ImageViewbox.IsMouseCaptured Then
            Exit Sub
        End If
        Dim translateTransform = GetTranslateTransform(ImageViewbox)
        ' Example: start (100, 100), cursor now (130, 90) gives v = (-30, 10), so X becomes origin
        ' + 30 and Y becomes origin - 10, and the image follows the cursor.
        Dim v As Vector = _StartPoint - e.GetPosition(Me)
        translateTransform.X = _Origin.X - v.X
        translateTransform.Y = _Origin.Y - v.Y
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Handles the PreviewMouseRightButtonDown event of the imageViewbox control.
    ''' </summary>
    Private Sub ImageViewbox_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Right-click resets the pan offset only; the current scale stays.
        SetDefaultOriginalImage()
    End Sub

    ''' <summary>
    ''' Handles the MouseLeftButtonUp event of the imageViewbox control.
    ''' </summary>
    Private Sub ImageViewbox_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Releasing capture ends the pan, since MouseMove exits once IsMouseCaptured is false.
        ImageViewbox.ReleaseMouseCapture()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Accepts only one dropped file with a .bmp, .jpg, .jpeg or .png extension, the same set that
    ''' File_DragDrop and the dialog filter accept.
    ''' </summary>
    Private Sub File_PreviewDragOver(sender As Object, e As DragEventArgs)
        Try
            If _ViewModel Is Nothing OrElse Not _ViewModel.IsVisibleOwner Then
                Exit Sub
            End If
            ' Bounds are the pointer position relative to PanelImage, tested against the explicit
            ' Width and Height of imageCanvas.
            If e.GetPosition(PanelImage).X > imageCanvas.Width OrElse e.GetPosition(PanelImage).Y > imageCanvas.Height OrElse e.GetPosition(PanelImage).X < 0 OrElse e.GetPosition(PanelImage).Y < 0 Then
                e.Handled = True
            End If

            Dim files = TryCast(e.Data, DataObject).GetFileDropList()
            ' An empty file list matches neither branch and leaves the event as it is.
            If files IsNot Nothing AndAlso files.Count = 1 Then
                Dim filename As String = files(0)
                ' ToLower makes the extension test case-insensitive, so "PHOTO.JPG" passes.
                If filename.ToLower().EndsWith(".bmp") OrElse
                    filename.ToLower().EndsWith(".jpg") OrElse
                    filename.ToLower().EndsWith(".jpeg") OrElse
                    filename.ToLower().EndsWith(".png") Then
                    e.Handled = False
                Else
                    e.Effects = DragDropEffects.None
                    e.Handled = True
                End If
            ElseIf files.Count > 1 Then
                e.Effects = DragDropEffects.None
                e.Handled = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub File_DragDrop(sender As Object, e As DragEventArgs)
        Try
            If _ViewModel Is Nothing OrElse Not _ViewModel.IsVisibleOwner Then
                Exit Sub
            End If
            ' A drop outside the canvas area is refused before any file is read.
            If e.GetPosition(PanelImage).X > imageCanvas.Width OrElse e.GetPosition(PanelImage).Y > imageCanvas.Height OrElse e.GetPosition(PanelImage).X < 0 OrElse e.GetPosition(PanelImage).Y < 0 Then
                e.Effects = DragDropEffects.None
                e.Handled = True
                Exit Sub
            End If

            Dim files = TryCast(e.Data, DataObject).GetFileDropList()
            If files IsNot Nothing AndAlso files.Count = 1 Then
                Dim filename As String = files(0)
                If filename.ToLower().EndsWith(".bmp") OrElse
                    filename.ToLower().EndsWith(".jpg") OrElse
                    filename.ToLower().EndsWith(".jpeg") OrElse
                    filename.ToLower().EndsWith(".png") Then
                    _ViewModel.IsLoadingPhoto = False
                    ' Base64Image is a property passed ByRef, so Visual Basic copies the value
                    ' LoadImageFile writes back into the property after the call returns.
                    _ViewModel.PreviewImage = LoadImageFile(filename, Rotation.Rotate0, imageCanvas, _ViewModel.Base64Image)
                    ' Shows the picture and hides the upload prompt; the selection rectangle is
                    ' shrunk to nothing at the canvas origin.
                    SelectedImage.Visibility = Windows.Visibility.Visible
                    spUploadFile.Visibility = Windows.Visibility.Collapsed
                    imageRecTangle.Width = 0
                    imageRecTangle.Height = 0
                    Canvas.SetLeft(imageRecTangle, 0)
                    Canvas.SetTop(imageRecTangle, 0)
                Else
                    e.Effects = DragDropEffects.None
                    e.Handled = True
                    Exit Sub
                End If
            ElseIf files.Count > 1 Then
                e.Effects = DragDropEffects.None
                e.Handled = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub UploadFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim fileChosen As New System.Windows.Forms.OpenFileDialog()
            fileChosen.RestoreDirectory = True
            fileChosen.Filter = "Image Files (*.bmp;*.jpg;*.jpeg,*.png)|*.BMP;*.JPG;*.JPEG;*.PNG"
            ' The dialog is modal, and the image loads only when the user confirms with OK.
            If fileChosen.ShowDialog(CType(Windows.Application.Current.MainWindow.Owner, System.Windows.Forms.IWin32Window)) = System.Windows.Forms.DialogResult.OK Then
                _ViewModel.IsLoadingPhoto = True
                If (_ViewModel IsNot Nothing) Then
                    _ViewModel.IsLoadingPhoto = False
                    _ViewModel.PreviewImage = LoadImageFile(fileChosen.FileName, Rotation.Rotate0, imageCanvas, _ViewModel.Base64Image)
                    SelectedImage.Visibility = Windows.Visibility.Visible
                    spUploadFile.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the file with the rotation applied during decoding, then freezes it. The Base64
    ''' output is a full-size JPEG encoding, while the returned preview is resized to the canvas
    ''' Width and Height, so the stored image and the shown image differ in size. It depends on the
    ''' canvas having explicit Width and Height values.
    ''' </summary>
    Public Function LoadImageFile(ByVal path As String, ByVal rotation As Rotation, imageCanvas As Canvas, ByRef base64ImageString As String) As BitmapSource
        Dim bitmapImg As New BitmapImage()
        bitmapImg.BeginInit()
        bitmapImg.UriSource = New Uri(path)
        bitmapImg.Rotation = rotation
        bitmapImg.EndInit()
        bitmapImg.Freeze()
        _CurrenRotation = rotation
        base64ImageString = BaseViewModel.ToBase64String(BaseViewModel.BitmapToImageSource(BaseViewModel.BitmapFromSource(bitmapImg)), ImageFormat.Jpeg)
        Return BaseViewModel.BitmapToImageSource(DirectCast(BaseViewModel.ResizeImage(BaseViewModel.BitmapFromSource(bitmapImg), New System.Drawing.Size(CInt(imageCanvas.Width), CInt(imageCanvas.Height))), System.Drawing.Bitmap))
    End Function

    ''' <summary>
    ''' Handles the ValueChanged event of the slider control.
    ''' </summary>
    Private Sub Slider_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        Try
            If _ViewModel Is Nothing Then
                Exit Sub
            End If
            ' While the view model's IsSliderValueChanged flag is set, slider changes leave the
            ' transform untouched.
            If _ViewModel.IsSliderValueChanged Then
                Exit Sub
            End If
            ' Maps the slider to the stored zoom value: slider 7 gives 0.5, slider 3 gives 0.1,
            ' slider 2 gives 0.
            Dim newValue As Double = CDbl((SliderImage.Value - 2) / 10)
            Dim zoom As Integer = 0
            Dim scaleTransform = GetScaleTransform(ImageViewbox) 'Lay scaleTransfrom tu imageViewbox
            Dim translateTransform = GetTranslateTransform(ImageViewbox) 'Lay translateTransfrom tu imageViewbox

            Dim widthPicture As Double = SelectedImage.ActualWidth
            Dim heightPicture As Double = SelectedImage.ActualHeight
            ' Zooming waits until the image has a laid-out size.
            If widthPicture = 0 OrElse heightPicture = 0 Then
                Exit Sub
            End If
            Dim zoomCoeff As Double = 0.2
            If _ViewModel.ZoomImage > 0 Then
                ' Each slider step is worth 0.2 of scale. Example: moving from 0.5 to 0.7 gives
                ' zoom = 2 and zoomCoeff = 0.4; moving back gives zoom = -2 and zoomCoeff = -0.4.
                zoom = CInt((newValue - _ViewModel.ZoomImage) * 10)
                'Update zoomCoeff
                zoomCoeff = IIf(zoom > 0, Math.Abs(CDbl(zoom)) * 0.2, -Math.Abs(CDbl(zoom)) * 0.2)
            Else
                ' With a stored zoom of 0 or below, the step is a fixed ±0.2: +0.2 for 0.1 or
                ' anything above 0.5, otherwise -0.2.
                If _ViewModel.ZoomImage = 0 AndAlso newValue = 0.1 Then
                    zoomCoeff = 0.2
                Else
                    zoomCoeff = IIf(newValue > 0.5, 0.2, -0.2)
                End If
            End If

            'Cache relative positon of mouse cursor to imageViewbox control before zooming.
            'Use a fixed point of the imageViewbox instead of mouse cursor to zoom in/out the image
            _RelativePoint = New Point(190, 144)
            ' Position of the fixed point in parent coordinates under the current scale and
            ' translate, which the offset is solved against after rescaling.
            Dim absoluteX As Double = _RelativePoint.X * scaleTransform.ScaleX + translateTransform.X
            Dim absoluteY As Double = _RelativePoint.Y * scaleTransform.ScaleY + translateTransform.Y

            ' At the minimum scale of 0.125, a zoom-in step jumps straight to 0.2 instead of
            ' adding the coefficient.
            If scaleTransform.ScaleX = 0.125 AndAlso zoomCoeff > 0 Then
                scaleTransform.ScaleX = 0.2
                scaleTransform.ScaleY = 0.2
            Else
                scaleTransform.ScaleX += zoomCoeff
                scaleTransform.ScaleY += zoomCoeff
            End If

            'Limit minimum and maximum scale.
            scaleTransform.ScaleX = IIf(scaleTransform.ScaleX < 0.125, 0.125, Math.Round(scaleTransform.ScaleX, 3, MidpointRounding.AwayFromZero))
            scaleTransform.ScaleY = IIf(scaleTransform.ScaleY < 0.125, 0.125, Math.Round(scaleTransform.ScaleY, 3, MidpointRounding.AwayFromZero))

            ' Upper clamp of 8.0. Rounding to three decimals stops floating-point drift from
            ' building up across repeated ±0.2 steps.
            scaleTransform.ScaleX = IIf(scaleTransform.ScaleX > 8.0, 8.0, Math.Round(scaleTransform.ScaleX, 3, MidpointRounding.AwayFromZero))
            scaleTransform.ScaleY = IIf(scaleTransform.ScaleY > 8.0, 8.0, Math.Round(scaleTransform.ScaleY, 3, MidpointRounding.AwayFromZero))

            'Adjust the offset to make the point at which we zoom into remains static on screen.
            translateTransform.X = absoluteX - _RelativePoint.X * scaleTransform.ScaleX
            translateTransform.Y = absoluteY - _RelativePoint.Y * scaleTransform.ScaleY
            ' Stored so the next change is measured as a difference from this value.
            _ViewModel.ZoomImage = newValue
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' Reads the view model from DataContext, which the view-model constructor set to the
            ' same object as _ViewModel.
            Dim viewModel = DirectCast(Me.DataContext, LicensePlateListViewModel)
            viewModel.CancelDataChanged()
            ' In non-popup mode the host is told to close through CloseRequested; otherwise the
            ' window containing the control is closed directly.
            If viewModel.IsNotPopup Then
                RaiseEvent CloseRequested(Me, EventArgs.Empty)
            Else
                Dim parentWindow = Window.GetWindow(Me)
                If parentWindow IsNot Nothing Then
                    parentWindow.Close()
                End If
            End If
            _ViewModel.IsLicensePlateListScreen = True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _ViewModel Is Nothing Then
            Exit Sub
        End If
        ' The control stays open when SaveDataChanged returns False.
        If _ViewModel.SaveDataChanged Then
            ClearDataAndClose()
        End If
    End Sub

    Private Sub ClearDataAndClose()
        Try
            _ViewModel.IsLicensePlateListScreen = True
            ' Replaces the selected item with a deep copy of LicensePlateItemOld and then clears
            ' the old reference.
            _ViewModel.LicensePlateItemSelected = DirectCast(Utilities.DeepCopy(_ViewModel.LicensePlateItemOld), LicensePlateItem)
            _ViewModel.LicensePlateItemOld = Nothing
            Dim viewModel = DirectCast(Me.DataContext, LicensePlateListViewModel)
            If viewModel.IsNotPopup Then
                RaiseEvent CloseRequested(Me, EventArgs.Empty)
            Else
                Dim parentWindow = Window.GetWindow(Me)
                If parentWindow IsNot Nothing Then
                    parentWindow.Close()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Raised instead of closing a window whenever the view model reports IsNotPopup, so the host
    ''' must remove the control itself.
    ''' </summary>
    Public Event CloseRequested As EventHandler

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Only acts in non-popup mode.
        If _ViewModel Is Nothing OrElse Not _ViewModel.IsNotPopup Then
            Exit Sub
        End If
        ' When the item has edits, the control stays open and only shows the unsaved-changes
        ' message.
        If _ViewModel.LicensePlateItemSelected.IsEdited Then 'If something in form changed
            Dim popup = New MessageBoxUI(My.Resources.LicensePlateUnsavedChanges, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)

            ' The message box is owned by the first open LicensePlateEditWindow or MessageBoxUI,
            ' falling back to the main window.
            Dim ownerWindow = Application.Current.Windows.OfType(Of Window)().Where(Function(w) TypeOf w Is LicensePlateEditWindow Or TypeOf w Is MessageBoxUI).FirstOrDefault
            If ownerWindow IsNot Nothing Then
                popup.Owner = ownerWindow
            Else
                popup.Owner = Application.Current.MainWindow
            End If

            popup.ShowInTaskbar = False
            popup.Topmost = True
            popup.WindowStartupLocation = WindowStartupLocation.CenterOwner
            popup.ShowDialog()
        Else
            RaiseEvent CloseRequested(Me, EventArgs.Empty)
            _ViewModel.IsLicensePlateListScreen = True
        End If
    End Sub

    Private Sub btnClearPhoto_Click(sender As Object, e As RoutedEventArgs)
        Try
            If _ViewModel IsNot Nothing Then
                ' Restores the same zoom pair the view-model constructor sets, with 0.5 matching
                ' slider value 7.
                _ViewModel.ZoomValue = 7   'set default zoom value
                _ViewModel.ZoomImage = 0.5  'set default zoom value to match with slider
                _ViewModel.PreviewImage = Nothing
                _ViewModel.LicensePlateItemSelected.BitmapOwnerPhoto = Nothing
                _ViewModel.LicensePlateItemSelected.Image = Nothing
            End If
            SelectedImage.Visibility = Windows.Visibility.Collapsed
            spUploadFile.Visibility = Windows.Visibility.Visible
            imageRecTangle.Width = 0
            imageRecTangle.Height = 0
            ' A fresh transform group drops any earlier zoom and pan and keeps the
            ' scale-then-translate order that the transform lookups expect.
            Dim transformGroup As New TransformGroup()
            transformGroup.Children.Add(New ScaleTransform())
            transformGroup.Children.Add(New TranslateTransform())
            ImageViewbox.RenderTransform = transformGroup
            ImageViewbox.RenderTransformOrigin = New Point(0, 0)
            SetDefaultOriginalImage()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Requires RenderTransform to be a TransformGroup containing a ScaleTransform; DirectCast or
    ''' First throws otherwise.
    ''' </summary>
    Private Function GetScaleTransform(ByVal element As UIElement) As ScaleTransform

        Dim group = DirectCast(element.RenderTransform, TransformGroup)
        Return DirectCast(group.Children.First(Function(tr) TypeOf tr Is ScaleTransform), ScaleTransform)
    End Function

    ''' <summary>
    ''' Same requirement as GetScaleTransform, but for the TranslateTransform in the group.
    ''' </summary>
    Private Function GetTranslateTransform(ByVal element As UIElement) As TranslateTransform

        Dim group = DirectCast(element.RenderTransform, TransformGroup)
        Return DirectCast(group.Children.First(Function(tr) TypeOf tr Is TranslateTransform), TranslateTransform)
    End Function

    ''' <summary>
    ''' Resets only the pan offset and keeps the scale.
    ''' </summary>
    Public Sub SetDefaultOriginalImage()
        Dim translateTransform = GetTranslateTransform(ImageViewbox)
        translateTransform.X = 0
        translateTransform.Y = 0
    End Sub

    ''' <summary>
    ''' Returns True when nothing blocks the action. In non-popup mode with unsaved edits, it shows
    ''' the message modally and returns False.
    ''' </summary>
    Public Function AlreadyChangeData() As Boolean
        If _ViewModel IsNot Nothing AndAlso _ViewModel.LicensePlateItemSelected.IsEdited AndAlso _ViewModel.IsNotPopup Then
            'If something in form changed 
            Dim popup = New MessageBoxUI(My.Resources.LicensePlateUnsavedChanges, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
            Dim ownerWindow = Application.Current.Windows.OfType(Of Window)().Where(Function(w) TypeOf w Is LicensePlateEditWindow Or TypeOf w Is MessageBoxUI).FirstOrDefault
            If ownerWindow IsNot Nothing Then
                popup.Owner = ownerWindow
            Else
                popup.Owner = Application.Current.MainWindow
            End If
            popup.ShowInTaskbar = False
            popup.Topmost = True
            popup.WindowStartupLocation = WindowStartupLocation.CenterOwner
            popup.ShowDialog()
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If AlreadyChangeData() Then
        Else
            ' Marks the selection event handled when unsaved edits block it, so outer handlers of
            ' the routed event do not see it.
            e.Handled = True
        End If
    End Sub

#End Region

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If _ViewModel.LicensePlateItemSelected IsNot Nothing Then
                '1. Group
                Dim issuingEntity As String = _ViewModel.LicensePlateItemSelected.IssuingEntity
                ' The stored strings are matched against the lookup lists, the group by
                ' DisplayText and the country and state by ValueText; a value with no match leaves
                ' that selection Nothing.
                _ViewModel.SelectedGroup = _ViewModel.Groups.Where(Function(x) x.DisplayText = _ViewModel.LicensePlateItemSelected.GroupName).FirstOrDefault
                _ViewModel.SelectedCountry = _ViewModel.Countries.Where(Function(x) x.ValueText = _ViewModel.LicensePlateItemSelected.Country).FirstOrDefault
                ' IssuingEntity is saved before SelectedCountry is assigned and written back
                ' afterwards, so the state lookup below uses the item's original value even if the
                ' country assignment changed it.
                _ViewModel.LicensePlateItemSelected.IssuingEntity = issuingEntity
                _ViewModel.SelectedState = _ViewModel.States.Where(Function(x) x.ValueText = _ViewModel.LicensePlateItemSelected.IssuingEntity).FirstOrDefault
                ' The two flags are always opposite: "physical" selects deleting the registration,
                ' and any other or missing value selects disabling matching.
                If _ViewModel.LicensePlateItemSelected.DeleteType IsNot Nothing AndAlso _ViewModel.LicensePlateItemSelected.DeleteType = "physical" Then
                    _ViewModel.LicensePlateItemSelected.IsDeleteRegistration = True
                    _ViewModel.LicensePlateItemSelected.IsDisableMatching = False
                Else
                    _ViewModel.LicensePlateItemSelected.IsDeleteRegistration = False
                    _ViewModel.LicensePlateItemSelected.IsDisableMatching = True
                End If
                If _ViewModel.LicensePlateItemSelected.Image IsNot Nothing Then
                    ' The preview is resized to the canvas, while Base64Image keeps the original
                    ' stored string unchanged.
                    Dim imageStream = BaseViewModel.Base64StringToBitmap(_ViewModel.LicensePlateItemSelected.Image)
                    Dim bm As System.Drawing.Image = BaseViewModel.ResizeImage(imageStream, New System.Drawing.Size(CInt(imageCanvas.Width), CInt(imageCanvas.Height)))
                    _ViewModel.PreviewImage = BaseViewModel.BitmapToImageSource(DirectCast(bm, System.Drawing.Bitmap))
                    _ViewModel.Base64Image = _ViewModel.LicensePlateItemSelected.Image
                Else
                    _ViewModel.PreviewImage = Nothing
                    _ViewModel.Base64Image = Nothing
                End If
            Else
                ' With no selected item, a blank item is created and all selections and images are
                ' cleared.
                _ViewModel.LicensePlateItemSelected = New LicensePlateItem
                _ViewModel.LicensePlateItemSelected.ModifiedTextType = CStr(2)
                _ViewModel.SelectedGroup = Nothing
                _ViewModel.SelectedCountry = Nothing
                _ViewModel.SelectedState = Nothing
                _ViewModel.PreviewImage = Nothing
                _ViewModel.Base64Image = Nothing
            End If
            ' Cleared after populating, so the loading itself does not count as an edit for the
            ' close prompts.
            _ViewModel.LicensePlateItemSelected.IsEdited = False
            ' Loaded can fire again when the control is re-added to the visual tree, and removing
            ' the handler keeps that from overwriting the user's edits.
            RemoveHandler Me.Loaded, AddressOf Control_Loaded
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Only records that disposal happened; no resources are released.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put clean-up code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)

        ' Dispose() delegates to Dispose(True) and then asks the runtime to skip finalization of
        ' this instance.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
