' Drives the filter popup for other alarm events. Clicking the open button notifies listeners,
' switches on the view model's filter, places the popup beside the parent border, and moves focus
' into the list. Placement reads the border's absolute position and converts it using the DPI
' scale and the display magnification. It then sets the popup offsets and fits an inner border so
' that it lines up with the parent. Escape or the close button shuts the popup and returns focus
' to the open button.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class SectionOtherAlarmControl
    Inherits UserControl
    Implements IDisposable

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub OtherPopupButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent OnHandleUpdateMaginScrollViewer()

        ' The type match is exact, so a subclass of the view model is skipped. The filter flag is
        ' only ever switched on here.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionOtherAlarmViewModel) Then
            Dim viewModel As SectionOtherAlarmViewModel = CType(Me.DataContext, SectionOtherAlarmViewModel)
            If viewModel.IsOnFilter = False Then
                viewModel.IsOnFilter = True
            End If
        End If

        ' Placement runs before IsOpen is set, so the popup appears at the computed offsets.
        DrawingRectangleBorder()

        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.OtherAlarmEvent)
        Me.OtherAlarmEventPopup.IsOpen = True

        ltbOther.Focus()
    End Sub

    Public Event OnHandleUpdateBorderBrushColor(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    Public Event OnHandleUpdateMaginScrollViewer()

    Private Sub DrawingRectangleBorder()
        ' Forcing a layout pass makes the position read below reflect the current layout.
        Me.BorderOtherAlarmEventParent.InvalidateMeasure()
        Me.BorderOtherAlarmEventParent.InvalidateArrange()
        Me.BorderOtherAlarmEventParent.InvalidateVisual()
        Me.BorderOtherAlarmEventParent.UpdateLayout()
        Dim location As Rect = Utilities.GetAbsolutePlacement(Me.BorderOtherAlarmEventParent, True)
        Dim dpi As DpiScale = VisualTreeHelper.GetDpi(Me.BorderOtherAlarmEventParent)
        Dim magnification As Double = 1.0
        Plugin.PluginSDK.GetDisplayMagnification(magnification)

        ' Converts the device-pixel top to DPI-independent units and lifts the popup 88 above it,
        ' clamped at 0. For example, a top of 200 at scale 1.5 gives 133.3 - 88 = 45.3, while a
        ' top of 100 goes negative and becomes 0.
        Dim offsetTopOfPopup As Double = (location.Top / dpi.DpiScaleY) - 88
        If offsetTopOfPopup < 0 Then offsetTopOfPopup = 0

        Me.OtherAlarmEventPopup.VerticalOffset = offsetTopOfPopup
        Me.OtherAlarmEventPopup.HorizontalOffset = (location.Left / dpi.DpiScaleX) + location.Width - 2

        Dim spaceOverChange As Double = 0
        ' This is the popup's bottom edge after magnification. Any overshoot past the primary
        ' screen height is kept; for example, 600 + 300 × 1.25 = 975 on a 900-high screen leaves
        ' 75.
        Dim heightOfPopup As Double = offsetTopOfPopup + (Me.OtherAlarmEventPopup.Height * magnification)
        If heightOfPopup >= SystemParameters.PrimaryScreenHeight Then
            spaceOverChange = heightOfPopup - SystemParameters.PrimaryScreenHeight
        End If

        Dim border As Integer = 2
        ' When the offset was not clamped, this equals 88 + 2 plus the overshoot. Dividing by the
        ' magnification lets the inner border line up after scaling.
        Dim topBorder As Double = (location.Top / dpi.DpiScaleY) - Me.OtherAlarmEventPopup.VerticalOffset + border + spaceOverChange
        Me.BorderCommon.Margin = New Thickness(0, topBorder / magnification, 0, 0)
        ' Matches the parent's height minus 2 at the top and at the bottom.
        Me.BorderCommon.Height = (location.Height / magnification) - (border * 2)
    End Sub


    ''' <summary>
    ''' Re-runs placement without opening the popup or raising any event.
    ''' </summary>
    Public Sub RefreshFilterBorder()
        DrawingRectangleBorder()
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        Me.OtherAlarmEventPopup.IsOpen = False
        Me.OtherAlarmButtonPopup.Focus()
    End Sub

    ''' <summary>
    ''' Leaving the popup tells listeners to drop the highlight; the popup itself stays open.
    ''' </summary>
    Private Sub OtherPopup_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.OtherAlarmEvent)
    End Sub


    Private Sub OtherPopup_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Escape Then
            Me.OtherAlarmEventPopup.IsOpen = False
            Me.OtherAlarmButtonPopup.Focus()
        End If
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            ' Only a DataContext that is exactly the view model type is disposed and cleared; the
            ' flag is set either way.
            If disposing AndAlso Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(SectionOtherAlarmViewModel) Then
                CType(Me.DataContext, SectionOtherAlarmViewModel).Dispose()
                Me.DataContext = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
