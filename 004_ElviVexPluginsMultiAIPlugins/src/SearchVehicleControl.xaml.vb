' Implements a WPF control that opens and positions a vehicle search popup and edits the filters
' of a VehicleSearchViewModel held in DataContext. Most handlers act only when DataContext is
' exactly that view model type. They flip popup and advanced-mode flags, clear selections, or
' reset values on it. OpenVehicleSearchPopUp is the shared entry point: it prepares a placeholder
' thumbnail, sizes the popup, calls DrawingRectangleBorder to place it beside BorderVehicleParent,
' and raises OnHandleLoadBorderBrush. The image upload path runs from a modal UploadImageWindow
' through OnSelectPhoto and OnOkButtonClick to OnSelectImage, which copies the chosen detection
' into the view model and reopens the popup.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports ElviVex.Plugins.FaceMatching

Public Class SearchVehicleControl
    Implements IDisposable

    ''' <summary>
    ''' Raised with True when the popup opens and with False when the mouse leaves it, always tagged
    ''' as the vehicle search filter, so a listener can set or clear the border highlight.
    ''' </summary>
    Public Event OnHandleLoadBorderBrush(ByVal isOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)

    ''' <summary>
    ''' Holds the view model of the most recent upload window; each new upload replaces it, and
    ''' later callbacks read the detection chosen there.
    ''' </summary>
    Public Property UploadImageViewModel As NewRegistrationViewModel


