' Code-behind for a VCA event filter: a button turns on IsOnFilter in the VCAEventSearchViewModel
' held in DataContext, positions a popup beside the section border and opens it. Buttons inside
' the popup close it or remove a single filter item through the same view-model.
' OnHandleUpdateBorderBrushColor reports True on opening and False when the mouse leaves the
' popup. Popup placement follows the LPR control's, except that the top is measured below the
' border and then raised by 90.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ElviVex.Plugins.FaceMatching.Common

Public Class VCAEventSearchControl
    Implements IDisposable

    Public Event OnHandleUpdateBorderBrushColor(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    Private _DisposedValue As Boolean ' To detect redundant calls

    Public Sub New()
        MyClass.InitializeComponent()
    End Sub

    Private Sub OpenPopupButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(VCAEventSearchViewModel) Then
            ' IsOnFilter is set only when it is False, so an existing True value is left as is.
            If Not CType(DataContext, VCAEventSearchViewModel).IsOnFilter Then
                CType(DataContext, VCAEventSearchViewModel).IsOnFilter = True
            End If
        End If

        Call DrawingRectangleBorder()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.VCAEvent)
        VCAFilter.IsOpen = True
        ' Focus moves into the popup so Escape handling applies.
        VCAListView.Focus()
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        VCAFilter.IsOpen = False
        PopupButton.Focus()
    End Sub

    Private Sub Popup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.VCAEvent)
    End Sub

    Private Sub Popup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            VCAFilter.IsOpen = False
            PopupButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The clicked button's DataContext is the item to remove from the view-model's filter data.
    ''' </summary>
    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() Is GetType(VCAEventSearchViewModel) Then
            Dim selectedButton As Button = CType(sender, Button)
            If selectedButton IsNot Nothing Then
                Dim selectedItem As FilterDataItem = CType(selectedButton.DataContext, FilterDataItem)
                If selectedItem IsNot Nothing Then
                    CType(DataContext, VCAEventSearchViewModel).CloseVCAFilterData(selectedItem)
                End If
            End If
        End If
    End Sub

    Public Sub RefreshFilterBorder()
        Call DrawingRectangleBorder()
    End Sub

    ''' <summary>
    ''' Forces a synchronous layout pass so the placement read next is current.
    ''' </summary>
    Private Sub DrawingRectangleBorder()
        VCASectionBorder.InvalidateMeasure()
        VCASectionBorder.InvalidateArrange()
        VCASectionBorder.InvalidateVisual()
        VCASectionBorder.UpdateLayout()

        Dim buttonRect = Utilities.GetAbsolutePlacement(VCASectionBorder, True)

        ' Open Popup window at right top corner from button
        Dim top = buttonRect.Top + VCASectionBorder.MinHeight
        Dim screen = ElviVex.Plugins.FaceMatching.Common.Utilities.GetScreenFrom(Application.Current.MainWindow)
        Dim availableHeight = screen.Bounds.Height - top - VCAFilter.Height
        ' The 90 is subtracted after choosing the branch. For example, screen height 1080, top 900
        ' and height 300 overflow, giving 780 - 90 = 690; top 400 does not overflow and gives 310.
        Me.VCAFilter.VerticalOffset = IIf((top + Me.VCAFilter.Height > screen.Bounds.Height), (top + availableHeight), top) - 90
        Me.VCAFilter.HorizontalOffset = buttonRect.Right - 1

        ' Drawing border color around VCA
        Dim marginTop As Integer = 2  'FILTER_BUTTON_MARGIN
        ' Aligns the highlight border with the section border's top inside the popup, two pixels
        ' lower.
        Dim margin1 = (buttonRect.Top - Me.VCAFilter.VerticalOffset) + marginTop
        Me.BorderCommon.Margin = New Thickness(0, margin1, 0, 0)
        Me.BorderCommon.Height = buttonRect.Height - marginTop * 2

    End Sub

    ''' <summary>
    ''' Only sets the flag; no resources are released.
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
