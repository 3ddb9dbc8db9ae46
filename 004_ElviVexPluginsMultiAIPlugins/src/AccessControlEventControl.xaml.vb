' Hosts a filter button that opens a popup listing access control filter items, and keeps that
' popup placed beside the button's border. A click turns filtering on in the bound
' AccessControlFilterViewModel, lays out the popup, notifies listeners through
' OnHandleUpdateBorderBrushColor and moves focus into the list. Closing by button or Escape
' returns focus to the opening button. Each view model access first checks that DataContext is
' exactly that type, so a subclass or any other type is left untouched. Dispose takes care of
' disposing the view model and detaches it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ElviVex.PluginSDK

Public Class AccessControlEventControl : Implements IDisposable

#Region "private variables"
    Private _DisposedValue As Boolean
#End Region

    ''' <summary>
    ''' Raised with True when the popup opens and with False when the mouse leaves it, so the host
    ''' can restyle the border for the given filter type.
    ''' </summary>
    Public Event OnHandleUpdateBorderBrushColor(isOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub AccessControlPopupButton_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(AccessControlFilterViewModel) Then
            If Not CType(Me.DataContext, AccessControlFilterViewModel).IsOnFilter Then
                CType(Me.DataContext, AccessControlFilterViewModel).IsOnFilter = True
            End If
        End If

        ' Offsets are set before IsOpen so the popup opens already placed beside the button.
        DrawingRectangleBorder()

        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.AccessControlEvent)
        AccessControlEventPopup.IsOpen = True

        Me.listViewAccessControl.Focus()
    End Sub

    ''' <summary>
    ''' Lets the owner re-place the popup and its inner border, for example after the layout around
    ''' the button has changed.
    ''' </summary>
    Public Sub RefreshFilterBorder()
        DrawingRectangleBorder()
    End Sub

    Private Sub DrawingRectangleBorder()
        Dim heightPopup As Double
        Dim rectangle As Rect
        Dim y As Double
        Dim screen As System.Windows.Forms.Screen

        ' Forces a layout pass so GetAbsolutePlacement reads the border's current bounds rather
        ' than stale ones.
        Me.BorderAccessControlEventParent.InvalidateMeasure()
        Me.BorderAccessControlEventParent.InvalidateArrange()
        Me.BorderAccessControlEventParent.InvalidateVisual()
        Me.BorderAccessControlEventParent.UpdateLayout()

        rectangle = Utilities.GetAbsolutePlacement(Me.BorderAccessControlEventParent, True)
        y = rectangle.Top - Me.BorderAccessControlEventParent.MinHeight
        screen = ASM300VideoPlayer.GetScreenFrom(System.Windows.Application.Current.MainWindow)
        heightPopup = screen.Bounds.Height - y - Me.AccessControlEventPopup.Height

        ' If the popup would run past the screen bottom, it is pinned to the bottom edge. With a
        ' screen of 1080, y of 900 and a popup of 300, heightPopup is -120 and the offset is 780.
        ' Otherwise it opens at y.
        Me.AccessControlEventPopup.VerticalOffset = IIf((y + Me.AccessControlEventPopup.Height > screen.Bounds.Height), y + heightPopup, y)
        ' Starts one unit left of the border's right edge, so the popup overlaps it by one.
        Me.AccessControlEventPopup.HorizontalOffset = rectangle.Right - 1

        Dim gap As Integer = 2
        ' Aligns BorderCommon with the button inside the popup, inset by gap at top and bottom. If
        ' rectangle.Top is 950 and the offset is 780, the top margin is 172.
        Dim newMarginTop As Double = rectangle.Top - Me.AccessControlEventPopup.VerticalOffset + gap
        Me.BorderCommon.Margin = New Thickness(0, newMarginTop, 0, 0)
        Me.BorderCommon.Height = rectangle.Height - (gap * 2)
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        Me.AccessControlEventPopup.IsOpen = False
        Me.AccessControlButtonPopup.Focus()
    End Sub

    Private Sub Popup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Me.AccessControlEventPopup.IsOpen = False
            Me.AccessControlButtonPopup.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Removes the item bound to the clicked close button. When no items remain, focus goes back to
    ''' the popup button.
    ''' </summary>
    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        Dim closeButton As Button
        Dim data As FilterDataItem

        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(AccessControlFilterViewModel) Then
            closeButton = CType(sender, Button)
            If closeButton IsNot Nothing Then
                data = closeButton.DataContext
                If data IsNot Nothing Then
                    CType(Me.DataContext, AccessControlFilterViewModel).ClearFilterDataItem(data)
                    If CType(Me.DataContext, AccessControlFilterViewModel).FilterDataAlarmList Is Nothing OrElse
                        CType(Me.DataContext, AccessControlFilterViewModel).FilterDataAlarmList.Count = 0 Then
                        Me.AccessControlButtonPopup.Focus()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Popup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.AccessControlEvent)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing. The view model is disposed only on the
        ' explicit path, never from a finalizer.
        If Not Me._DisposedValue Then
            If disposing Then
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(AccessControlFilterViewModel) Then
                    CType(Me.DataContext, AccessControlFilterViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If

            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
