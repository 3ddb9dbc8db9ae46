' Shows a filter button that opens a popup just below it and raises OnFilterAlarmByStatus when a
' filter item is clicked. The constructor creates a FilterStatusViewModel and binds it as the
' DataContext. The control disposes that view model itself. Before the popup opens,
' DrawingRectangleBorder forces a layout pass, reads the button's placement and sets the popup's
' offsets and the width of BorderFilterCommon.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Windows
Imports System.Windows.Controls

Public Class FilterStatusControl
    Implements IDisposable
    ''' <summary>
    ''' Carries no arguments; it is raised on every filter item click.
    ''' </summary>
    Public Event OnFilterAlarmByStatus()
    Dim _ViewModel As FilterStatusViewModel
    Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        _ViewModel = New FilterStatusViewModel
        DataContext = _ViewModel
    End Sub

    Private Sub OpenFilter_Click(sender As Object, e As RoutedEventArgs)
        ' Positioning runs before IsOpen so the popup opens at the button's current location.
        DrawingRectangleBorder()
        FilterPopup.IsOpen = True
    End Sub

    Private Sub FilterItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnFilterAlarmByStatus()
    End Sub

    Public Sub DrawingRectangleBorder()
        ' Get popup relative position.
        Me.FilterButtonBorder.InvalidateMeasure()
        Me.FilterButtonBorder.InvalidateArrange()
        Me.FilterButtonBorder.InvalidateVisual()
        ' Forces measure and arrange now, so the placement read below reflects the current layout.
        Me.FilterButtonBorder.UpdateLayout()
        Dim buttonBounds As Rect = Utilities.GetAbsolutePlacement(Me.FilterButtonBorder, True)
        Dim calcVertivalOffset As Double = buttonBounds.Top + 30 + Me.FilterButtonBorder.MinHeight
        Dim screenBounds As System.Windows.Forms.Screen = ASM300VideoPlayer.GetScreenFrom(Application.Current.MainWindow)
        Dim remainBottomSpace As Double = screenBounds.Bounds.Height - calcVertivalOffset - FilterPopup.ActualHeight
        ' If the popup would pass the screen's bottom, its bottom is pinned to that edge. With a
        ' screen height of 1080, an offset of 950 and a popup height of 200, the remaining space
        ' is -70, so the offset becomes 880.
        Me.FilterPopup.VerticalOffset = CDbl(IIf(calcVertivalOffset + FilterPopup.Height > screenBounds.Bounds.Height, calcVertivalOffset + remainBottomSpace, calcVertivalOffset))
        Me.FilterPopup.HorizontalOffset = buttonBounds.Right - buttonBounds.Width
        Dim fix As Double = 2
        Dim top As Integer = 0
        ' Since HorizontalOffset is Right minus Width, which equals Left, this is about 2. That
        ' insets the border by 2 on each side.
        Dim left As Integer = CInt(FilterPopup.HorizontalOffset - buttonBounds.Left + fix)
        BorderFilterCommon.Margin = New Thickness(left, top, 0, 0)
        BorderFilterCommon.Width = buttonBounds.Width - fix * 2
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Guards against repeated calls, so the view model is disposed only once.
        If Not Me._DisposedValue Then
            If disposing Then
                If _ViewModel IsNot Nothing Then
                    _ViewModel.Dispose()
                    _ViewModel = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

    ' 添加此代码以正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。请将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
