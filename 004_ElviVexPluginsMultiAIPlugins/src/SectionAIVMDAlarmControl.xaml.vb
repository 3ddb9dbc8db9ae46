' Code-behind for a WPF control whose popup lists AIVMD alarm filter items beside a border and
' draws a highlight rectangle aligned with that border. Opening the popup turns on the view
' model's filter, recomputes the popup and rectangle placement, raises events for the host, and
' focuses the list. Closing by button or Escape returns focus to the opener button. Removing items
' goes through the view model, and disposing the control disposes the view model.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports ElviVex.Plugins.FaceMatching.Common.Constant
Imports ElviVex.Plugins.FaceMatching.Common.Type
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports ElviVex.Plugins.MultiAIPlugins.Utilities

Public Class SectionAIVMDAlarmControl
    Implements IDisposable

    ''' <summary>
    ''' The flag is True when the popup opens and False when the mouse leaves it.
    ''' </summary>
    Public Event OnHandleUpdateBorderBrushColor(isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    Public Event OnHandleUpdateMaginScrollViewer()

#Region "AIVMD Event"

    Private Sub AIVMDPopupButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnHandleUpdateMaginScrollViewer()
        ' The check uses the exact type, so a subclass of the view model would not match.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(SectionAIVMDAlarmViewModel) Then
            With CType(Me.DataContext, SectionAIVMDAlarmViewModel)
                If Not .IsOnFilter Then
                    .IsOnFilter = True
                End If
            End With
        End If

        ' Placement is set before IsOpen so the popup opens already in position.
        DrawingRectangleBorder()

        RaiseEvent OnHandleUpdateBorderBrushColor(True, FilterSearchItemType.AIVMDAlarmEvent)
        AIVMDAlaramEventPopup.IsOpen = True
        ltbAIVMDAlarm.Focus()
    End Sub

    Public Sub RefreshFilterBorder()
        DrawingRectangleBorder()
    End Sub

    ''' <summary>
    ''' Works in device-independent units by dividing screen coordinates by the DPI scale. For
    ''' example, Top 300 at DpiScaleY 1.5 gives 200; with MinHeight 30 and popup Height 400, popupY
    ''' = 200 + 30 - 200 = 30.
    ''' </summary>
    Private Sub DrawingRectangleBorder()
        ' Forces a layout pass so the absolute placement read next reflects current bounds.
        BorderAIVMDAlarmEventParent.InvalidateMeasure()
        BorderAIVMDAlarmEventParent.InvalidateArrange()
        BorderAIVMDAlarmEventParent.InvalidateVisual()
        BorderAIVMDAlarmEventParent.UpdateLayout()

        Dim parentsRect As Rect = Utilities.GetAbsolutePlacement(BorderAIVMDAlarmEventParent, True)
        Dim scale As DpiScale = VisualTreeHelper.GetDpi(BorderAIVMDAlarmEventParent)
        Dim displayMagnification As Double = 1
        Plugin.PluginSDK.GetDisplayMagnification(displayMagnification)
        Dim popupY As Double = ((parentsRect.Top / scale.DpiScaleY) + BorderAIVMDAlarmEventParent.MinHeight) - (AIVMDAlaramEventPopup.Height / 2)

        ' Clamps the popup so it never starts above the top of the screen.
        If popupY < 0 Then
            popupY = 0
        End If
        AIVMDAlaramEventPopup.VerticalOffset = popupY
        ' The popup starts at the border's right edge, minus 2 so the two overlap slightly.
        AIVMDAlaramEventPopup.HorizontalOffset = (parentsRect.Left / scale.DpiScaleX) + parentsRect.Width - 2

        Dim adjustHeightPopup As Double = 0
        ' Measures how far the scaled popup would extend past the primary screen height. For
        ' example, popupY 700, Height 400, magnification 1 and a screen height of 1000 give 100.
        If (popupY + (AIVMDAlaramEventPopup.Height * displayMagnification)) >= SystemParameters.PrimaryScreenHeight Then
            adjustHeightPopup = (popupY + (AIVMDAlaramEventPopup.Height * displayMagnification)) - SystemParameters.PrimaryScreenHeight
        End If

        Dim otherHeightAdjust = 2
        ' Gives the parent's top relative to the popup's top, inset by 2 and pushed down by any
        ' overflow, then divided by the magnification.
        Dim yStartRectange As Double = ((parentsRect.Top / scale.DpiScaleY) - AIVMDAlaramEventPopup.VerticalOffset) + otherHeightAdjust + adjustHeightPopup
        BorderCommon.Margin = New Thickness(0, yStartRectange / displayMagnification, 0, 0)
        ' Shrinks the rectangle by the 2-unit inset at both top and bottom.
        BorderCommon.Height = (parentsRect.Height / displayMagnification) - (otherHeightAdjust * 2)
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        AIVMDAlaramEventPopup.IsOpen = False
        AIVMDAlarmButtonPopup.Focus()
    End Sub

    Private Sub AIVMDPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            AIVMDAlaramEventPopup.IsOpen = False
            AIVMDAlarmButtonPopup.Focus()
        End If
    End Sub

    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(SectionAIVMDAlarmViewModel) Then
            Dim closeItemSelectButton As Button = CType(sender, Button)
            If closeItemSelectButton IsNot Nothing Then
                Dim itemSelected As FilterDataItem = CType(closeItemSelectButton.DataContext, FilterDataItem)
                If itemSelected IsNot Nothing Then
                    CType(Me.DataContext, SectionAIVMDAlarmViewModel).RemoveFilterDataItem(itemSelected)
                    ' Once the list is empty, focus moves back to the opener button.
                    If CType(Me.DataContext, SectionAIVMDAlarmViewModel).FilterDataAlarmList Is Nothing OrElse CType(Me.DataContext, SectionAIVMDAlarmViewModel).FilterDataAlarmList.Count = 0 Then
                        AIVMDAlarmButtonPopup.Focus()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub AIVMDPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, FilterSearchItemType.AIVMDAlarmEvent)
    End Sub

#End Region

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Guards against repeated Dispose calls.
        If Not Me._DisposedValue Then
            If disposing Then
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(SectionAIVMDAlarmViewModel) Then
                    CType(Me.DataContext, SectionAIVMDAlarmViewModel).Dispose()
                    ' Clearing DataContext detaches the bindings from the disposed view model.
                    Me.DataContext = Nothing
                End If
            End If
            Me._DisposedValue = True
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
