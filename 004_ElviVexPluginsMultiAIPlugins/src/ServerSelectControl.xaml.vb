' A WPF control that opens a server selection popup next to a camera layout border and sizes it to
' match its host. A click first asks subscribers for a rectangle through the ByRef layout event.
' It then measures the anchor border's screen placement and sets the popup's offsets and heights,
' stretching them to an open frmMap window when one exists. The close button or Escape closes the
' popup and returns focus to the selection button. The view model built in the constructor becomes
' the DataContext, which sizing and disposal later read.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ElviVex.Plugins.FaceMatching.Common
Partial Public Class ServerSelectControl
    Inherits UserControl
    Implements IDisposable
    Dim _ViewModel As ServerSelectViewModel


    ''' <summary>
    ''' Raised with True when the popup opens and False on mouse leave, in both cases with
    ''' CameraSearch as the filter type.
    ''' </summary>
    Public Event OnHandleUpdateBorderBrushColor(IsOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
    ''' <summary>
    ''' Control chiều cao và vị trí rectangle border
    ''' </summary>
    Public Event OnHandleRenderPositionLayout(ByRef rect As Rect)


    Public Event OnHandleStopParentScrollForCamera(stopParentScroll As Boolean)

    Public Event OnHandleStopParentScrollForMapList(stopParentScroll As Boolean)
    Public Sub New()
        Me.InitializeComponent()

        _ViewModel = New ServerSelectViewModel()
        Me.DataContext = _ViewModel

    End Sub

#Region "Private methods"

    ''' <summary>
    ''' Event btn
    ''' </summary>
    Private Sub CameraPopupButton_Click(sender As Object, e As RoutedEventArgs)
        ' The popup height is set here before the popup opens, and SetHeightForAIServerSelect
        ' reads that height afterwards, so the two calls must stay in this order.
        DrawingRectangleBorder()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.CameraSearch)
        ServerSelectPopup.IsOpen = True
        SetHeightForAIServerSelect()
    End Sub

    Private Sub SetHeightForAIServerSelect()
        Dim ServerSelectPopupHeight As Double = ServerSelectPopup.Height
        Dim cameraGridHeight = GridCamera.RowDefinitions(0).ActualHeight

        ' For example, a popup height of 600 with a first row of 100 gives 600 - 100 - 35 = 465. A
        ' result of zero or less leaves the inner border's earlier height in place.
        Dim tmpAdjustHeight = ServerSelectPopupHeight - cameraGridHeight - 35

        If tmpAdjustHeight > 0 Then
            BorderAIServerSelect.Height = tmpAdjustHeight
        End If

    End Sub


    Private Sub DrawingRectangleBorder()
        ' Rect starts all zero, and subscribers fill it through the ByRef event argument. With no
        ' subscriber it stays zero, so the later height checks skip resizing the popup.
        Dim rect As Rect
        RaiseEvent OnHandleRenderPositionLayout(rect)

        ' Forces a synchronous layout pass so GetAbsolutePlacement reads the border's current
        ' bounds.
        BorderCameraLayoutParent.InvalidateMeasure()
        BorderCameraLayoutParent.InvalidateArrange()
        BorderCameraLayoutParent.InvalidateVisual()
        BorderCameraLayoutParent.UpdateLayout()
        Dim anchorRect As Rect = Utilities.GetAbsolutePlacement(BorderCameraLayoutParent, True)

        Me.ServerSelectPopup.VerticalOffset = rect.Y
        Me.ServerSelectPopup.HorizontalOffset = anchorRect.Right

        ' How far the rectangle's bottom runs past the primary screen: a bottom of 1200 on a 1080
        ' screen gives 120, otherwise 0.
        Dim popupMore As Double = IIf(rect.Bottom > SystemParameters.PrimaryScreenHeight, rect.Bottom - SystemParameters.PrimaryScreenHeight, 0)

        Dim paddingChildBorder As Integer = 2
        Dim topChildBorder As Integer = 0
        Dim heightSubtraction As Integer = 0
        ' The view model must match this exact runtime type, otherwise topChildBorder and
        ' heightSubtraction stay 0.
        If Not Me.DataContext Is Nothing AndAlso Me.DataContext.GetType Is GetType(ServerSelectViewModel) Then
            Dim windowScreen = CType(Me.DataContext, ServerSelectViewModel).WindowScreenType
            Select Case windowScreen
                Case Constants.PluginWorkspaceType.MainView, Constants.PluginWorkspaceType.RecordingSearch
                    ' For example, an anchor top of 300, an offset of 100 and no overflow give 300
                    ' - 100 + 0 + 2 = 202, stored as an Integer.
                    topChildBorder = anchorRect.Top - Me.ServerSelectPopup.VerticalOffset + popupMore + paddingChildBorder
                    If CType(Me.DataContext, ServerSelectViewModel).WindowScreenType = Constants.PluginWorkspaceType.RecordingSearch Then
                        heightSubtraction = 4
                    End If
                Case Constants.PluginWorkspaceType.CooperatedSearch, Constants.PluginWorkspaceType.ImageAnalysis
                    heightSubtraction = 4
                    If popupMore <= 0 Then
                        topChildBorder = anchorRect.Top - Me.ServerSelectPopup.VerticalOffset + popupMore + paddingChildBorder
                    Else
                        ' When the popup overflows the screen, the padding is subtracted here
                        ' instead of added.
                        topChildBorder = anchorRect.Top - Me.ServerSelectPopup.VerticalOffset + popupMore - paddingChildBorder
                    End If

            End Select
        End If

        Dim popHeight As Double = rect.Height - heightSubtraction
        If popHeight > 0 Then
            ServerSelectPopup.Height = popHeight
        End If
        ' Leaves two pixels of padding above and below, so an anchor 40 high gives 36.
        Dim borderHeight As Double = anchorRect.Height - paddingChildBorder * 2
        If borderHeight > 0 Then
            Me.BorderCommon.Height = borderHeight
        End If
        ' Takes the first open frmMap window, if any, whose size then overrides the values above.
        Dim frmMapIsShown = System.Windows.Application.Current.Windows _
                                                    .OfType(Of System.Windows.Window) _
                                                    .Where(Function(w) TypeOf w Is frmMap).FirstOrDefault()

        If Not frmMapIsShown Is Nothing Then
            popHeight = frmMapIsShown.Height - heightSubtraction
            If popHeight > 0 Then
                ' The grid moves down by the map's Top and the popup grows by the same amount, so
                ' its content lines up with the map.
                Me.ServerSelectGrid.Margin = New Thickness(0, frmMapIsShown.Top, 0, 0)
                Me.ServerSelectPopup.Height = popHeight + frmMapIsShown.Top
            End If

            Me.BorderCommon.Margin = New Thickness(0, topChildBorder, 0, 0)
            borderHeight = frmMapIsShown.Height - paddingChildBorder * 2

            If borderHeight > 0 Then
                Me.BorderCommon.Height = borderHeight
            End If
        End If
    End Sub


    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        ServerSelectPopup.IsOpen = False
        ' Returns keyboard focus to the button that opens the popup.
        BtnAIServerSelect.Focus()
    End Sub

    Private Sub CameraPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            ServerSelectPopup.IsOpen = False
            BtnAIServerSelect.Focus()
        End If
    End Sub

    Private Sub CameraPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        ' Only resets the border color, and the popup stays open.
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.CameraSearch)
    End Sub

#End Region

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag is set even when disposing is False, so later calls do nothing.
        If Not Me._DisposedValue Then
            If disposing Then
                ' The DataContext is disposed and detached only when its exact type is
                ' CameraSearchViewModel.
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(CameraSearchViewModel) Then
                    CType(Me.DataContext, CameraSearchViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If

        End If
        Me._DisposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        ' Tells the runtime not to run a finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub



#End Region

End Class
