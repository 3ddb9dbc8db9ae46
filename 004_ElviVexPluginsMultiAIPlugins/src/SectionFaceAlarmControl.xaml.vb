' Hosts the face-alarm filter section and drives a popup that filters either by registered
' watchlist faces or by alarm category type, working on a SectionFaceAlarmViewModel taken from
' DataContext. Tab clicks set the view model's display flags and selected tab, recolour the two
' tab buttons and call OpenFaceFilterPopup. That method resets the search conditions, sizes the
' popup for the active tab, positions it through UpdateBorderBushColor and opens it. Host code
' learns of these steps through two events: one raised before placement, one raised as the popup
' opens or the mouse leaves it. Dispose hands disposal on to the view model and detaches it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports ElviVex.Plugins.FaceMatching.Common

Partial Public Class SectionFaceAlarmControl : Inherits System.Windows.Controls.UserControl : Implements IDisposable

    ''' <summary>
    ''' Raised with True just before the face filter popup opens and with False when the mouse
    ''' leaves it, in both cases with the FaceSearch item type, so a host can toggle its filter
    ''' border.
    ''' </summary>
    Public Delegate Sub OnHandleUpdateBorderBrushColorEventHandler(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    Public Event OnHandleUpdateBorderBrushColor As OnHandleUpdateBorderBrushColorEventHandler

    ''' <summary>
    ''' Raised first in every OpenFaceFilterPopup call, before the DataContext check and before any
    ''' placement is measured.
    ''' </summary>
    Public Delegate Sub OnHandleUpdateMaginScrollViewerEventHandler()
    Public Event OnHandleUpdateMaginScrollViewer As OnHandleUpdateMaginScrollViewerEventHandler

    Public Sub New()
        InitializeComponent()
        ' Sizes the registered-face list for the EventMonitor workspace before any popup is shown.
        FaceRegisteredControl.SetWidthFaceRegisteredList(Constants.PluginWorkspaceType.EventMonitor)

        ' Starts with the watchlist button in the "#4DA69A" brush and the category button in
        ' white, the same pair TabFaceWatchlist_Click sets.
        btnFaceWatchlist.Foreground = New BrushConverter().ConvertFrom("#4DA69A")
        btnFaceCategory.Foreground = New BrushConverter().ConvertFrom("#FFFFFF")
    End Sub

    ''' <summary>
    ''' Public hook for hosts to recompute the popup's size and position, for example after their
    ''' own layout has moved.
    ''' </summary>
    Public Sub RefreshFilterBorder()
        Call UpdateBorderBushColor()
    End Sub

    Private Sub ClearWatchlistItemSelect_Click(sender As Object, e As RoutedEventArgs)
        ' The type test is an exact match, so a DataContext of a derived view model type is
        ' ignored here and in the other handlers.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
            CType(Me.DataContext, SectionFaceAlarmViewModel).ClearImageWatchlist()
        End If
    End Sub

    ''' <summary>
    ''' Opens the filter popup for whichever tab is already selected. Failures are logged and not
    ''' rethrown.
    ''' </summary>
    Private Sub FaceDetectionPopupButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Call OpenFaceFilterPopup()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        ' Closes the image context menu so it does not stay open over the filter popup.
        If CtxImageSectionFace.IsOpen Then
            CtxImageSectionFace.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Switches to the watchlist tab: shows face pictures, hides categories, swaps the button
    ''' colours and reopens the popup with a fresh search.
    ''' </summary>
    Private Sub TabFaceWatchlist_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
                With CType(Me.DataContext, SectionFaceAlarmViewModel)
                    .IsDisplayFacePicture = True
                    .IsDisplayFaceCategory = False
                    .SelectedFaceAlarmTab = SectionFaceAlarmTab.WatchlistAlarmTab

                    btnFaceWatchlist.Foreground = New BrushConverter().ConvertFrom("#4DA69A")
                    btnFaceCategory.Foreground = New BrushConverter().ConvertFrom("#FFFFFF")

                    OpenFaceFilterPopup()
                End With
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the watchlist handler for the category tab, which the view model records as
    ''' GeneralAlarmTab.
    ''' </summary>
    Private Sub TabFaceCategory_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
                With CType(Me.DataContext, SectionFaceAlarmViewModel)
                    .IsDisplayFacePicture = False
                    .IsDisplayFaceCategory = True
                    .SelectedFaceAlarmTab = SectionFaceAlarmTab.GeneralAlarmTab

                    btnFaceWatchlist.Foreground = New BrushConverter().ConvertFrom("#FFFFFF")
                    btnFaceCategory.Foreground = New BrushConverter().ConvertFrom("#4DA69A")

                    OpenFaceFilterPopup()
                End With
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Resets and opens the face filter popup. Any exception is logged, so a failure part-way can
    ''' leave the popup closed.
    ''' </summary>
    Private Sub OpenFaceFilterPopup()
        Try
            RaiseEvent OnHandleUpdateMaginScrollViewer()

            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
                Dim _viewModel As SectionFaceAlarmViewModel = CType(Me.DataContext, SectionFaceAlarmViewModel)
                If Not _viewModel.IsOnFilter Then
                    _viewModel.IsOnFilter = True
                End If
                If _viewModel.ConditionSearchModel IsNot Nothing Then
                    ' Applies a negative bottom margin to the clear-search area, then drops all
                    ' previous conditions and registered-face results, so each opening starts
                    ' empty.
                    _viewModel.ConditionSearchModel.ClearSearchMargin = New Thickness(0, 0, 0, -46)
                    _viewModel.ConditionSearchModel.ClearConditionSearch()
                    If _viewModel.ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
                        _viewModel.ConditionSearchModel.FaceRegisteredList.Clear()
                    End If
                End If

                Select Case _viewModel.SelectedFaceAlarmTab
                    Case SectionFaceAlarmTab.WatchlistAlarmTab
                        ' NaN means Auto in WPF, so the width fits its content; the height is
                        ' overwritten to 463 in UpdateBorderBushColor a few steps later.
                        FaceDetectionPopup.Width = Double.NaN
                        FaceDetectionPopup.Height = Double.NaN
                        _viewModel.IsBodyContentWatchlist = True
                        _viewModel.IsBodyContentCategoryType = False
                        lblTitle.Text = String.Format("{0}{1}{2}", My.Resources.DisplayTextRefineFilter, Environment.NewLine, My.Resources.SearchWatchlistText)

                        If _viewModel.ConditionSearchModel IsNot Nothing Then
                            ' Runs a search with both flags False, binds the registered-face
                            ' control to the search model, refreshes categories and then triggers
                            ' that control's search.
                            _viewModel.ConditionSearchModel.FaceRegisteredSearchResult(False, False)
                            FaceRegisteredControl.DataContext = _viewModel.ConditionSearchModel
                            _viewModel.ConditionSearchModel.RefreshFaceCategoryList()
                            FaceRegisteredControl.SearchFaceRegistered(True)
                        End If
                    Case SectionFaceAlarmTab.GeneralAlarmTab
                        _viewModel.IsBodyContentWatchlist = False
                        _viewModel.IsBodyContentCategoryType = True
                        ' A fixed size for the category list; UpdateBorderBushColor sets the same
                        ' 230 height again.
                        FaceDetectionPopup.Width = 258
                        FaceDetectionPopup.Height = 230
                        lblTitle.Text = String.Format("{0}{1}{2}", My.Resources.DisplayTextRefineFilter, Environment.NewLine, My.Resources.DisplayTextCategoryTypeFaceAlarmEvent)
                End Select

                ' Must run after the IsBodyContent flags are set, because the popup height is
                ' chosen from IsBodyContentCategoryType.
                UpdateBorderBushColor()

                RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.FaceSearch)
                FaceDetectionPopup.IsOpen = True
                ' Focus goes to the first-name box on the watchlist tab and to the close button on
                ' the category tab.
                If _viewModel.IsBodyContentWatchlist Then
                    FaceRegisteredControl.txtFirstName.Focus()
                Else
                    btnClosePopup.Focus()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes the popup and places it beside BorderFaceRegisteredParent, then sizes BorderCommon so
    ''' it lines up with that parent.
    ''' </summary>
    Private Sub UpdateBorderBushColor()
        If Me.DataContext IsNot Nothing Then
            Dim _viewModel As SectionFaceAlarmViewModel = CType(Me.DataContext, SectionFaceAlarmViewModel)

            ' Forces a layout pass so the absolute rectangle read next reflects current sizes.
            BorderFaceRegisteredParent.InvalidateMeasure()
            BorderFaceRegisteredParent.InvalidateArrange()
            BorderFaceRegisteredParent.InvalidateVisual()
            BorderFaceRegisteredParent.UpdateLayout()
            Dim _rect As Rect = Utilities.GetAbsolutePlacement((BorderFaceRegisteredParent), True)

            ' Screen coordinates are divided by the DPI scale to turn them into device-independent
            ' units.
            Dim _dpi As DpiScale = VisualTreeHelper.GetDpi(BorderFaceRegisteredParent)

            Dim _magnification As Double = 1.0
            ' Stays 1.0 unless the SDK call sets another value.
            Plugin.PluginSDK.GetDisplayMagnification(_magnification)

            ' 463 for the watchlist body and 230 for the category body. The inner list is 110 or
            ' 80 shorter, depending on the tab.
            Dim _popupHeight As Double = 463
            If CType(Me.DataContext, SectionFaceAlarmViewModel).IsBodyContentCategoryType Then
                _popupHeight = 230
            End If

            FaceDetectionPopup.Height = _popupHeight
            svFaceRegisteredControl.Height = _popupHeight
            If _viewModel.SelectedFaceAlarmTab = SectionFaceAlarmTab.WatchlistAlarmTab Then
                FaceCategoryList.Height = FaceDetectionPopup.Height - 110
            Else
                FaceCategoryList.Height = FaceDetectionPopup.Height - 80
            End If

            ' Example: Top 300, DpiScaleY 1.25, MinHeight 40, height 463 gives 240 + 40 − 185.2 +
            ' 85 = 179.8. A negative result is clamped to 0.
            Dim _offsetY As Double = _rect.Top / _dpi.DpiScaleY + BorderFaceRegisteredParent.MinHeight - FaceDetectionPopup.Height / 2.5 + 85
            If _offsetY < 0 Then
                _offsetY = 0
            End If
            Dim _marginLine As Integer = 2
            FaceDetectionPopup.VerticalOffset = _offsetY
            ' Example: Left 100, DpiScaleX 1.25, Width 200 gives 80 + 200 − 4 + 3 = 279, just
            ' right of the parent border.
            FaceDetectionPopup.HorizontalOffset = _rect.Left / _dpi.DpiScaleX + _rect.Width - _marginLine * 2 + 3
            Dim _awayFromBottomHeight As Double = 0
            ' Example: offset 700, height 463, magnification 1.0 on a 1080 screen gives 1163 −
            ' 1080 = 83 px past the bottom, which is added to the BorderCommon margin below.
            If _offsetY + FaceDetectionPopup.Height * _magnification >= SystemParameters.PrimaryScreenHeight Then
                _awayFromBottomHeight = _offsetY + FaceDetectionPopup.Height * _magnification - SystemParameters.PrimaryScreenHeight
            End If
            ' Example: with 240 − 179.8 + 2 + 0 = 62.2, BorderCommon's top margin is 62.2 divided
            ' by the magnification.
            Dim marginBorderCommon As Double = _rect.Top / _dpi.DpiScaleY - FaceDetectionPopup.VerticalOffset + _marginLine + _awayFromBottomHeight
            BorderCommon.Margin = New Thickness(0, marginBorderCommon / _magnification, 0, 0)
            ' Example: parent height 50 at magnification 1.0 gives 50 − 4 = 46, trimming two
            ' margin lines top and bottom.
            BorderCommon.Height = _rect.Height / _magnification - _marginLine * 2
        End If
    End Sub

    ''' <summary>
    ''' Closes the popup and returns focus to the filter button that opens it.
    ''' </summary>
    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        FaceDetectionPopup.IsOpen = False
        FaceAlarmButtonPopup.Focus()
    End Sub

    ''' <summary>
    ''' Escape behaves like the close button.
    ''' </summary>
    Private Sub FaceDetectionPopup_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then
            FaceDetectionPopup.IsOpen = False
            FaceAlarmButtonPopup.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Cancels any running registered-face search and tells the host to turn off the filter border,
    ''' even when no view model is attached.
    ''' </summary>
    Private Sub FaceDetectionPopup_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
            CType(Me.DataContext, SectionFaceAlarmViewModel).CancelProcessingSearch()
        End If
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.FaceSearch)
    End Sub

    ''' <summary>
    ''' The clicked button's DataContext is the filter item to remove.
    ''' </summary>
    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
            Dim _closeButton As Button = CType(sender, Button)
            If _closeButton IsNot Nothing Then
                Dim _itemSelect As FilterDataItem = _closeButton.DataContext
                If _itemSelect IsNot Nothing Then
                    CType(Me.DataContext, SectionFaceAlarmViewModel).RemoveFilterDataItem(_itemSelect)

                    ' When no filter items remain, focus goes back to the filter button.
                    If CType(Me.DataContext, SectionFaceAlarmViewModel).FilterDataAlarmList Is Nothing OrElse CType(Me.DataContext, SectionFaceAlarmViewModel).FilterDataAlarmList.Count = 0 Then
                        FaceAlarmButtonPopup.Focus()
                    End If
                End If
            End If
        End If
    End Sub

#Region "IDisposable"

    ''' <summary>
    ''' Set once the first Dispose call finishes, so repeated calls do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only explicit disposal touches the view model. Clearing DataContext afterwards makes the
        ' handlers' type checks fail, so they stop acting.
        If Not Me._DisposedValue Then
            If disposing Then
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionFaceAlarmViewModel) Then
                    CType(Me.DataContext, SectionFaceAlarmViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has already released what this control owns.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
