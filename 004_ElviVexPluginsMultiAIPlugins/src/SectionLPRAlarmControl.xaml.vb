' A WPF user control that opens a popup for choosing LPR alarm filters and passes the work to a
' SectionLPRAlarmViewModel when that is its DataContext. Clicking the detection button turns
' filtering on in the view model, positions the popup and its highlight border, and raises events
' so the host can update its scroll viewer margin and border colour. It then opens the popup and
' focuses the list. Closing the popup with its button or with Escape returns focus to the alarm
' button, and disposal disposes the view model and clears the DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports ElviVex.Plugins.MultiAIPlugins.Constants

Public Class SectionLPRAlarmControl
    Inherits UserControl
    Implements IDisposable

    Private Sub LPRDetectionButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnHandleUpdateMaginScrollViewer()
        ' The exact type comparison means a subclass of the view model is ignored here and in the
        ' other handlers.
        If DataContext IsNot Nothing AndAlso DataContext.[GetType]() = GetType(SectionLPRAlarmViewModel) Then
            ' The alarm event is created only when filtering is off, so later clicks reopen the
            ' popup without creating it again.
            If ((CType(DataContext, SectionLPRAlarmViewModel)).IsOnFilter = False) Then
                CType(DataContext, SectionLPRAlarmViewModel).IsOnFilter = True
                CType(DataContext, SectionLPRAlarmViewModel).CreateLPRAlarmEvent()
            End If
        End If
        DrawingRectangleBorder()

        RaiseEvent OnHandleUpdateBorderBrushColor(True, FilterSearchItemType.VehicleSearch)

        LPRDetectionPopup.IsOpen = True

        ' The list keeps 100 units of the popup for other content; a popup height of 500 caps the
        ' list at 400.
        RegisteredLPR.MaxHeight = LPRDetectionPopup.Height - 100

        'Focus
        RegisteredLPR.Focus()
    End Sub
    Public Event OnHandleUpdateBorderBrushColor(isOpenPopup As Boolean, filterControl As FilterSearchItemType)
    Public Event OnHandleUpdateMaginScrollViewer()
    Public Sub RefreshFilterBorder()
        DrawingRectangleBorder()
    End Sub
    Private Sub DrawingRectangleBorder()
        ' Layout is forced first so that GetAbsolutePlacement reads the parent's current bounds.
        BorderVehicleDetectParent.InvalidateMeasure()
        BorderVehicleDetectParent.InvalidateArrange()
        BorderVehicleDetectParent.InvalidateVisual()
        BorderVehicleDetectParent.UpdateLayout()
        Dim positionScreen = Utilities.GetAbsolutePlacement(BorderVehicleDetectParent, True)
        Dim dpi = VisualTreeHelper.GetDpi(BorderVehicleDetectParent)
        Dim scale As Double = Utilities.GetScale()
        ' Example: a screen Top of 300 at DpiScaleY 1.5 gives 200; with MinHeight 40 and popup
        ' height 400, this is 200 + 40 - 200 + 30 = 70.
        Dim offsetV = positionScreen.Top / dpi.DpiScaleY + BorderVehicleDetectParent.MinHeight - (LPRDetectionPopup.Height / 2) + 30
        If offsetV < 0 Then
            offsetV = 0
        End If
        LPRDetectionPopup.VerticalOffset = offsetV
        ' The popup starts 2 units inside the parent's right edge, so the two overlap slightly.
        LPRDetectionPopup.HorizontalOffset = positionScreen.Left / dpi.DpiScaleX + positionScreen.Width - 2
        Dim diff = 0.0
        ' The diff is how far the scaled popup bottom extends past the primary screen height.
        If offsetV + LPRDetectionPopup.Height * scale >= SystemParameters.PrimaryScreenHeight Then
            diff = (offsetV + LPRDetectionPopup.Height * scale) - SystemParameters.PrimaryScreenHeight
        End If
        Dim borderThickness As Integer = 2
        ' The border's top is measured relative to the popup's offset and shifted by the diff; the
        ' border width is taken off both ends of the height below.
        Dim top = positionScreen.Top / dpi.DpiScaleY - LPRDetectionPopup.VerticalOffset + borderThickness + diff
        BorderCommon.Margin = New Thickness(0, top / scale, 0, 0)
        BorderCommon.Height = positionScreen.Height / scale - borderThickness * 2
    End Sub
    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        LPRDetectionPopup.IsOpen = False
        LPRAlarmButtonPopup.Focus()
    End Sub
    Private Sub LPRDetectionPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If (e.Key = Key.Escape) Then
            LPRDetectionPopup.IsOpen = False
            LPRAlarmButtonPopup.Focus()
        End If
    End Sub
    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.[GetType]() = GetType(SectionLPRAlarmViewModel) Then
            Dim btnRemove = CType(sender, Button)
            If btnRemove IsNot Nothing Then
                Dim filterData = CType(btnRemove.DataContext, FilterDataItem)
                If filterData IsNot Nothing Then
                    CType(DataContext, SectionLPRAlarmViewModel).RemoveFilterDataItem(filterData)
                    ' Once the last filter item is removed, focus moves back to the alarm button.
                    If CType(DataContext, SectionLPRAlarmViewModel).FilterDataAlarmList Is Nothing OrElse CType(DataContext, SectionLPRAlarmViewModel).FilterDataAlarmList.Count = 0 Then
                        LPRAlarmButtonPopup.Focus()
                    End If
                End If
            End If
        End If
        Return
    End Sub
    Private Sub LPRDetectionPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, FilterSearchItemType.VehicleSearch)
    End Sub
    Private Sub LPRFilter_MouseEnter(sender As Object, e As MouseEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.[GetType]() = GetType(SectionLPRAlarmViewModel) Then
            CType(DataContext, SectionLPRAlarmViewModel).IsMouseEnter = True
        End If
    End Sub
    Private Sub LPRFilter_MouseLeave(sender As Object, e As MouseEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.[GetType]() = GetType(SectionLPRAlarmViewModel) Then
            CType(DataContext, SectionLPRAlarmViewModel).IsMouseEnter = False
        End If
    End Sub
    Private Sub SectionLPR_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Releasing the left mouse button anywhere in the section raises the alarm button's Click
        ' routed event.
        LPRAlarmButtonPopup.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
    End Sub
    Private _Dispsoed As Boolean
#Region "IDisposable Support"
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing after the first one.
        If (Not _Dispsoed) Then
            If disposing Then
                If DataContext IsNot Nothing AndAlso DataContext.[GetType]() = GetType(SectionLPRAlarmViewModel) Then
                    CType(DataContext, SectionLPRAlarmViewModel).Dispose()
                    ' Clearing the DataContext makes the handlers' type checks fail afterwards, so
                    ' they never touch the disposed view model.
                    DataContext = Nothing
                End If
            End If
            _Dispsoed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