#Region "Open Popup VehicleSearch"
    Private Sub VehiclePopupButton_Click(sender As Object, e As RoutedEventArgs)
        OpenVehicleSearchPopUp()
    End Sub

    ''' <summary>
    ''' Shared by the button click, ReOpenVehiclePopup and the upload callbacks, so every path
    ''' resets advanced mode and resizes the popup to the basic 614 height.
    ''' </summary>
    Private Sub OpenVehicleSearchPopUp()
        ' Closes the other context popup first so that only the vehicle popup is left open.
        If (CtxVehicleSearch.IsOpen) Then
            CtxVehicleSearch.IsOpen = False
        End If

        If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then
            Dim FilterPluginVM = CType(DataContext, VehicleSearchViewModel)

            If (Not FilterPluginVM.IsOnFilterItem) Then
                FilterPluginVM.IsOnFilterItem = True
            End If

            FilterPluginVM.IsDisplayAdvanceMode = False
            FilterPluginVM.IsOpenVehiclePopup = True

            ' With no stored thumbnail, a placeholder item carrying the bundled vehicle icon is
            ' created so the popup has an image to bind to.
            If (FilterPluginVM.RelationThumbnailParam Is Nothing OrElse FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2 Is Nothing) Then
                Dim relationThumbnailParam = New RelationThumbnailParam(Constants.SystemTypeDetect.People)
                relationThumbnailParam.RelationThumbnailItem2 = New VehicleRelationThumbnailItem()
                relationThumbnailParam.RelationThumbnailItem2.RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.VehicleIcon)
                FilterPluginVM.RelationThumbnailParam = relationThumbnailParam
            End If
        End If
        ' Height must be set before DrawingRectangleBorder, which uses it to centre the popup
        ' vertically.
        VehiclePopup.Height = 614
        ScrollVehicleFeature.MaxHeight = 514
        DrawingRectangleBorder()

        RaiseEvent OnHandleLoadBorderBrush(True, Constants.FilterSearchItemType.VehicleSearch)


        ' Moves keyboard focus into the popup so keys such as Escape reach VehiclePopup_KeyDown.
        btnAdvanceFilter.Focus()

    End Sub

    ''' <summary>
    ''' Places the popup to the right of BorderVehicleParent and sizes BorderCommon to line up with
    ''' that border inside the popup.
    ''' </summary>
    Public Sub DrawingRectangleBorder()
        Try
            ' Re-measuring the Grid when have new item
            BorderVehicleParent.InvalidateMeasure()
            ' Forces a synchronous layout pass so ActualHeight and the measured placement reflect
            ' items just added.
            BorderVehicleParent.InvalidateArrange()
            BorderVehicleParent.InvalidateVisual()
            BorderVehicleParent.UpdateLayout()

            ' A border that is not yet laid out has zero height, and positioning is skipped.
            If (BorderVehicleParent.ActualHeight > 0) Then
                Dim placement As Rect = GetAbsolutePlacement(BorderVehicleParent, True)

                Dim dpi = VisualTreeHelper.GetDpi(BorderVehicleParent)
                Dim scale As Double = 1
                Plugin.PluginSDK.GetDisplayMagnification(scale)

                ' Divides by the DPI scale to turn placement into device-independent units, then
                ' centres the popup on the border. Example: Top 300 at scale 1.5 gives 200, plus
                ' MinHeight 40, minus 614/2 = -67, which is clamped to 0.
                Dim verticalOffset = (placement.Top / dpi.DpiScaleY) + BorderVehicleParent.MinHeight - VehiclePopup.Height / 2
                If (verticalOffset < 0) Then
                    verticalOffset = 0
                End If

                VehiclePopup.VerticalOffset = verticalOffset
                ' Width minus 2 makes the popup overlap the border's right edge by two units.
                VehiclePopup.HorizontalOffset = (placement.Left / dpi.DpiScaleX) + placement.Width - 2

                Dim totalOffset As Double = 0
                ' When the popup's magnified bottom edge passes the primary screen height, the
                ' overflow is added to BorderCommon's top margin to follow the shift.
                Dim totalPopup = verticalOffset + VehiclePopup.Height * scale
                If (totalPopup >= SystemParameters.PrimaryScreenHeight) Then
                    totalOffset = totalPopup - SystemParameters.PrimaryScreenHeight
                End If

                Dim margin = 2
                ' Example with scale 1 and no overflow: 200 - 0 + 2 gives a top margin of 202, and
                ' the height is the border height minus 4.
                Dim pos As Integer = CInt(placement.Top / dpi.DpiScaleY - VehiclePopup.VerticalOffset + margin + totalOffset)
                Dim marginTop = pos / scale
                BorderCommon.Margin = New Thickness(0, marginTop, 0, 0)
                BorderCommon.Height = placement.Height / scale - margin * 2
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub ClearAllButton_Click(sender As Object, e As RoutedEventArgs)
        If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then

            Dim FilterPluginVM = CType(DataContext, VehicleSearchViewModel)
            FilterPluginVM.ResetVehicleValue(True)
        End If
    End Sub

    ''' <summary>
    ''' Toggles advanced mode; the advanced popup is 686 high and the basic one 614, and the
    ''' placement is recomputed for the new height.
    ''' </summary>
    Private Sub AdvanceButton_Click(sender As Object, e As RoutedEventArgs)
        If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then

            Dim FilterPluginVM = CType(DataContext, VehicleSearchViewModel)
            FilterPluginVM.IsDisplayAdvanceMode = Not FilterPluginVM.IsDisplayAdvanceMode

            If (FilterPluginVM.IsDisplayAdvanceMode = True) Then
                VehiclePopup.Height = (700 - 14)
            Else
                VehiclePopup.Height = 614
            End If
            DrawingRectangleBorder()

        End If
    End Sub

    ''' <summary>
    ''' Returning focus to BtnShowApearance after closing keeps keyboard focus off the hidden popup.
    ''' </summary>
    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        VehiclePopup.IsOpen = False
        BtnShowApearance.Focus()
    End Sub


    ''' <summary>
    ''' The close button's own DataContext is the FilterDataItem; direction items and feature items
    ''' are cleared through separate view-model methods.
    ''' </summary>
    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then
            Dim itemClose As Button = CType(sender, Button)
            If (itemClose IsNot Nothing) Then
                Dim FilterDataItem As FilterDataItem = CType(itemClose.DataContext, FilterDataItem)
                If (FilterDataItem IsNot Nothing) Then
                    Dim FilterPluginVM As VehicleSearchViewModel = CType(DataContext, VehicleSearchViewModel)
                    If (FilterDataItem.IsDirectionItem) Then
                        FilterPluginVM.ClearDirectionItemSelected(FilterDataItem)
                    Else
                        FilterPluginVM.ClearFeatureItemSelected(FilterDataItem)
                    End If

                    ' Once no feature remains selected, focus moves back to BtnShowApearance.
                    If (FilterPluginVM.VehicleFeatureItemList Is Nothing OrElse Not FilterPluginVM.VehicleFeatureItemList.Any(Function(a) a.Selected)) Then
                        BtnShowApearance.Focus()
                    End If
                End If
            End If

        End If
    End Sub

    Private Sub VehiclePopup_KeyDown(sender As Object, e As KeyEventArgs)
        If (e.Key = Key.Escape) Then
            VehiclePopup.IsOpen = False
            BtnShowApearance.Focus()
        End If
    End Sub

    Private Sub VehiclePopup_MouseLeave(sender As Object, e As MouseEventArgs)

        RaiseEvent OnHandleLoadBorderBrush(False, Constants.FilterSearchItemType.VehicleSearch)
    End Sub

    ''' <summary>
    ''' Stores the clicked checkbox's Tag in CurrentTag, then adjusts CurrentTag or the checkbox
    ''' state based on the similar-color checkbox.
    ''' </summary>
    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)

        Dim check As CheckBox = DirectCast(sender, CheckBox)
        CurrentTag = check.Tag
        Dim workingVm As VehicleSearchViewModel = Me.DataContext

        ' если выбрали схожий цвет
        Dim currentSimilarValue As Boolean? = Me.CheckBoxSimilarVehical.IsChecked
        ' current color check
        Dim currentValue As Boolean? = check.IsChecked

        ' A null IsChecked makes these Not tests null, which If treats as False, so the
        ' indeterminate state skips the branch.
        If (Not currentValue) Then
            ' When a color is unchecked and similar color is off, CurrentTag falls back to the
            ' first color still selected, if one exists.
            If (Not currentSimilarValue) Then
                ' проверяем нет ли в списке цветов выбранного цвета
                If (workingVm.VehicleParam.VehicleColorList.
                        FirstOrDefault(Function(x) x.IsSelect = True) IsNot Nothing) Then
                    Dim selected = workingVm.VehicleParam.VehicleColorList.FirstOrDefault(Function(x) x.IsSelect = True)
                    CurrentTag = selected.DisplayStr
                End If
            End If
        End If

        ' With similar color on and any color left indeterminate (IsSelect null), the clicked
        ' checkbox is forced back to checked.
        If (currentSimilarValue) Then
            ' если выбран общий цвет

            If (workingVm.VehicleParam.VehicleColorList.Any(Function(x) Not x.IsSelect.HasValue)) Then
                If Not check.IsChecked.HasValue OrElse Not check.IsChecked.Value Then
                    check.IsChecked = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows the similar-color tooltip on mouse enter; ClosePopup_SimilarColor hides it on leave.
    ''' </summary>
    Private Sub OpenPopup_SimilarColor(sender As Object, e As MouseEventArgs)
        Dim vm As VehicleSearchViewModel = CType(DataContext, VehicleSearchViewModel)
        vm.DisplayTooltipSimilarColor = True
    End Sub

    Private Sub ClosePopup_SimilarColor(sender As Object, e As MouseEventArgs)
        Dim vm As VehicleSearchViewModel = CType(DataContext, VehicleSearchViewModel)
        vm.DisplayTooltipSimilarColor = False
    End Sub
