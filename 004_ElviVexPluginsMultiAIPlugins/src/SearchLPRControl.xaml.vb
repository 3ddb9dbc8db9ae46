' WPF code-behind for a licence-plate search filter that opens a popup beside its filter border. A
' click on the filter button, or a click in the section that forwards to it, refreshes the
' view-model settings and raises OnHandleLoadBorderBrush. It then positions and sizes the popup,
' opens it and focuses the plate textbox. Sizing starts from a base height chosen by six
' attribute-visibility flags and two show flags, then SetPopupHeightAttributeSettings shrinks or
' grows it by how many attributes are hidden. The other handlers close the popup, clear filters or
' track the mouse, and act only when DataContext is exactly an LPRSearchViewModel.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Disposal only records that it happened; no resources are released.
''' </summary>
Public Class SearchLPRControl : Implements IDisposable
    ''' <summary>
    ''' Set once by Dispose(Boolean); repeated Dispose calls find it already True and do nothing
    ''' more.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Raised with True just before the popup opens and with False when the mouse leaves the popup;
    ''' this control always passes LPRSearch.
    ''' </summary>
    Public Event OnHandleLoadBorderBrush(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' The view-model refresh calls come first so that the visibility and show flags read below are
    ''' current. The base height is 584, or 674 when all six attributes are visible and both state
    ''' and vehicle model are shown, or 629 when exactly one of those two is shown.
    ''' </summary>
    Private Sub LPRFilterButton_Click(sender As Object, e As RoutedEventArgs)

        Dim popupHeight = 584

        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(LPRSearchViewModel) Then
            Dim lprVM = CType(Me.DataContext, LPRSearchViewModel)
            lprVM.CheckLPREventFilterStatus()
            lprVM.LPRParam.GetLPRAttributeSetting()

            ' True only when every one of the six IsVisible flags is set; any hidden attribute
            ' keeps the base height at 584.
            Dim isBaseAttribute = lprVM.LPRParam.IsVisibleCountry AndAlso lprVM.LPRParam.IsVisibleDirection _
                AndAlso lprVM.LPRParam.IsVisibleSpeed AndAlso lprVM.LPRParam.IsVisibleVehicleType AndAlso lprVM.LPRParam.IsVisibleVehicleColor _
                AndAlso lprVM.LPRParam.IsVisibleBrandModel

            If lprVM.LPRParam IsNot Nothing Then
                If isBaseAttribute Then
                    If lprVM.LPRParam.IsShowState AndAlso
                        lprVM.LPRParam.IsShowVehicleModel Then
                        popupHeight = 674
                    ElseIf lprVM.LPRParam.IsShowState OrElse
                        lprVM.LPRParam.IsShowVehicleModel Then
                        popupHeight = 629
                    End If
                End If
            End If
        End If
        ' DrawingRectangleBorder recomputes and overwrites this height, so this value stays only
        ' when the border has not been laid out yet.
        LPRFilterPopup.Height = popupHeight
        DrawingRectangleBorder()
        ' Raised before IsOpen is set, so listeners see the open state first.
        RaiseEvent OnHandleLoadBorderBrush(True, Constants.FilterSearchItemType.LPRSearch)
        LPRFilterPopup.IsOpen = True
        ' Focus to textbox License plate
        txtLicensePlate.Focus()

    End Sub

    ''' <summary>
    ''' Raising ClickEvent on the button runs the same Click handlers a real button press would, so
    ''' a click anywhere in the section opens the popup.
    ''' </summary>
    Private Sub SectionLPR_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        LPRFilterButton.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
    End Sub

    ''' <summary>
    ''' Public entry point for callers outside the control that need the popup and common border
    ''' realigned.
    ''' </summary>
    Public Sub RefreshFilterBorer()
        DrawingRectangleBorder()
    End Sub

    ''' <summary>
    ''' Places the popup beside LPRFilterBorder, about centred on it vertically, and lines
    ''' BorderCommon up with the border inside the popup. The popup height logic here repeats the
    ''' click handler but tolerates a missing view model.
    ''' </summary>
    Public Sub DrawingRectangleBorder()
        ' The invalidations followed by UpdateLayout force a synchronous layout pass, so
        ' ActualHeight and placement read below reflect the current layout.
        LPRFilterBorder.InvalidateMeasure()
        LPRFilterBorder.InvalidateArrange()
        LPRFilterBorder.InvalidateVisual()
        LPRFilterBorder.UpdateLayout()

        ' A border that has not been measured yet has zero height, and then nothing is moved or
        ' resized.
        If LPRFilterBorder.ActualHeight > 0 Then
            Dim positionFilterBorder As Rect = Utilities.GetAbsolutePlacement(LPRFilterBorder, True)

            Dim screens As New List(Of CustomScreen)
            Utilities.GetCurrenScreen(screens)
            Dim dip As DpiScale = VisualTreeHelper.GetDpi(LPRFilterBorder)

            Dim scale = Utilities.GetScale()

            'PopupHeight
            Dim lprVM = TryCast(Me.DataContext, LPRSearchViewModel)
            Dim isBaseAttribute = lprVM IsNot Nothing AndAlso lprVM.LPRParam.IsVisibleCountry AndAlso lprVM.LPRParam.IsVisibleDirection _
                AndAlso lprVM.LPRParam.IsVisibleSpeed AndAlso lprVM.LPRParam.IsVisibleVehicleType AndAlso lprVM.LPRParam.IsVisibleVehicleColor _
                AndAlso lprVM.LPRParam.IsVisibleBrandModel

            Dim popupHeight = 584

            If lprVM IsNot Nothing AndAlso lprVM.LPRParam IsNot Nothing Then
                If isBaseAttribute Then
                    If lprVM.LPRParam.IsShowState AndAlso
                        lprVM.LPRParam.IsShowVehicleModel Then
                        popupHeight = 674
                    ElseIf lprVM.LPRParam.IsShowState OrElse
                       lprVM.LPRParam.IsShowVehicleModel Then
                        popupHeight = 629
                    End If
                End If
            End If
            ' The base height is adjusted for the number of hidden attributes before it is used in
            ' the offset math below.
            LPRFilterPopup.Height = SetPopupHeightAttributeSettings(popupHeight)

            ' The border top is divided by the DPI scale, then the border's MinHeight is added and
            ' half the popup height and 30 are taken off. Example: top 900 at DpiScaleY 1.5 gives
            ' 600, plus MinHeight 40, minus 292 for a 584 popup, minus 30, which is 318. A
            ' negative result is clamped to 0 so the popup never starts above the top.
            Dim vOffset As Double = positionFilterBorder.Top / dip.DpiScaleY + LPRFilterBorder.MinHeight - LPRFilterPopup.Height / 2 - 30
            If vOffset < 0 Then
                vOffset = 0
            End If
            LPRFilterPopup.VerticalOffset = vOffset
            ' The popup starts at the border's right edge, pulled back by one so the two edges
            ' overlap.
            LPRFilterPopup.HorizontalOffset = positionFilterBorder.Left / dip.DpiScaleX + positionFilterBorder.Width - 1

            'add margin for border
            Dim VerticalMargin As Double = 0
            ' When the scaled popup bottom reaches the primary screen height, the overflow is kept
            ' for the border margin. Example: 318 + 584 × 1 = 902 against a screen of 864 gives a
            ' VerticalMargin of 38.
            If vOffset + LPRFilterPopup.Height * scale >= SystemParameters.PrimaryScreenHeight Then
                VerticalMargin = vOffset + LPRFilterPopup.Height * scale - SystemParameters.PrimaryScreenHeight
            End If

            'position common filter border
            Dim borderMargin As Double = 2
            ' Distance from the popup top down to the border top, plus the 2-unit inset and any
            ' overflow; assigning the Double to an Integer rounds it.
            Dim iMargin As Integer = positionFilterBorder.Top / dip.DpiScaleY - LPRFilterPopup.VerticalOffset + borderMargin + VerticalMargin
            ' The margin is divided by the same scale used above, so the common border sits level
            ' with LPRFilterBorder inside the popup.
            BorderCommon.Margin = New Thickness(0, iMargin / scale, 0, 0) '  margin scale
            ' Height matches the border's scaled height, less the 2-unit inset at top and bottom.
            BorderCommon.Height = positionFilterBorder.Height / scale - (borderMargin * 2) 'scale height of borderPosition

        End If
    End Sub

    ''' <summary>
    ''' Counts how many of the six attributes are hidden and adds 30 to the caller's variable
    ''' (passed ByRef) when at most one is hidden. A DataContext of another type makes CType throw;
    ''' the exception is logged and the offset is returned unchanged.
    ''' </summary>
    Private Function SetPopupVerticalOffsetAttributeSettings(ByRef popupVerticalOffset As Double) As Double
        Try
            Dim vm = CType(Me.DataContext, LPRSearchViewModel)
            If vm IsNot Nothing Then
                Dim invisibleAttributeCount = 0
                If Not vm.LPRParam.IsVisibleCountry Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleDirection Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleVehicleType Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleVehicleColor Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleSpeed Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleBrandModel Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If invisibleAttributeCount <= 1 Then
                    popupVerticalOffset = popupVerticalOffset + 30
                End If

            End If
            Return popupVerticalOffset
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return popupVerticalOffset
    End Function

    ''' <summary>
    ''' Adjusts the base height by the number of hidden attributes, whether state and vehicle model
    ''' rows show, and whether vehicle type is visible. Example, Speed hidden with both rows shown
    ''' and vehicle type visible: base 584 becomes 584 + 40 + 20 = 644, then 644 − 40 + 10 = 614.
    ''' </summary>
    Private Function SetPopupHeightAttributeSettings(ByVal popupHeight As Double) As Double
        Try
            Dim popupHeightTemp = popupHeight
            Dim vm = CType(Me.DataContext, LPRSearchViewModel)
            If vm IsNot Nothing Then

                Dim vehicleAttributeTop As Double = 0
                Dim vehicleAttributeHeight As Double = 40
                Dim invisibleAttributeCount As Integer = 0

                ' The state row counts only when country is visible, and the model row only when
                ' brand/model is visible.
                Dim isStateAttributeVisible = vm.LPRParam.IsVisibleCountry AndAlso vm.LPRParam.IsShowState
                Dim isVehicleModelAttributeVisible = vm.LPRParam.IsVisibleBrandModel AndAlso
                    vm.LPRParam.IsShowVehicleModel

                If Not vm.LPRParam.IsVisibleCountry Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleDirection Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleVehicleType Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleVehicleColor Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleSpeed Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                If Not vm.LPRParam.IsVisibleBrandModel Then
                    invisibleAttributeCount = invisibleAttributeCount + 1
                End If

                ' Zero hidden returns the base unchanged. Example for two hidden, Country and
                ' Speed, with the model row shown and vehicle type visible: 584 − 80 + 20 = 524,
                ' then + 30 = 554.
                Select Case invisibleAttributeCount
                    Case 0
                        Return popupHeight
                    Case 1
                        If isStateAttributeVisible AndAlso
                            isVehicleModelAttributeVisible Then
                            popupHeightTemp = popupHeight + vehicleAttributeHeight + 20
                        ElseIf isStateAttributeVisible OrElse
                            isVehicleModelAttributeVisible Then
                            popupHeightTemp = popupHeight + 20
                        End If
                        If vm.LPRParam.IsVisibleVehicleType Then
                            popupHeightTemp = popupHeightTemp - vehicleAttributeHeight + 10
                        End If
                        ' For one hidden attribute that is vehicle type itself, with no extra
                        ' rows: 584 − 80 = 504.
                        If Not vm.LPRParam.IsVisibleVehicleType Then
                            popupHeightTemp = popupHeightTemp - vehicleAttributeHeight * 2
                        End If
                    Case 2
                        If isStateAttributeVisible AndAlso
                            isVehicleModelAttributeVisible Then
                            popupHeightTemp = popupHeight - vehicleAttributeHeight + 20
                        ElseIf isStateAttributeVisible OrElse
                            isVehicleModelAttributeVisible Then
                            popupHeightTemp = popupHeight - vehicleAttributeHeight * 2 + 20
                        Else
                            popupHeightTemp = popupHeight - (vehicleAttributeHeight * 3) + 10
                        End If
                        If vm.LPRParam.IsVisibleVehicleType Then
                            popupHeightTemp = popupHeightTemp + 30
                        End If
                        If Not vm.LPRParam.IsVisibleVehicleType Then
                            popupHeightTemp = popupHeightTemp - vehicleAttributeHeight
                        End If
                    ' Three to six hidden. A top reduction grows by 40 per hidden attribute and by
                    ' 100 more when vehicle type is hidden. Example, four hidden with vehicle type
                    ' among them and no rows: 4 × 40 − 20 + 100 = 240, giving 584 − 240 + 20 =
                    ' 364.
                    Case Else
                        If isStateAttributeVisible AndAlso
                            isVehicleModelAttributeVisible Then
                            vehicleAttributeTop = (invisibleAttributeCount - 1.5) * vehicleAttributeHeight - 20
                        ElseIf isStateAttributeVisible OrElse
                            isVehicleModelAttributeVisible Then
                            vehicleAttributeTop = (invisibleAttributeCount - 1) * vehicleAttributeHeight - 20
                        Else
                            vehicleAttributeTop = invisibleAttributeCount * vehicleAttributeHeight - 20
                        End If
                        If Not vm.LPRParam.IsVisibleVehicleType Then
                            vehicleAttributeTop = vehicleAttributeTop + vehicleAttributeHeight * 2.5
                        End If
                        ' If the reduction is at least the base height, the base is returned
                        ' unchanged rather than a height of zero or less.
                        If vehicleAttributeTop < popupHeight Then
                            popupHeightTemp = popupHeight - vehicleAttributeTop + 20
                        End If
                End Select
                Return popupHeightTemp
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        ' Reached when the view model is missing or an exception was logged; the base height is
        ' used as is.
        Return popupHeight
    End Function
    ''' <summary>
    ''' Escape closes the popup and moves focus back to the filter button so keyboard users keep
    ''' their place.
    ''' </summary>
    Private Sub LPREventPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            LPRFilterPopup.IsOpen = False
            LPRFilterButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Only notifies listeners with False; the popup itself stays open.
    ''' </summary>
    Private Sub LPREventPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleLoadBorderBrush(False, Constants.FilterSearchItemType.LPRSearch)
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        LPRFilterPopup.IsOpen = False
        LPRFilterButton.Focus()
    End Sub

    ''' <summary>
    ''' Removes one filter entry. The clicked button's DataContext must be a FilterDataItem, which
    ''' is handed to ClearFeatureItemSelected.
    ''' </summary>
    Private Sub CloseLPRFilterData_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(LPRSearchViewModel) Then
            Dim clickedButton = CType(sender, Button)
            If clickedButton IsNot Nothing AndAlso clickedButton.DataContext IsNot Nothing And TypeOf (clickedButton.DataContext) Is FilterDataItem Then
                Dim filterItem = CType(clickedButton.DataContext, FilterDataItem)
                If filterItem IsNot Nothing Then
                    CType(Me.DataContext, LPRSearchViewModel).ClearFeatureItemSelected(filterItem)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears every filter at once through the view model's reset.
    ''' </summary>
    Private Sub btnClearAllFilter_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(LPRSearchViewModel) Then
            CType(Me.DataContext, LPRSearchViewModel).ResetValueToDefault(True)
        End If
    End Sub

    ''' <summary>
    ''' Sets the view model's IsMouseEnter flag while the pointer is over the filter area; the
    ''' MouseLeave handler below clears it.
    ''' </summary>
    Private Sub LPRFilter_MouseEnter(sender As Object, e As MouseEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(LPRSearchViewModel) Then
            CType(Me.DataContext, LPRSearchViewModel).IsMouseEnter = True
        End If
    End Sub

    Private Sub LPRFilter_MouseLeave(sender As Object, e As MouseEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(LPRSearchViewModel) Then
            CType(Me.DataContext, LPRSearchViewModel).IsMouseEnter = False
        End If
    End Sub

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the flag changes here, so the disposing argument has no effect.
        If Not _DisposedValue Then
            _DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
