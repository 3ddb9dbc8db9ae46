' Drives a people-search popup. It positions and sizes the popup against the host page, and it
' reads and writes state on a PeopleSearchViewModel held in DataContext. It also opens a modal
' upload window whose events feed a chosen detection back into that view model. A click on the
' photo border creates a fresh NewRegistrationViewModel and shows UploadImageWindow with the main
' window's hit-testing off. That window then calls back through OnSelectPhoto, OnOkButtonClick,
' OnCancelButtonClick and OnHandleReOpenParentPopup, and those paths end by reopening the popup.
' Layout relies on the host handling OnHandleGetRenderPositionScreen, and the color checkbox
' handlers share the Utilities.CurrentTagUpper and CurrentTagLower values.
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ASM300PluginSDK
Imports Microsoft.VisualBasic
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation

Public Class SearchPeopleControl
    Implements IDisposable
    ''' <summary>
    ''' Raised with True when the popup opens and False when the mouse leaves it, always tagged as
    ''' PeopleSearch, so a host handler can change the border brush.
    ''' </summary>
    Public Event OnHandleLoadBorderBrush(ByVal isOpenPoup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    ''' <summary>
    ''' ByRef so a handler can fill in the page rectangle; DrawingRectangleBorder reads only its Y
    ''' and Height after raising this.
    ''' </summary>
    Public Event OnHandleGetRenderPositionScreen(ByRef rect As Rect)
    ''' <summary>
    ''' Replaced with a new instance each time the upload window is opened; OnSelectPhoto and
    ''' OnOkButtonClick read it later.
    ''' </summary>
    Public Property UploadImageViewModel As NewRegistrationViewModel
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub PeoplePopupButton_Click(sender As Object, e As RoutedEventArgs)
        OpenPeopleSearchPopUp()
    End Sub

    ''' <summary>
    ''' Closes the context menu, sets popup flags on the view model and seeds a placeholder
    ''' thumbnail if none exists. It then lays out the popup, and DrawingRectangleBorder must run
    ''' first because it sets the PeoplePopup.Height used below.
    ''' </summary>
    Private Sub OpenPeopleSearchPopUp()
        If CtxPeopleSearch.IsOpen Then
            CtxPeopleSearch.IsOpen = False
        End If
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            Dim peopleSearchVm As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
            If Not peopleSearchVm.IsOnFilterItem Then
                peopleSearchVm.IsOnFilterItem = True
            End If
            peopleSearchVm.IsDisplayAdvanceMode = False
            peopleSearchVm.IsOpenPeoplePopup = True
            ' The placeholder is created only when no thumbnail item exists, so a photo already
            ' chosen through OnSelectImage survives a reopen.
            If peopleSearchVm.RelationThumbnailParam Is Nothing OrElse
               peopleSearchVm.RelationThumbnailParam.RelationThumbnailItem1 Is Nothing Then
                Dim thumbnailParam As New RelationThumbnailParam(Constants.SystemTypeDetect.People)
                thumbnailParam.RelationThumbnailItem1 = New PeopleRelationThumbnailItem()
                thumbnailParam.RelationThumbnailItem1.RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.PeopleSearch)
                peopleSearchVm.RelationThumbnailParam = thumbnailParam
            End If
        End If
        DrawingRectangleBorder()
        ' 30 is the fallback while the grid rows have not been measured yet and report an
        ' ActualHeight of 0.
        Dim heightLabel As Double = 30
        Dim heightButton As Double = 30
        If GridFeature.RowDefinitions(0).ActualHeight > 0 Then
            heightLabel = GridFeature.RowDefinitions(0).ActualHeight
        End If
        If GridFeature.RowDefinitions(1).ActualHeight > 0 Then
            heightButton = GridFeature.RowDefinitions(1).ActualHeight
        End If

        ' Leaves room for the label row, the button row and 18 units of padding, e.g. a popup of
        ' height 600 with rows of 30 and 30 gives 600 - 30 - 30 - 18 = 522.
        ScrollPeopleFeature.MaxHeight = PeoplePopup.Height - heightLabel - heightButton - 18
        RaiseEvent OnHandleLoadBorderBrush(True, Constants.FilterSearchItemType.PeopleSearch)
        btnAdvanceFilter.Focus()

    End Sub

    ''' <summary>
    ''' Places the popup beside BorderPeopleParent and sizes it to the host page. It also moves
    ''' BorderCommon so that it lines up with BorderPeopleParent inside the popup. Physical pixel
    ''' values are divided by the DPI scale, and popup heights by the display magnification.
    ''' </summary>
    Public Sub DrawingRectangleBorder()
        Dim rectPage As New Rect()
        RaiseEvent OnHandleGetRenderPositionScreen(rectPage)
        ' Forcing a layout pass first lets GetAbsolutePlacement see the element's current size and
        ' position, not a stale one.
        BorderPeopleParent.InvalidateMeasure()
        BorderPeopleParent.InvalidateArrange()
        BorderPeopleParent.InvalidateVisual()
        BorderPeopleParent.UpdateLayout()
        Dim rect As Rect = Utilities.GetAbsolutePlacement(BorderPeopleParent, True)
        Dim dpiSacleDefault As System.Windows.DpiScale = VisualTreeHelper.GetDpi(BorderPeopleParent)
        Dim _scaleRatio As Double = 1
        ' _scaleRatio is passed in with a starting value of 1, and the sizes below are divided by
        ' it.
        Plugin.PluginSDK.GetDisplayMagnification(_scaleRatio)
        ' Example: a page Y of 200 at DpiScaleY 1.5 gives 200 / 1.5 + 4 = about 137.3.
        Dim peopleVerticalOffset As Double = (rectPage.Y) / dpiSacleDefault.DpiScaleY + 4
        PeoplePopup.VerticalOffset = peopleVerticalOffset
        ' Puts the popup just past the right edge of the border, overlapping it by 2.
        PeoplePopup.HorizontalOffset = rect.Left / dpiSacleDefault.DpiScaleX + rect.Width - 2
        ' Example: a page height of 900 with a magnification of 1.25 gives 900 / 1.25 - 9 = 711.
        PeoplePopup.Height = rectPage.Height / _scaleRatio - 9
        Dim heightSuplement As Double = 0
        ' If the popup's bottom, measured at magnified height, reaches the primary screen height,
        ' the overflow is stored in heightSuplement. That amount is then added to BorderCommon's
        ' top margin.
        If peopleVerticalOffset + (PeoplePopup.Height * _scaleRatio) >= SystemParameters.PrimaryScreenHeight Then
            heightSuplement = peopleVerticalOffset + (PeoplePopup.Height * _scaleRatio) - SystemParameters.PrimaryScreenHeight
        End If
        Dim margin As Integer = 2
        ' The border's top relative to the popup, plus the 2 margin, plus any overflow; it is
        ' divided by the magnification on the next line.
        Dim topMargin As Double = (rect.Top / dpiSacleDefault.DpiScaleY) - PeoplePopup.VerticalOffset + margin + heightSuplement
        BorderCommon.Margin = New Thickness(0, topMargin / _scaleRatio, 0, 0)
        ' Shrinks the border by the margin on both top and bottom, i.e. 4 in total.
        BorderCommon.Height = rect.Height / _scaleRatio - (margin * 2)
    End Sub


    ''' <summary>
    ''' Resets the selected people features through the view model.
    ''' </summary>
    Private Sub ClearAllButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            DirectCast(DataContext, PeopleSearchViewModel).ResetPeopleFeatureValue(True)
        End If
    End Sub


    ''' <summary>
    ''' Toggles between the normal and advanced filter layouts.
    ''' </summary>
    Private Sub AdvanceButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            DirectCast(DataContext, PeopleSearchViewModel).IsDisplayAdvanceMode = Not DirectCast(DataContext, PeopleSearchViewModel).IsDisplayAdvanceMode
        End If
    End Sub

    ''' <summary>
    ''' Assumes DataContext is a PeopleSearchViewModel; focus goes back to the panel button once the
    ''' popup is closed.
    ''' </summary>
    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, PeopleSearchViewModel).IsOpenPeoplePopup = False
        BtnShowAppearance.Focus()
    End Sub

    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            Dim _button As Button = DirectCast(sender, Button)
            If _button IsNot Nothing Then
                ' The button's DataContext is the FilterDataItem of the row it was templated for.
                Dim filterItem As FilterDataItem = DirectCast(_button.DataContext, FilterDataItem)
                If filterItem IsNot Nothing Then
                    Dim _vm As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
                    ' Direction items and feature items are cleared through separate view model
                    ' methods.
                    If filterItem.IsDirectionItem Then
                        _vm.ClearDirectionItemSelected(filterItem)
                    Else
                        _vm.ClearFeatureItemSelected(filterItem)
                    End If
                    ' Once no item is selected the clicked button is gone, so focus moves back to
                    ' the panel button.
                    If _vm.PeopleFeatureItemList Is Nothing OrElse
                       Not _vm.PeopleFeatureItemList.Any(Function(a) a.Selected) Then
                        BtnShowAppearance.Focus()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape behaves like the close button.
    ''' </summary>
    Private Sub PeoplePopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            DirectCast(DataContext, PeopleSearchViewModel).IsOpenPeoplePopup = False
            BtnShowAppearance.Focus()
        End If
    End Sub

    Private Sub PeoplePopup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleLoadBorderBrush(False, Constants.FilterSearchItemType.PeopleSearch)
    End Sub

#Region "Similar Color"
    ''' <summary>
    ''' Stores the clicked checkbox's Tag as the current lower tag. If both it and the similar-color
    ''' box are unchecked, the first selected color's DisplayStr is stored instead. A Nothing
    ''' IsChecked value makes the condition false in VB, so that fallback is skipped.
    ''' </summary>
    Private Sub CheckBox_Click_LowerColor(sender As Object, e As RoutedEventArgs)
        Dim lowerSimilar As CheckBox = CType(sender, CheckBox)
        Dim selectSimilar As Boolean? = CheckBoxSimilarColorLower.IsChecked
        Dim viewModel As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
        Utilities.CurrentTagLower = CType(lowerSimilar.Tag, String)
        If Not lowerSimilar.IsChecked AndAlso Not selectSimilar Then
            If viewModel.LowerParam.LowerColorList.FirstOrDefault(Function(x) If(x.IsSelect = True, True, False)) IsNot Nothing Then
                Utilities.CurrentTagLower = viewModel.LowerParam.LowerColorList.FirstOrDefault(Function(x) If(x.IsSelect = True, True, False)).DisplayStr
            End If
        End If
        ' When similar color is on and any lower color has IsSelect of Nothing, the clicked box is
        ' forced back to checked.
        If selectSimilar = True Then
            If viewModel.LowerParam.LowerColorList.Any(Function(x) x.IsSelect Is Nothing) Then
                If lowerSimilar.IsChecked Then
                    Return
                End If
                lowerSimilar.IsChecked = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same rules as the lower-color handler, applied to the upper color list and
    ''' Utilities.CurrentTagUpper.
    ''' </summary>
    Private Sub CheckBox_Click_UpperColor(sender As Object, e As RoutedEventArgs)
        Dim upperSimilar As CheckBox = CType(sender, CheckBox)
        Dim selectSimilar As Boolean? = CheckBoxSimilarColorUpper.IsChecked
        Utilities.CurrentTagUpper = CType(upperSimilar.Tag, String)
        Dim viewModel As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
        If Not upperSimilar.IsChecked Then
            If Not selectSimilar Then
                If viewModel.UpperParam.UpperColorList.FirstOrDefault(Function(x) If(x.IsSelect = True, True, False)) IsNot Nothing Then
                    Utilities.CurrentTagUpper = viewModel.UpperParam.UpperColorList.FirstOrDefault(Function(x) If(x.IsSelect = True, True, False)).DisplayStr
                End If
            End If
        End If
        If selectSimilar = True Then
            If viewModel.UpperParam.UpperColorList.Any(Function(x) x.IsSelect Is Nothing) Then
                If upperSimilar.IsChecked Then
                    Return
                End If
                upperSimilar.IsChecked = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Including similar colors and excluding a color are kept apart. A checked similar box clears
    ''' IsExcluded here, and CheckBox_Exclude clears IsIncludeSimilar. Both upper and lower are
    ''' checked on every click, whichever box raised it.
    ''' </summary>
    Private Sub CheckBox_ClickInclude(sender As Object, e As RoutedEventArgs)
        Dim upperSimilarInclude As Boolean? = CheckBoxSimilarColorUpper.IsChecked
        Dim lowerSimilarInclude As Boolean? = CheckBoxSimilarColorLower.IsChecked
        Dim viewModel As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
        If upperSimilarInclude Then
            viewModel.UpperParam.IsExcluded = False
        End If
        If lowerSimilarInclude Then
            viewModel.LowerParam.IsExcluded = False
        End If
    End Sub
    ''' <summary>
    ''' The mirror of CheckBox_ClickInclude: a checked exclude box turns off similar-color inclusion
    ''' for the same body part.
    ''' </summary>
    Private Sub CheckBox_Exclude(sender As Object, e As RoutedEventArgs)
        Dim viewModel As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
        Dim uppperSimilarExclude As Boolean? = chkUpperExclude.IsChecked
        Dim LowerSimilarExclude As Boolean? = chkLowerExclude.IsChecked
        If uppperSimilarExclude Then
            viewModel.UpperParam.IsIncludeSimilar = False
        End If
        If LowerSimilarExclude Then
            viewModel.LowerParam.IsIncludeSimilar = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the similar-color tooltip while the pointer is over its trigger;
    ''' ClosePopup_SimilarColor hides it again.
    ''' </summary>
    Private Sub OpenPopup_SimilarColor(sender As Object, e As MouseEventArgs)
        DirectCast(DataContext, PeopleSearchViewModel).DisplayTooltipSimilarColor = True
    End Sub

    Private Sub ClosePopup_SimilarColor(sender As Object, e As MouseEventArgs)
        DirectCast(DataContext, PeopleSearchViewModel).DisplayTooltipSimilarColor = False
    End Sub
#End Region

    ''' <summary>
    ''' Closes the people popup while the image is tracked. Removing the handler before adding it
    ''' keeps exactly one subscription, so repeated photo picks do not apply the threshold several
    ''' times.
    ''' </summary>
    Private Sub OnSelectPhoto(imageFile As String, imageCanvas As Canvas, imageRectangle As Rectangle)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            Dim viewModel As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
            viewModel.IsOpenPeoplePopup = False
            UploadImageViewModel.TrackingImage(imageFile, imageCanvas, imageRectangle)
            RemoveHandler UploadImageViewModel.OnPhotoSimilarityValueChanged, AddressOf PhotoSimilarityValueChange
            AddHandler UploadImageViewModel.OnPhotoSimilarityValueChanged, AddressOf PhotoSimilarityValueChange
        End If
    End Sub

    ''' <summary>
    ''' Reopens the popup on cancel only if it is not already open.
    ''' </summary>
    Private Sub OnCancelButtonClick()
        If Not DirectCast(DataContext, PeopleSearchViewModel).IsOpenPeoplePopup Then
            OpenPeopleSearchPopUp()
        End If
    End Sub

    ''' <summary>
    ''' Shows the loading panel and applies the selected detection on the UI thread through the
    ''' dispatcher. The worker then sleeps one second, and the continuation hides the panel, so the
    ''' indicator stays up for at least about a second.
    ''' </summary>
    Private Sub OnOkButtonClick()
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            Using ct As CancellationTokenSource = New CancellationTokenSource
                Dim t As Task = Task.Factory.StartNew(Sub()
                                                          Me.Dispatcher.Invoke(Sub()
                                                                                   SpWaitLoadingBody.Visibility = System.Windows.Visibility.Visible
                                                                                   If UploadImageViewModel IsNot Nothing AndAlso UploadImageViewModel.DetectItemSelected IsNot Nothing Then
                                                                                       OnSelectImage(UploadImageViewModel.DetectItemSelected)
                                                                                   End If
                                                                               End Sub)
                                                          System.Threading.Thread.Sleep(1000)
                                                      End Sub, ct.Token, TaskCreationOptions.None, TaskScheduler.Current).ContinueWith(Sub() Me.Dispatcher.Invoke(Sub()
                                                                                                                                                                      SpWaitLoadingBody.Visibility = System.Windows.Visibility.Hidden
                                                                                                                                                                  End Sub))
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Clears earlier feature selections first, so SetAttributeThumbnailItem starts from a reset
    ''' state. It copies the detection's image, Base64 data, upper-body box and whole-body box into
    ''' RelationThumbnailItem1, then makes sure the popup is open.
    ''' </summary>
    Private Sub OnSelectImage(detectItem As BaseDetectItem)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            Dim vm As PeopleSearchViewModel = CType(DataContext, PeopleSearchViewModel)
            vm.ResetPeopleFeatureValue(True)
            If vm.RelationThumbnailParam Is Nothing Then
                vm.RelationThumbnailParam = New RelationThumbnailParam(Constants.SystemTypeDetect.People)
            End If
            If detectItem IsNot Nothing Then
                vm.RelationThumbnailParam.RelationThumbnailItem1.RelationThumbnaiItem = CType(detectItem.ItemImage, BitmapImage)
                vm.RelationThumbnailParam.RelationThumbnailItem1.Base64RelationThumbnaiItem = detectItem.Base64DetectItem
                vm.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1CoordinateX = detectItem.Upperbody1CoordinateX
                vm.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1CoordinateY = detectItem.Upperbody1CoordinateY
                vm.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1Height = detectItem.Upperbody1Height
                vm.RelationThumbnailParam.RelationThumbnailItem1.Upperbody1Width = detectItem.Upperbody1Width
                ' The detection's Item coordinates and size become the whole-body box.
                vm.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1CoordinateX = detectItem.ItemCoordinateX
                vm.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1CoordinateY = detectItem.ItemCoordinateY
                vm.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1Width = detectItem.ItemWidth
                vm.RelationThumbnailParam.RelationThumbnailItem1.Wholebody1Height = detectItem.ItemHeight
                vm.SetAttributeThumbnailItem(vm.RelationThumbnailParam.RelationThumbnailItem1)
            End If
            If Not DirectCast(DataContext, PeopleSearchViewModel).IsOpenPeoplePopup Then
                OpenPeopleSearchPopUp()
            End If
        End If
    End Sub

    ''' <summary>
    ''' With StaysOpen set to False, the picture popup closes when the user clicks outside it.
    ''' </summary>
    Private Sub OnchangeStayOpenDialog()
        PeoplePicturePopup.StaysOpen = False
    End Sub

    ''' <summary>
    ''' Handler for OnPhotoSimilarityValueChanged; the new value is applied to every threshold
    ''' filter in the people view model.
    ''' </summary>
    Private Sub PhotoSimilarityValueChange(value As Integer)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            Dim vm As PeopleSearchViewModel = CType(DataContext, PeopleSearchViewModel)
            vm.ApplyToAllThresholdFilters(value)
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Guards Dispose against running its cleanup twice.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposes the DirectionSearch child and the people view model, then clears their
        ' DataContexts so bindings drop those objects.
        If Not Me._DisposedValue Then
            If disposing Then
                If DirectionSearch IsNot Nothing Then
                    DirectionSearch.Dispose()
                    DirectionSearch.DataContext = Nothing
                End If

                If Me.DataContext IsNot Nothing AndAlso
                   Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
                    DirectCast(Me.DataContext, PeopleSearchViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If
        End If
        ' Set on every call, so a later call skips the cleanup above.
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Clears the watchlist image chosen for the people search.
    ''' </summary>
    Private Sub ClearSearchPeopleItemSelect_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            DirectCast(DataContext, PeopleSearchViewModel).ClearImageWatchlist()
        End If
    End Sub

    ''' <summary>
    ''' Rotates the registration preview only when an image exists; any exception is logged with
    ''' this method's name and not rethrown.
    ''' </summary>
    Private Sub RotateImage_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing Then
                Dim _vm As NewRegistrationViewModel = DirectCast(Me.DataContext, PeopleSearchViewModel).RegistrationViewModel
                If _vm IsNot Nothing AndAlso _vm.PreviewImage IsNot Nothing Then
                    _vm.RotateImage()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks non-digit input and any value above 100. If the text built by
    ''' Utilities.GetTextAfterInput from "95" plus "3" is 953, that exceeds 100 and the key is
    ''' rejected. When the box is empty the range check is skipped, and a failed parse leaves 0,
    ''' which is allowed.
    ''' </summary>
    Private Sub TextBox_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        Dim thresholedItem As TextBox = DirectCast(sender, TextBox)
        Dim isDisableText As Boolean = False
        If Not String.IsNullOrWhiteSpace(e.Text) AndAlso Not String.IsNullOrWhiteSpace(thresholedItem.Text) Then
            Dim _value As Integer
            Integer.TryParse(Utilities.GetTextAfterInput(thresholedItem, e.Text), _value)
            isDisableText = IIf(_value <= 100, False, True)
        End If
        e.Handled = Regex.IsMatch(e.Text, "[^0-9]+") Or isDisableText
    End Sub

    Private Sub ArrowUp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SetSimilarityValue(True)
    End Sub

    Private Sub ArrowDown_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SetSimilarityValue(False)
    End Sub

    ''' <summary>
    ''' Works on a FaceSearchViewModel DataContext, adjusting the Similarity string by one within 0
    ''' to 100. For example, "100" stepped up gives 101, which is ignored, so the value stays "100";
    ''' an empty Similarity is left alone.
    ''' </summary>
    Public Sub SetSimilarityValue(isUpValue As Boolean)
        If Not String.IsNullOrEmpty(DirectCast(DataContext, FaceSearchViewModel).Similarity) Then
            Dim value As Integer = IIf(isUpValue, CInt(DirectCast(DataContext, FaceSearchViewModel).Similarity) + 1, CInt(DirectCast(DataContext, FaceSearchViewModel).Similarity) - 1)
            If value >= 0 AndAlso value <= 100 Then
                DirectCast(DataContext, FaceSearchViewModel).Similarity = CStr(value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the picture popup and makes it and the panel button non-focusable.
    ''' </summary>
    Private Sub CloseSearchPeoplePopupButton_Click(sender As Object, e As RoutedEventArgs)
        PeoplePicturePopup.IsOpen = False
        PeoplePicturePopup.Focusable = False
        BtnShowAppearance.Focusable = False

    End Sub

    ''' <summary>
    ''' If any feature is selected, the user must confirm overwriting the attributes, and a No
    ''' answer just reopens the popup. A Yes builds a new upload view model with a default image and
    ''' shows UploadImageWindow modally. The main window ignores input until ShowDialog returns.
    ''' </summary>
    Private Sub Border_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Me.DataContext IsNot Nothing AndAlso
           Me.DataContext.GetType() = GetType(PeopleSearchViewModel) Then
            Dim _vm As PeopleSearchViewModel = DirectCast(DataContext, PeopleSearchViewModel)
            Dim ResultShowMessage As Boolean = True
            If _vm.PeopleFeatureItemList IsNot Nothing Then
                If _vm.PeopleFeatureItemList.Where(Function(a) a.Selected).Count > 0 Then
                    ResultShowMessage = Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.OverwriteAttributeConfirmation, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1)
                End If
            End If
            If ResultShowMessage Then
                UploadImageViewModel = New NewRegistrationViewModel(Constants.SystemTypeDetect.People) With {.SliderValue = 1, .IsLoadingDefaultImage = True}
                Dim imageUriSource As String = "pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/outline_image_white_48dp.png"
                Dim uploadImageDefault As New BitmapImage()
                uploadImageDefault.BeginInit()
                uploadImageDefault.UriSource = New Uri(imageUriSource)
                uploadImageDefault.EndInit()
                ' Freezing makes the bitmap read-only, so it can be shared across threads.
                uploadImageDefault.Freeze()
                UploadImageViewModel.PreviewImage = uploadImageDefault

                Dim uploadImageWindow As New UploadImageWindow() With {
                   .ShowInTaskbar = False,
                   .Topmost = True,
                   .DataContext = UploadImageViewModel
               }
                ' The handlers are attached to this new window instance, so each opening gets its
                ' own set.
                AddHandler uploadImageWindow.OnHandleReOpenParentPopup, AddressOf ReOpenPeoplePopup
                AddHandler uploadImageWindow.OnSelectPhoto, AddressOf OnSelectPhoto
                AddHandler uploadImageWindow.OnCancelButtonClick, AddressOf OnCancelButtonClick
                AddHandler uploadImageWindow.OnOkButtonClick, AddressOf OnOkButtonClick
                uploadImageWindow.Owner = Application.Current.MainWindow
                Application.Current.MainWindow.IsHitTestVisible = False
                uploadImageWindow.Focus()
                uploadImageWindow.Activate()
                uploadImageWindow.ShowDialog()
                Application.Current.MainWindow.IsHitTestVisible = True
            Else
                ReOpenPeoplePopup()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Public entry point for reopening; the upload window calls it through
    ''' OnHandleReOpenParentPopup.
    ''' </summary>
    Public Sub ReOpenPeoplePopup()
        OpenPeopleSearchPopUp()
    End Sub

    ''' <summary>
    ''' Passing Nothing for the event args is fine because the border handler never reads them.
    ''' </summary>
    Private Sub PhotoPeopleWatchlist_Click(sender As Object, e As RoutedEventArgs)
        Border_PreviewMouseLeftButtonUp(sender, Nothing)
    End Sub

End Class