#End Region

#Region "IDisposable"
    ' To detect redundant calls
    Private _DisposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing.
        If Not Me._DisposedValue Then
            If disposing Then
                ' Disposes the child DirectionSearch control before clearing its DataContext.
                If DirectionSearch IsNot Nothing Then
                    DirectionSearch.Dispose()
                    DirectionSearch.DataContext = Nothing
                End If
                ' The view model is disposed only when it is exactly VehicleSearchViewModel, and
                ' it is then detached from the control.
                If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then
                    CType(DataContext, VehicleSearchViewModel).Dispose()
                    DataContext = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

#Region "Upload Image"
    ''' <summary>
    ''' When feature attributes are already selected, the user must confirm overwriting them;
    ''' declining reopens the popup unchanged.
    ''' </summary>
    Private Sub Border_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(VehicleSearchViewModel) Then
            Dim VehicleVM As VehicleSearchViewModel = CType(DataContext, VehicleSearchViewModel)
            Dim isShowOptionSelect = True
            If VehicleVM.VehicleFeatureItemList IsNot Nothing Then
                If VehicleVM.VehicleFeatureItemList.Where(Function(a) a.Selected).Count() > 0 Then
                    isShowOptionSelect = ShowMessageBox(New MessageBoxUI(My.Resources.OverwriteAttributeConfirmation, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1)
                End If
            End If
            If isShowOptionSelect Then

                ' A fresh upload view model is created on each upload, with a frozen placeholder
                ' image as its preview.
                UploadImageViewModel = New NewRegistrationViewModel(Constants.SystemTypeDetect.Vehicle)
                UploadImageViewModel.SliderValue = 1
                UploadImageViewModel.IsLoadingDefaultImage = True
                Dim urlDefaultImageNoFound As String = "pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Resources/outline_image_white_48dp.png"
                Dim DefaultImageNoFound As New BitmapImage()
                DefaultImageNoFound.BeginInit()
                DefaultImageNoFound.UriSource = New Uri(urlDefaultImageNoFound)
                DefaultImageNoFound.EndInit()
                DefaultImageNoFound.Freeze()
                UploadImageViewModel.PreviewImage = DefaultImageNoFound
                Dim upWindow As UploadImageWindow = New UploadImageWindow()
                upWindow.ShowInTaskbar = False
                upWindow.Topmost = True
                upWindow.DataContext = UploadImageViewModel
                ' These four window events drive the rest of the upload flow in the handlers
                ' below.
                AddHandler upWindow.OnHandleReOpenParentPopup, AddressOf ReOpenVehiclePopup
                AddHandler upWindow.OnSelectPhoto, AddressOf OnSelectPhoto
                AddHandler upWindow.OnCancelButtonClick, AddressOf OnCancelButtonClick
                AddHandler upWindow.OnOkButtonClick, AddressOf OnOkButtonClick
                Dim mWindow = Application.Current.MainWindow
                upWindow.Owner = mWindow
                ' Blocks clicks on the main window while the modal dialog is open; ShowDialog
                ' returns only when the window closes, and input is then restored.
                Application.Current.MainWindow.IsHitTestVisible = False
                upWindow.Focus()
                upWindow.Activate()
                upWindow.ShowDialog()
                Application.Current.MainWindow.IsHitTestVisible = True
            Else
                ReOpenVehiclePopup()
            End If
        End If
    End Sub

    Private Sub ClearSearchVehicleItemSelect_Click(sender As Object, e As RoutedEventArgs)
        Dim vm As VehicleSearchViewModel = CType(Me.DataContext, VehicleSearchViewModel)
        vm.ClearVehicleImage()
    End Sub

    Public Sub ReOpenVehiclePopup()
        OpenVehicleSearchPopUp()
    End Sub

    ''' <summary>
    ''' Marks the popup closed, has the upload view model track the chosen image, and subscribes to
    ''' its similarity changes.
    ''' </summary>
    Private Sub OnSelectPhoto(ByVal imageFile As String, imageCanvas As Canvas, imageRectangle As Rectangle)

        If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then

            CType(DataContext, VehicleSearchViewModel).IsOpenVehiclePopup = False
            UploadImageViewModel.TrackingImage(imageFile, imageCanvas, imageRectangle)
            ' Removing before adding keeps one subscription when the user picks several photos in
            ' the same window.
            RemoveHandler UploadImageViewModel.OnPhotoSimilarityValueChanged, AddressOf PhotoSimilarityValueChange
            AddHandler UploadImageViewModel.OnPhotoSimilarityValueChanged, AddressOf PhotoSimilarityValueChange
        End If
    End Sub

    ''' <summary>
    ''' Each similarity change from the upload window is applied to every threshold filter of the
    ''' search view model.
    ''' </summary>
    Private Sub PhotoSimilarityValueChange(ByVal value As Integer)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(VehicleSearchViewModel) Then

            Dim faceSearchVM = CType(DataContext, VehicleSearchViewModel)

            faceSearchVM.ApplyToAllThresholdFilters(value)

        End If
    End Sub

    ''' <summary>
    ''' Reopens the popup only if the flow had marked it closed.
    ''' </summary>
    Private Sub OnCancelButtonClick()

        If (Not CType(DataContext, VehicleSearchViewModel).IsOpenVehiclePopup) Then

            OpenVehicleSearchPopUp()

        End If
    End Sub

    ''' <summary>
    ''' Applies the selected detection while a loading indicator is visible.
    ''' </summary>
    Private Sub OnOkButtonClick()

        If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then

            If (UploadImageViewModel IsNot Nothing) Then
                If (UploadImageViewModel.DetectItemSelected IsNot Nothing) Then

                    Using cts As CancellationTokenSource = New CancellationTokenSource()

                        System.Threading.Tasks.Task _
                        .Factory _
                        .StartNew(
                            Sub()

                                ' OnSelectImage runs on the UI thread through Dispatcher.Invoke
                                ' because it touches controls and bound data.
                                Dispatcher.Invoke(
                                Sub()
                                    SpWaitLoadingBody.Visibility = System.Windows.Visibility.Visible
                                    OnSelectImage(UploadImageViewModel.DetectItemSelected)
                                End Sub)
                                ' The one-second pause keeps the loading indicator shown before
                                ' the continuation collapses it.
                                System.Threading.Thread.Sleep(1000)
                            End Sub, cts.Token, TaskCreationOptions.None, TaskScheduler.Current).
                        ContinueWith(New Action(Of Task)(Sub(t)
                                                             Dispatcher.Invoke(
                                                             Sub()
                                                                 SpWaitLoadingBody.Visibility = System.Windows.Visibility.Collapsed
                                                             End Sub)

                                                         End Sub))

                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets earlier vehicle values, then copies the detection's image, Base64 data and bounding
    ''' box into the thumbnail item and derives attributes from it.
    ''' </summary>
    Private Sub OnSelectImage(ByVal detectItem As BaseDetectItem)

        If (DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(VehicleSearchViewModel)) Then

            Dim FilterPluginVM = CType(DataContext, VehicleSearchViewModel)
            FilterPluginVM.ResetVehicleValue(True)
            If (FilterPluginVM.RelationThumbnailParam Is Nothing) Then
                FilterPluginVM.RelationThumbnailParam = New RelationThumbnailParam(Constants.SystemTypeDetect.Vehicle)
            End If
            If (detectItem IsNot Nothing) Then

                FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2.RelationThumbnaiItem = detectItem.ItemImage
                FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2.Base64RelationThumbnaiItem = detectItem.Base64DetectItem
                FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1CoordinateX = detectItem.ItemCoordinateX
                FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1CoordinateY = detectItem.ItemCoordinateY
                FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1Height = detectItem.ItemHeight
                FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2.Vehicle1Width = detectItem.ItemWidth
                FilterPluginVM.SetAttributeThumbnailItem(FilterPluginVM.RelationThumbnailParam.RelationThumbnailItem2)
            End If
            ' Reopens the popup because OnSelectPhoto had marked it closed.
            If (Not CType(DataContext, VehicleSearchViewModel).IsOpenVehiclePopup) Then
                OpenVehicleSearchPopUp()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the same upload flow as clicking the border; the handler does not read its event
    ''' args, so Nothing is passed.
    ''' </summary>
    Private Sub PhotoPeopleWatchlist_Click(sender As Object, e As RoutedEventArgs)
        Border_PreviewMouseLeftButtonUp(sender, Nothing)
    End Sub
#End Region

End Class
