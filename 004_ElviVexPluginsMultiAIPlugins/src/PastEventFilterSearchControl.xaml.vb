' Code-behind for the past-event filter bar, driving two popups: a preset list and a save-preset
' form. Opening either popup first positions it against GridFilterRow, using the cached display
' magnification, and closes the other, so at most one is open at a time. Preset actions (init,
' save, restore, delete, tooltip name) go to the PastEventFilterSearchViewModel held in
' DataContext. Closing a popup moves focus back to the button tied to it. Mouse-wheel input on the
' preset list is re-raised on the list's parent so the enclosing area scrolls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Partial Public Class PastEventFilterSearchControl
    Inherits UserControl
    Implements IDisposable

#Region "DECLARATIONS"
    ''' <summary>
    ''' Set by Dispose(Boolean) so that later calls do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean
#End Region

#Region "FUNCTIONS"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' For enabling smooth mouse scrolling
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub FilterPresetList_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Marks the wheel event handled so the ListBox does not consume it, then raises a fresh
        ' MouseWheel event with the same delta on the ListBox's parent. The Not e.Handled test
        ' skips events already dealt with. Any failure, such as a parent that is not a UIElement,
        ' is logged with the method name.
        Try
            If CType(sender, ListBox) IsNot Nothing AndAlso Not e.Handled Then
                e.Handled = True
                Dim parentEventArgs As MouseWheelEventArgs = New MouseWheelEventArgs(e.MouseDevice,
                                                                                     e.Timestamp,
                                                                                     e.Delta)
                parentEventArgs.RoutedEvent = MouseWheelEvent
                parentEventArgs.Source = sender
                Dim parent As UIElement = CType(CType(sender, Control).Parent, UIElement)
                parent.RaiseEvent(parentEventArgs)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub OpenSavePresetPopupButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' The popup is positioned before it opens, so it appears at its final spot.
        SetPositionForPopup(SavePresetPopup.Name)
        PresetPopup.IsOpen = False
        SavePresetPopup.IsOpen = True
        txtPresetName.SelectionStart = txtPresetName.Text.Length
        txtPresetName.Focus()
        ' Runs after the name box is focused with the caret at the end of any existing text.
        CType(DataContext, PastEventFilterSearchViewModel).InitCurrentSettingPreset()
    End Sub

    Private Sub SetPositionForPopup(popupName As String)
        ' Screen rectangle of the filter row; both popups are anchored to its bottom-right corner.
        Dim rectControl As Rect = Utilities.GetAbsolutePlacement(GridFilterRow, True)
        Dim displayMagnification As Double = PluginCacheProvider.[Get](Of Double)("DisplayMagnification")
        ' A cached magnification of 0 is treated as 1, so the offset falls back to the unscaled
        ' popup height.
        If displayMagnification = 0 Then displayMagnification = 1

        ' Matches by element name; any other name leaves both popups where they are.
        Select Case popupName
            Case SavePresetPopup.Name
                ' The scaled height is subtracted so the popup ends level with the row's bottom.
                ' For example, Bottom 400, Height 200 and magnification 1.5 give VerticalOffset
                ' 400 − 300 = 100.
                SavePresetPopup.VerticalOffset = rectControl.Bottom - SavePresetPopup.Height * displayMagnification
                SavePresetPopup.HorizontalOffset = rectControl.Right

            Case PresetPopup.Name
                PresetPopup.VerticalOffset = rectControl.Bottom - PresetPopup.Height * displayMagnification
                PresetPopup.HorizontalOffset = rectControl.Right
        End Select
    End Sub

    Private Sub CloseSavePresetPopupButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        SavePresetPopup.IsOpen = False
        btnSearchFilter.Focus()
    End Sub

    Private Sub OpenPresetPopupButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        SetPositionForPopup(PresetPopup.Name)
        SavePresetPopup.IsOpen = False
        PresetPopup.IsOpen = True
        FilterPresetList.Focus()
        ' The list's scroll area is 100 smaller than the popup, so a popup height of 400 gives
        ' 300.
        ScrollPresetList.Height = PresetPopup.Height - 100
    End Sub

    Private Sub PresetPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            PresetPopup.IsOpen = False
            OpenPresetPopupButton.Focus()
        End If
    End Sub

    Private Sub ClosePresetPopupButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        PresetPopup.IsOpen = False
        OpenPresetPopupButton.Focus()
    End Sub

    ''' <summary>
    ''' Finds the preset behind the press through the DataContext of the original source. Only an
    ''' exact TextBlock, Grid or Border type is checked; subclasses are not matched. If no preset is
    ''' found, or it is disabled, the press is marked handled so the ListBox never selects it.
    ''' </summary>
    Private Sub FilterPresetList_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim presetItem As PastEventPresetItemViewModel = Nothing
            Dim type As Type = e.OriginalSource.GetType()

            If type Is GetType(TextBlock) Then
                Dim obj As TextBlock = DirectCast(e.OriginalSource, TextBlock)
                presetItem = DirectCast(obj.DataContext, PastEventPresetItemViewModel)
            ElseIf type Is GetType(Grid) Then
                Dim obj As Grid = DirectCast(e.OriginalSource, Grid)
                presetItem = DirectCast(obj.DataContext, PastEventPresetItemViewModel)
            ElseIf type Is GetType(Border) Then
                Dim obj As Border = DirectCast(e.OriginalSource, Border)
                presetItem = DirectCast(obj.DataContext, PastEventPresetItemViewModel)
            End If

            If presetItem Is Nothing OrElse Not presetItem.IsEnablePresetSettingItem Then
                e.Handled = True
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub DeletePresetItem_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' An exact type comparison, so a subclass of the view model would skip the delete.
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(PastEventFilterSearchViewModel) Then
            Dim presetItem As PastEventPresetItemViewModel = Nothing
            Dim menuItem As MenuItem = CType(sender, MenuItem)
            If menuItem IsNot Nothing Then
                presetItem = CType(menuItem.DataContext, PastEventPresetItemViewModel)
            End If
            If presetItem IsNot Nothing Then
                ' The preset popup is closed before the confirmation box and stays closed whatever
                ' the answer.
                PresetPopup.IsOpen = False
                If Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.DeletePresetItemConfirmMessage,
                                                             String.Empty,
                                                             Constants.MessageLayoutType.YesNoLayout,
                                                             Nothing,
                                                             False), False, True, 1) Then
                    ' Deletes only when the confirmation box returns True.
                    CType(DataContext, PastEventFilterSearchViewModel).DeletePresetItem(presetItem)
                End If
            End If
        End If
    End Sub

    Private Sub ListViewItem_MouseMove(sender As Object, e As MouseEventArgs)
        Dim presetItem As PastEventPresetItemViewModel = Nothing
        Dim type As Type = e.OriginalSource.GetType()
        If type Is GetType(TextBlock) Then
            Dim obj As TextBlock = DirectCast(e.OriginalSource, TextBlock)
            presetItem = DirectCast(obj.DataContext, PastEventPresetItemViewModel)
            ' Hovering the "!" marker text clears the tooltip name and skips the preset tooltip.
            If obj.Text.Equals("!") Then
                CType(DataContext, PastEventFilterSearchViewModel).DisplayTooltipPresetName(String.Empty)
                Exit Sub
            End If
        ElseIf type Is GetType(Grid) Then
            Dim obj As Grid = DirectCast(e.OriginalSource, Grid)
            presetItem = DirectCast(obj.DataContext, PastEventPresetItemViewModel)
        ElseIf type Is GetType(Border) Then
            Dim obj As Border = DirectCast(e.OriginalSource, Border)
            presetItem = DirectCast(obj.DataContext, PastEventPresetItemViewModel)
        End If

        If presetItem IsNot Nothing Then
            ' Sets both the tooltip name in the view model and the tooltip's own DataContext, so
            ' the tooltip binds to the hovered preset.
            CType(DataContext, PastEventFilterSearchViewModel).DisplayTooltipPresetName(presetItem.PresetName)
            PresetPopupTooltip.DataContext = presetItem
        End If

    End Sub

    Private Sub ListViewItem_MouseLeave(sender As Object, e As MouseEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(PastEventFilterSearchViewModel) Then
            ' Clearing the name on leave stops a stale preset name from remaining in the tooltip.
            CType(DataContext, PastEventFilterSearchViewModel).DisplayTooltipPresetName(String.Empty)
        End If
    End Sub

    Private Sub ApplyPresetButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(PastEventFilterSearchViewModel) Then
            ' Applies the selected preset, not the hovered one; with no selection, nothing
            ' happens.
            Dim presetItem As PastEventPresetItemViewModel = CType(FilterPresetList.SelectedItem, PastEventPresetItemViewModel)
            If presetItem IsNot Nothing Then
                PresetPopup.IsOpen = False
                OpenPresetPopupButton.Focus()
                ' The popup is closed and focus moved before the view model restores the preset's
                ' filter settings.
                CType(DataContext, PastEventFilterSearchViewModel).RestorePresetItem(presetItem)
            End If
        End If
    End Sub

    Private Sub SavePresetPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            SavePresetPopup.IsOpen = False
            btnSearchFilter.Focus()
        End If
    End Sub

    Private Sub SavePresetButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(PastEventFilterSearchViewModel) Then
            SavePresetPopup.IsOpen = False
            btnSearchFilter.Focus()
            ' Saving runs after the popup closes; the view model supplies the preset data.
            CType(DataContext, PastEventFilterSearchViewModel).SavePresetSetting()
        End If
    End Sub

#End Region

#Region "IDISPOSABLE SUPPORT"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only records disposal; no resources are released, and repeated calls have no effect.
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
