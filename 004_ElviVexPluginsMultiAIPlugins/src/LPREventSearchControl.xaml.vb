' Code-behind for a license-plate event filter: a button opens a popup beside the control's
' border, and the popup's buttons pass clear, apply and remove-item actions to the
' LPREventSearchViewModel in DataContext. Each handler tests that DataContext is exactly that
' view-model type, so any other type, including a derived one, makes the handler do nothing.
' OnHandleUpdateBorderBrushColor tells a listener when the popup opens (True) and when the mouse
' leaves it (False). DrawingRectangleBorder runs before the popup opens, so the popup offsets and
' the highlight border match the current layout.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ElviVex.Plugins.FaceMatching.Common

Public Class LPREventSearchControl
    Implements IDisposable

    ''' <summary>
    ''' isOpenPopup is True when the popup is being opened and False when the mouse leaves it;
    ''' filterControl identifies this control as the LPREvent filter.
    ''' </summary>
    Public Event OnHandleUpdateBorderBrushColor(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    Private _DisposedValue As Boolean ' To detect redundant calls

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub LPREventButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Update License Plate Event Control isOnFilter value
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(LPREventSearchViewModel) Then
            CType(DataContext, LPREventSearchViewModel).CheckLPREventFilterStatus()
        End If
        Call DrawingRectangleBorder()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.LPREvent)
        LPREventPopup.IsOpen = True
        ' Moving focus into the popup lets keyboard input such as Escape reach its content.
        PlateGroup.Focus()
    End Sub

    ''' <summary>
    ''' Public so a host can reposition the popup and border after its own layout changes.
    ''' </summary>
    Public Sub RefreshFilterBorer()
        Call DrawingRectangleBorder()
    End Sub

    ''' <summary>
    ''' Forces a synchronous layout pass first so the placement read below reflects the border's
    ''' current position and size.
    ''' </summary>
    Private Sub DrawingRectangleBorder()
        LPREventBorder.InvalidateMeasure()
        LPREventBorder.InvalidateArrange()
        LPREventBorder.InvalidateVisual()
        LPREventBorder.UpdateLayout()

        ' Its Top, Right and Height drive every offset computed below.
        Dim buttonRect = Utilities.GetAbsolutePlacement(LPREventBorder, True)

        ' Open Popup window at right top corner from button
        Dim top = buttonRect.Top - 35 - LPREventBorder.MinHeight
        Dim screen = ElviVex.Plugins.FaceMatching.Common.Utilities.GetScreenFrom(Application.Current.MainWindow)
        ' This value is negative when the popup would extend past the bottom of the screen.
        Dim availableHeight = screen.Bounds.Height - top - Me.LPREventPopup.Height
        ' Example: with screen height 1080, top 900 and popup height 300, 1200 > 1080, so the
        ' offset is 900 + (1080 - 900 - 300) = 780, which puts the popup's bottom on the screen's
        ' bottom edge; otherwise top is used unchanged.
        Me.LPREventPopup.VerticalOffset = IIf((top + Me.LPREventPopup.Height > screen.Bounds.Height), (top + availableHeight), top)
        ' The popup starts one pixel left of the border's right edge, so the two overlap slightly.
        Me.LPREventPopup.HorizontalOffset = buttonRect.Right - 1

        ' Drawing border color around LPR
        Dim marginTop As Integer = 2  'FILTER_BUTTON_MARGIN
        ' Distance from the popup top down to the button top, plus the margin; for example, button
        ' top 500 and offset 465 give 37.
        Dim margin1 = (buttonRect.Top - Me.LPREventPopup.VerticalOffset) + marginTop
        Me.BorderCommon.Margin = New Thickness(0, margin1, 0, 0)
        ' Shrinks the highlight by the margin at top and bottom; for example, a 40-high button
        ' gives 36.
        Me.BorderCommon.Height = buttonRect.Height - marginTop * 2

    End Sub

    Private Sub LPREventPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            LPREventPopup.IsOpen = False
            LPREventButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Only reports the change to listeners; the popup stays open.
    ''' </summary>
    Private Sub LPREventPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.LPREvent)
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        LPREventPopup.IsOpen = False
        LPREventButton.Focus()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(LPREventSearchViewModel) Then
            CType(DataContext, LPREventSearchViewModel).ClearLPRFilterData()
        End If
    End Sub

    ''' <summary>
    ''' The popup closes only when ApplyLPRFilterData returns True; otherwise it stays open with the
    ''' entered values.
    ''' </summary>
    Private Sub ApplyButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(LPREventSearchViewModel) Then
            If CType(DataContext, LPREventSearchViewModel).ApplyLPRFilterData Then
                ' Close filter popup
                LPREventPopup.IsOpen = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the single filter item whose button was clicked; that item comes from the button's
    ''' own DataContext.
    ''' </summary>
    Private Sub CloseLPRFilterData_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(LPREventSearchViewModel) Then
            Dim selectedButton As Button = CType(sender, Button)
            If selectedButton IsNot Nothing AndAlso selectedButton.DataContext IsNot Nothing And TypeOf selectedButton.DataContext Is FilterDataItem Then
                Dim selectedItem As FilterDataItem = CType(selectedButton.DataContext, FilterDataItem)
                If selectedItem IsNot Nothing Then
                    CType(DataContext, LPREventSearchViewModel).CloseLPRDataFilter(selectedItem)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only records that disposal happened; nothing is released here.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
