' Code-behind for a face search filter popup with two tabs: a watchlist search (tab 0) and a
' search by face picture (tab 1), chosen through FaceSearchViewModel.SelectedSearchFaceTab. Tab
' clicks and the popup button all lead to OpenFaceFilterPopup, which resets the search state and
' prepares the chosen tab's content. It then calls UpdateBorderBushColor to size and place the
' popup before opening it. On the picture tab a NewRegistrationViewModel detects faces in a chosen
' file, and OK copies the selected face into FaceParam.FaceMatchingItem1. Most handlers act only
' when DataContext is exactly FaceSearchViewModel, while a few act only for
' SectionFaceAlarmViewModel.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Public Class SearchFaceControl
    Implements IDisposable
    Delegate Sub OnHandleGetRenderPositionScreenEventHandler(ByRef rect As Rect)
    Public Event OnHandleGetRenderPositionScreen As OnHandleGetRenderPositionScreenEventHandler

    ''' <summary>
    ''' Raised with True and FilterSearchItemType.FaceSearch just before the popup opens, and with
    ''' False when the mouse leaves the popup, so a listener can track whether the popup is open.
    ''' </summary>
    Delegate Sub OnHandleUpdateBorderBrushColorEventHandler(isOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
    Public Event OnHandleUpdateBorderBrushColor As OnHandleUpdateBorderBrushColorEventHandler

    Public Sub New()
        InitializeComponent()
        ' Starts with the watchlist button in the highlight colour and the picture button in
        ' white, matching tab 0, which is the state TabFaceWatchlist_Click sets.
        btnFaceWatchlist.Foreground = New BrushConverter().ConvertFrom("#4DA69A")
        btnFacePicture.Foreground = New BrushConverter().ConvertFrom("#FFFFFF")
        SectionSearchFaceControl.SetWidthFaceRegisteredList(Constants.PluginWorkspaceType.RecordingFaceSearch)
    End Sub

    Private Sub ClearSearchFaceItemSelect_Click(sender As Object, e As RoutedEventArgs)
        ' GetType comparison is an exact match, so a DataContext of a derived type or of
        ' SectionFaceAlarmViewModel makes the click do nothing.
        If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(FaceSearchViewModel) Then
            Dim sectionFaceSearchVm = CType(DataContext, FaceSearchViewModel)
            sectionFaceSearchVm.ClearImageWatchlist
        End If
    End Sub

    Private Sub TabFaceWatchlist_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(FaceSearchViewModel) Then
            Dim sectionFaceSearchVm = CType(DataContext, FaceSearchViewModel)
            ' The tab index must be set before OpenFaceFilterPopup, because its Select Case reads
            ' this value to choose the content to build.
            sectionFaceSearchVm.SelectedSearchFaceTab = 0
            btnFaceWatchlist.Foreground = New BrushConverter().ConvertFrom("#4DA69A")
            btnFacePicture.Foreground = New BrushConverter().ConvertFrom("#FFFFFF")
            OpenFaceFilterPopup
        End If
    End Sub

    Private Sub TabFacePicture_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(FaceSearchViewModel) Then
            Dim sectionFaceSearchVm = CType(DataContext, FaceSearchViewModel)
            ' Index 1 selects the picture branch in OpenFaceFilterPopup, which builds a fresh
            ' registration view model on every click.
            sectionFaceSearchVm.SelectedSearchFaceTab = 1
            btnFaceWatchlist.Foreground = New BrushConverter().ConvertFrom("#FFFFFF")
            btnFacePicture.Foreground = New BrushConverter().ConvertFrom("#4DA69A")
            OpenFaceFilterPopup
        End If
    End Sub

    Private Sub SearchFacePopupButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        OpenFaceFilterPopup()
    End Sub

    Private Sub OpenFaceFilterPopup()
        ' Closes the CtxFaceSearch context menu first so it does not stay open on top of the
        ' popup.
        If CtxFaceSearch.IsOpen Then
            CtxFaceSearch.IsOpen = False
        End If

        Try
            If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(FaceSearchViewModel) Then
                Dim sectionFaceSearchVm As FaceSearchViewModel = CType(DataContext, FaceSearchViewModel)

                If Not sectionFaceSearchVm.IsOnFilterItem Then
                    sectionFaceSearchVm.IsOnFilterItem = True
                End If

                ' Clears earlier conditions and the registered face list, so every opening starts
                ' from an empty watchlist search.
                If sectionFaceSearchVm.ConditionSearchModel IsNot Nothing Then
                    sectionFaceSearchVm.ConditionSearchModel.ClearConditionSearch()
                    sectionFaceSearchVm.ConditionSearchModel.ClearFaceRegistrationData()
                    If sectionFaceSearchVm.ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
                        sectionFaceSearchVm.ConditionSearchModel.FaceRegisteredList.Clear()
                    End If

                End If

                ' Only 0 and 1 are handled; any other value leaves both body flags and the title
                ' unchanged.
                Select Case sectionFaceSearchVm.SelectedSearchFaceTab
                    Case 0
                        sectionFaceSearchVm.IsBodyContentWatchlist = True
                        sectionFaceSearchVm.IsBodyContentFacePicture = False
                        lblTitle.Text = $"{My.Resources.Resources.DisplayTextRefineFilter}{Environment.NewLine}{My.Resources.Resources.SearchWatchlistText}"
                        ' For the watchlist tab, the condition model becomes the inner section's
                        ' DataContext only after FaceRegisteredSearchResult has run on it, and the
                        ' search is then started with SearchFaceRegistered.
                        sectionFaceSearchVm.ConditionSearchModel.FaceRegisteredSearchResult(False, True)
                        SectionSearchFaceControl.DataContext = sectionFaceSearchVm.ConditionSearchModel
                        SectionSearchFaceControl.SearchFaceRegistered(True)
                    Case 1
                        sectionFaceSearchVm.IsBodyContentWatchlist = False
                        sectionFaceSearchVm.IsBodyContentFacePicture = True
                        sectionFaceSearchVm.ClearConditionSearch()
                        ' The old registration view model releases its image control before it is
                        ' replaced, so the new one can bind imageCanvas and faceRecTangle without
                        ' the previous image staying attached.
                        If sectionFaceSearchVm.RegistrationViewModel IsNot Nothing Then
                            sectionFaceSearchVm.RegistrationViewModel.ClearImageControl()
                        End If
                        sectionFaceSearchVm.RegistrationViewModel = New NewRegistrationViewModel(Constants.SystemTypeDetect.Face)
                        sectionFaceSearchVm.RegistrationViewModel.SetImageControl(imageCanvas, faceRecTangle)
                        lblTitle.Text = $"{My.Resources.Resources.DisplayTextRefineFilter}"
                End Select

                ' Must come after the body flags are set, because the popup height chosen there
                ' depends on IsBodyContentFacePicture and on the registration view model's state.
                UpdateBorderBushColor()
                sectionFaceSearchVm.ConditionSearchModel.RefreshFaceCategoryList()
                RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.FaceSearch)
                ' Opening happens after the offsets are computed, so the popup appears at its
                ' final position.
                SearchFacePopup.IsOpen = True

                If DataContext IsNot Nothing AndAlso DataContext.GetType = GetType(FaceSearchViewModel) Then
                    ' Only the watchlist tab has a first name box to focus; the picture tab leaves
                    ' focus where it is.
                    If sectionFaceSearchVm.IsBodyContentWatchlist Then
                        SectionSearchFaceControl.txtFirstName.Focus()
                    End If
                End If

            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Public Sub UpdateBorderBushColor()
        Try
            ' Forces a synchronous layout pass so that GetAbsolutePlacement reads the border's
            ' current bounds, not stale ones.
            BorderSearchFaceParent.InvalidateMeasure()
            BorderSearchFaceParent.InvalidateArrange()
            BorderSearchFaceParent.InvalidateVisual()
            BorderSearchFaceParent.UpdateLayout()

            Dim locationFromScreen As Rect = Utilities.GetAbsolutePlacement(BorderSearchFaceParent, True)
            Dim dpiSystem As DpiScale = VisualTreeHelper.GetDpi(BorderSearchFaceParent)
            Dim magnification As Double = 1.0
            Plugin.PluginSDK.GetDisplayMagnification(magnification)
            ' Default height for the watchlist tab. On the picture tab the later checks override
            ' earlier ones, so the last true condition wins. For example, an image list shown
            ' together with the pixel message gives 790, and detecting while no suitable face was
            ' found gives 660.
            Dim SearchFacePopupHeight As Double = 463
            If DataContext IsNot Nothing Then
                If DataContext.GetType() = GetType(FaceSearchViewModel) Then
                    Dim sectionFaceSearchVm = CType(DataContext, FaceSearchViewModel)
                    If sectionFaceSearchVm.IsBodyContentFacePicture Then
                        If sectionFaceSearchVm.RegistrationViewModel.IsShowImageList() Then
                            SearchFacePopupHeight = 760
                        Else
                            SearchFacePopupHeight = 650
                        End If

                        If sectionFaceSearchVm.RegistrationViewModel.IsGettingFaceDetect() Then
                            SearchFacePopupHeight = 680
                        End If

                        If sectionFaceSearchVm.RegistrationViewModel.IsNoSuitableWasDetected Then
                            SearchFacePopupHeight = 660
                        End If

                        If sectionFaceSearchVm.RegistrationViewModel.IsVisibleNotMeetRecommendedPixelMessages Then
                            SearchFacePopupHeight = 790
                        End If
                    End If
                End If
            End If

            SearchFacePopup.Height = SearchFacePopupHeight

            ' Converts the border's screen top from pixels to device-independent units, adds its
            ' MinHeight and lifts the popup by 40% of its height, clamped at 0. Example: top 288
            ' px at scale 1.5 gives 192; with MinHeight 40 that is 232; a 650 high popup subtracts
            ' 260, giving -28, which becomes 0.
            Dim popUpOffset As Double = locationFromScreen.Top / dpiSystem.DpiScaleY + BorderSearchFaceParent.MinHeight - SearchFacePopup.Height / 2.5
            If popUpOffset < 0 Then
                popUpOffset = 0
            End If

            Dim errorHeightOffset As Double = 2

            SearchFacePopup.VerticalOffset = popUpOffset
            ' Puts the popup's left edge at the border's right edge in device-independent units,
            ' pulled back 4 units so the two overlap slightly.
            SearchFacePopup.HorizontalOffset = locationFromScreen.Left / dpiSystem.DpiScaleX + locationFromScreen.Width - errorHeightOffset * 2

            Dim screenHeightOverflow As Double = 0.0
            ' Measures how far the magnified popup would run past the primary screen's bottom.
            ' Example: offset 400, height 760 and magnification 1 reach 1160 on a 1080 high
            ' screen, giving an overflow of 80.
            If popUpOffset + SearchFacePopup.Height * magnification >= SystemParameters.PrimaryScreenHeight Then
                screenHeightOverflow = popUpOffset + SearchFacePopup.Height * magnification - SystemParameters.PrimaryScreenHeight
            End If

            ' Distance from the popup's top down to the anchoring border, plus 2, plus any
            ' overflow, so BorderCommon lines up with the border even when the popup cannot extend
            ' below the screen. Convert.ToInt32 rounds to the nearest integer before the
            ' magnification is divided out.
            Dim top As Integer = Convert.ToInt32(locationFromScreen.Top / dpiSystem.DpiScaleY - SearchFacePopup.VerticalOffset + errorHeightOffset + screenHeightOverflow)
            BorderCommon.Margin = New Thickness(0.0, top / magnification, 0.0, 0.0)
            ' BorderCommon matches the anchoring border's height, scaled back by the display
            ' magnification and trimmed by 2 at each end.
            BorderCommon.Height = locationFromScreen.Height / magnification - errorHeightOffset * 2
        Catch ex As Exception
            Logger.WriteException(ex , System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub CloseSearchFacePopupButton_Click(sender As Object, e As RoutedEventArgs)
        SearchFacePopup.IsOpen = False
        ' Returning focus to the popup button keeps keyboard focus from being lost when the popup
        ' closes.
        SearchFaceButtonPopup.Focus()
    End Sub

    Private Sub SearchFacePopup_KeyDown(sender As Object, e As  Input.KeyEventArgs)
        If e.Key = Key.Escape Then
            SearchFacePopup.IsOpen = False
            SearchFaceButtonPopup.Focus()
        End If
    End Sub

    Private Sub SearchFacePopup_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Only a SectionFaceAlarmViewModel context has a pending search to cancel; the closed
        ' notification is raised for any context.
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
            Dim controlViewModel As SectionFaceAlarmViewModel = CType(DataContext, SectionFaceAlarmViewModel)
            controlViewModel.CancelProcessingSearch
        End If

        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.FaceSearch)
    End Sub

    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
                ' The clicked close button's DataContext is the FilterDataItem to remove. A sender
                ' that is not a Button throws here, and the catch below logs the exception.
                Dim closeButton As Button = CType(sender, Button)
                If closeButton IsNot Nothing Then
                    Dim filterItemDataChoose As FilterDataItem = CType(closeButton.DataContext, FilterDataItem)
                    If filterItemDataChoose IsNot Nothing Then
                        CType(DataContext, SectionFaceAlarmViewModel).RemoveFilterDataItem(filterItemDataChoose)
                        ' Once the last filter item is gone, the removed button has no neighbour
                        ' to take focus, so focus moves to the popup button.
                        If CType(DataContext, SectionFaceAlarmViewModel).FilterDataAlarmList Is Nothing OrElse
                            CType(DataContext, SectionFaceAlarmViewModel).FilterDataAlarmList.Count = 0 Then
                            SearchFaceButtonPopup.Focus()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub CancelClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SearchFacePopup.IsOpen = False
    End Sub

    Private Sub OKClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(FaceSearchViewModel) Then
                ' With a FaceSearchViewModel context the popup closes only after a detected face
                ' has been selected and copied. Without a selection it stays open, and any other
                ' context just closes it.
                Dim registrationViewModel As NewRegistrationViewModel = CType(DataContext, FaceSearchViewModel).RegistrationViewModel
                If registrationViewModel IsNot Nothing Then
                    Dim faceItemSelected As BaseDetectItem = registrationViewModel.DetectItemSelected

                    If faceItemSelected IsNot Nothing Then
                        Dim faceSearchItem1 = CType(DataContext, FaceSearchViewModel).FaceParam.FaceMatchingItem1
                        ' Marks the first matching item as an image search, not a matching list
                        ' search, and copies the face's size, position, image and Base64 data from
                        ' the selected detection.
                        faceSearchItem1.IsSearchByImage = True
                        faceSearchItem1.IsSearchByMachingListId = False
                        faceSearchItem1.FaceWidth = faceItemSelected.ItemWidth
                        faceSearchItem1.FaceHeight = faceItemSelected.ItemHeight
                        faceSearchItem1.FaceCoordinatX = faceItemSelected.ItemCoordinateX
                        faceSearchItem1.FaceCoordinatY = faceItemSelected.ItemCoordinateY
                        faceSearchItem1.FaceImageItem = faceItemSelected.ItemImage
                        faceSearchItem1.Base64FaceImageItem = faceItemSelected.Base64DetectItem

                        SearchFacePopup.IsOpen = False
                    End If
                End If
            Else
                SearchFacePopup.IsOpen = False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub SuitableExampleClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Only one example window is opened at a time. The popup is hidden while it shows and
        ' reopened by OnSuitablExampleClosing.
        If Not Utilities.IsWindowActivated(Of SuitablExampleControl)() Then
            SearchFacePopup.IsOpen = False
            Dim exampleWindow As New SuitablExampleControl()
            AddHandler exampleWindow.Closing, AddressOf OnSuitablExampleClosing
            Utilities.OpenWindowDialog(exampleWindow)
        End If
    End Sub

    Private Sub OnSuitablExampleClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Re-enables hit testing on the main window and brings the popup back when the example
        ' window closes.
        Application.Current.MainWindow.IsHitTestVisible = True
        If Not SearchFacePopup.IsOpen Then
            SearchFacePopup.IsOpen = True
        End If
    End Sub

    Private Sub Image_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' The picker starts at C:\. On OK the popup is reopened if it closed while the dialog
            ' was showing, then face detection starts on the chosen file. A context other than
            ' FaceSearchViewModel throws at the cast and is logged.
            Using openDialog As New Forms.OpenFileDialog()
                openDialog.InitialDirectory = "C:\"
                openDialog.Filter = "Image Files (*.bmp;*.jpg;*.jpeg,*.png)|*.BMP;*.JPG;*.JPEG;*.PNG"
                Dim resultDiaglog As System.Windows.Forms.DialogResult = openDialog.ShowDialog()
                If resultDiaglog = Forms.DialogResult.OK Then
                    If Not SearchFacePopup.IsOpen Then
                        SearchFacePopup.IsOpen = True
                    End If
                    If CType(Me.DataContext, FaceSearchViewModel).RegistrationViewModel IsNot Nothing Then
                        CType(Me.DataContext, FaceSearchViewModel).RegistrationViewModel.BeginDetectFace(openDialog.FileName)
                    End If
                End If
            End Using

        Catch ex As Exception
            Logger.WriteException(ex,System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub RotateImage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing Then
                Dim registrationViewModel As NewRegistrationViewModel = CType(Me.DataContext, FaceSearchViewModel).RegistrationViewModel
                ' Rotation needs a loaded preview image; without one the click does nothing.
                If registrationViewModel IsNot Nothing AndAlso registrationViewModel.PreviewImage IsNot Nothing Then
                    registrationViewModel.RotateImage()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex,System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Only digits are accepted, and the text as it would read with the new character typed in place
    ''' of the selection must not exceed 100. Example: "10" plus "5" typed at the end gives 105 and is
    ''' rejected, while "9" plus "9" passes.
    ''' An empty box or an unparsable result skips the range check.
    ''' </summary>
    Private Sub TextBox_PreviewTextInput(sender As Object, e As Input.TextCompositionEventArgs)
        Dim inputTextBox As TextBox = CType(sender, TextBox)

        Dim invalidToNumber As Boolean = False
        If Not String.IsNullOrWhiteSpace(e.Text) AndAlso
           Not String.IsNullOrWhiteSpace(inputTextBox.Text) Then
            Dim oldValue As Integer
            ' TryParse leaves the value at 0 when the text cannot be parsed, so such input passes
            ' the limit test.
            Integer.TryParse(Utilities.GetTextAfterInput(inputTextBox, e.Text), oldValue)
            invalidToNumber = IIf(oldValue <= 100, False, True)
        End If
        ' Setting Handled to True cancels the character. Any non-digit rejects it whatever the
        ' range result, because Or evaluates both sides.
        e.Handled = Regex.IsMatch(e.Text, "[^0-9]+") Or invalidToNumber
    End Sub

    Private Sub ArrowUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetSimilarityValue(True)
    End Sub

    Private Sub ArrowDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SetSimilarityValue(False)
    End Sub

    ''' <summary>
    ''' Steps the similarity by one and keeps it within 0 to 100. Example: "100" stepped up gives
    ''' 101, which is discarded, so the value stays 100. An empty similarity string is left
    ''' unchanged.
    ''' </summary>
    Public Sub SetSimilarityValue(ByVal isUpValue As Boolean)
        If Not String.IsNullOrEmpty(CType(Me.DataContext, FaceSearchViewModel).Similarity) Then
            Dim similarityValue As Integer = IIf(isUpValue, CInt(CType(Me.DataContext, FaceSearchViewModel).Similarity) + 1, CInt(CType(Me.DataContext, FaceSearchViewModel).Similarity) - 1)
            If similarityValue >= 0 AndAlso similarityValue <= 100 Then
                CType(Me.DataContext, FaceSearchViewModel).Similarity = similarityValue
            End If
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first call, so later Dispose calls do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _DisposedValue Then
            If (disposing) Then
                ' Only a SectionFaceAlarmViewModel context is disposed and detached; a
                ' FaceSearchViewModel context is left as it is.
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(SectionFaceAlarmViewModel) Then
                    CType(Me.DataContext, SectionFaceAlarmViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub ToggleButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' IsChecked is a nullable Boolean. An indeterminate state makes the condition Nothing,
        ' which the If treats as False, so only an explicit unchecked state resets.
        Dim theToggleButton As ToggleButton = CType(sender, ToggleButton)

        If Not theToggleButton.IsChecked Then
            ' Unchecking resets the selection to index 0 and replaces FaceMatchingItem1 with a new
            ' FaceSearchItem, dropping any face OKClicked copied in.
            CType(Me.DataContext, FaceSearchViewModel).SelectedIndex = 0
            CType(Me.DataContext, FaceSearchViewModel).FaceParam.FaceMatchingItem1 = New FaceSearchItem()
        End If
    End Sub

    Private Sub Label_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' When this label shows or hides, the popup's content has changed, so the height branch
        ' and the offsets are worked out again.
        UpdateBorderBushColor
    End Sub
End Class
