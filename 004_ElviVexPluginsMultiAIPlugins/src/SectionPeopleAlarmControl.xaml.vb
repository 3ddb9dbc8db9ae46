' Opens a people-detection filter popup beside a button and lines up a highlight border inside the
' popup with that button. A click turns on the view model's filter, recomputes the popup offsets
' and the border from the button's screen placement, raises events for the host's scroll margin
' and border color, then opens the popup and focuses its list. Escape, the close button and
' removing the last filter item return focus to the button. Dispose disposes the view model once
' and clears the data context.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Public Class SectionPeopleAlarmControl : Inherits UserControl : Implements IDisposable
    Public Event OnHandleUpdateBorderBrushColor(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    Public Event OnHandleUpdateMaginScrollViewer()
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub PeopleDetectionButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnHandleUpdateMaginScrollViewer()
        ' The type test is an exact match, so a subclass of the view model is skipped here and in
        ' the other handlers.
        If DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(SectionPeopleAlarmViewModel) Then
            If Not DirectCast(DataContext, SectionPeopleAlarmViewModel).IsOnFilter Then
                DirectCast(DataContext, SectionPeopleAlarmViewModel).IsOnFilter = True
            End If
        End If
        DrawingRectangleBorder()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.PeopleSearch)
        PeopleDetectionPopup.IsOpen = True
        ' Leaves 100 units of the popup's height for content other than the list.
        ltbPeople.MaxHeight = PeopleDetectionPopup.Height - 100
        ltbPeople.Focus()
    End Sub
    Public Sub RefreshFilterBorder()
        DrawingRectangleBorder()
    End Sub
    Private Sub DrawingRectangleBorder()
        ' Forcing a layout pass first makes the placement read below reflect the element's current
        ' size and position.
        BorderPeopleDetectParent.InvalidateMeasure()
        BorderPeopleDetectParent.InvalidateArrange()
        BorderPeopleDetectParent.InvalidateVisual()
        BorderPeopleDetectParent.UpdateLayout()

        Dim placement = Utilities.GetAbsolutePlacement(BorderPeopleDetectParent, True)
        Dim dpiInfo = VisualTreeHelper.GetDpi(BorderPeopleDetectParent)

        Dim factor As Double = 1
        Call Plugin.PluginSDK.GetDisplayMagnification(factor)

        ' Top of the button in device-independent units, plus its MinHeight, minus half the popup
        ' height, plus 30, clamped at 0. Example: top 300 at DPI scale 1.5 gives 200; with
        ' MinHeight 40 and popup height 400, v = 200 + 40 - 200 + 30 = 70.
        Dim v As Double = (placement.Top / dpiInfo.DpiScaleY) + BorderPeopleDetectParent.MinHeight - (PeopleDetectionPopup.Height / 2) + 30
        If v < 0 Then
            v = 0
        End If
        PeopleDetectionPopup.VerticalOffset = v
        PeopleDetectionPopup.HorizontalOffset = placement.Left / dpiInfo.DpiScaleX + placement.Width - 2
        Dim popupSceenScale As Double = 0
        ' When the magnified popup would reach past the primary screen's bottom, the overshoot is
        ' added to the border's top margin.
        If v + PeopleDetectionPopup.Height * factor >= SystemParameters.PrimaryScreenHeight Then
            popupSceenScale = (v + PeopleDetectionPopup.Height * factor) - SystemParameters.PrimaryScreenHeight
        End If
        Dim additionMargin As Integer = 2
        ' Continuing the example with no overshoot: 200 - 70 + 2 + 0 = 132, which is then divided
        ' by the display magnification factor.
        Dim topMargin As Double = (placement.Top / dpiInfo.DpiScaleY) - PeopleDetectionPopup.VerticalOffset + additionMargin + popupSceenScale
        BorderCommon.Margin = New Thickness(0, topMargin / factor, 0, 0)
        ' The additional margin is taken off both top and bottom, so the border is 4 shorter than
        ' the scaled button height.
        BorderCommon.Height = placement.Height / factor - additionMargin * 2
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        PeopleDetectionPopup.IsOpen = False
        PeopleAlarmButtonPopup.Focus()
    End Sub

    Private Sub PeopleDetectionPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            PeopleDetectionPopup.IsOpen = False
            PeopleAlarmButtonPopup.Focus()
        End If
    End Sub

    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(SectionPeopleAlarmViewModel) Then
            Dim ctrl = DirectCast(sender, Button)
            If ctrl IsNot Nothing Then
                Dim dataSourceItem As FilterDataItem = DirectCast(ctrl.DataContext, FilterDataItem)
                If dataSourceItem IsNot Nothing Then
                    Dim objDataContext = DirectCast(DataContext, SectionPeopleAlarmViewModel)
                    objDataContext.RemoveFilterDataItem(dataSourceItem)
                    ' Once no filter items remain, focus goes back to the button.
                    If objDataContext.FilterDataAlarmList Is Nothing OrElse objDataContext.FilterDataAlarmList.Count = 0 Then
                        PeopleAlarmButtonPopup.Focus()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub PeopleDetectionPopup_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.PeopleSearch)
    End Sub
#Region "IDisposable Support"
    Private _Dispsoed As Boolean
    ' To detect redundant calls
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing.
        If Not _Dispsoed Then
            If disposing Then
                If DataContext IsNot Nothing AndAlso DataContext.[GetType]() Is GetType(SectionPeopleAlarmViewModel) Then
                    DirectCast(DataContext, SectionPeopleAlarmViewModel).Dispose()
                    DataContext = Nothing
                End If
            End If
            _Dispsoed = True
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
