' Code-behind for a filter row that manages two popups: one lists saved presets and the other
' saves the current settings as a preset. Opening either popup closes the other, places it beside
' the filter grid row and moves focus into it. Closing a popup, by button or Escape, returns focus
' to the button that leads back to it. Saving, applying, deleting and tooltip display are passed
' to the FilterSearchViewModel held in DataContext. The mouse handlers find the preset item from
' the DataContext of the element under the pointer.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Public Class FilterSearchControl
    Implements IDisposable
    ''' <summary>
    ''' Set once by Dispose(Boolean). No other shown code reads it.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls.

#Region "Override"
    ''' <summary>
    ''' Placement runs before the popup opens so it appears at the new offsets. The list height
    ''' follows the popup's fixed height minus 100; for example, a 400-high popup gives a 300-high
    ''' scroll area.
    ''' </summary>
    Private Sub OpenPresetPopupButton_Click(sender As Object, e As RoutedEventArgs)
        SetPositionForPopup(PresetPopup.Name)
        SavePresetPopup.IsOpen = False
        PresetPopup.IsOpen = True
        FilterPresetList.Focus()
        ScrollPresetList.Height = PresetPopup.Height - 100.0
    End Sub

    Private Sub ClosePresetPopupButton_Click(sender As Object, e As RoutedEventArgs)
        PresetPopup.IsOpen = False
        OpenPresetPopupButton.Focus()
    End Sub

    Private Sub OpenSavePresetPopupButton_Click(sender As Object, e As RoutedEventArgs)
        SetPositionForPopup(SavePresetPopup.Name)
        PresetPopup.IsOpen = False
        SavePresetPopup.IsOpen = True
        ' Puts the caret after any name already in the box, so typing appends to it.
        txtPresetName.SelectionStart = txtPresetName.Text.Length
        txtPresetName.Focus()
        CType(DataContext, FilterSearchViewModel).InitCurrentSettingPreset()
    End Sub

    ''' <summary>
    ''' Aligns the popup's bottom with the grid row's bottom and its left edge with the row's right
    ''' edge. The height is scaled by the cached magnification. For example, bottom 500, height 200
    ''' and magnification 1.5 give a vertical offset of 500 - 300 = 200. A zero magnification is
    ''' treated as 1 so the height still counts.
    ''' </summary>
    Private Sub SetPositionForPopup(popupName As String)
        Dim parentPlacement = Utilities.GetAbsolutePlacement(GridFilterRow, True)
        Dim displayMagnification = PluginCacheProvider.Get(Of Double)("DisplayMagnification")
        If displayMagnification = 0 Then displayMagnification = 1
        ' A name that matches neither popup leaves both offsets unchanged.
        Select Case popupName
            Case SavePresetPopup.Name
                SavePresetPopup.VerticalOffset = parentPlacement.Bottom - SavePresetPopup.Height * displayMagnification
                SavePresetPopup.HorizontalOffset = parentPlacement.Right
            Case PresetPopup.Name
                PresetPopup.VerticalOffset = parentPlacement.Bottom - PresetPopup.Height * displayMagnification
                PresetPopup.HorizontalOffset = parentPlacement.Right
        End Select
    End Sub

    Private Sub CloseSavePresetPopupButton_Click(sender As Object, e As RoutedEventArgs)
        SavePresetPopup.IsOpen = False
        btnSearchFilter.Focus()
    End Sub

    ''' <summary>
    ''' The list would otherwise consume the wheel. This handler marks the event handled and raises
    ''' a fresh MouseWheel event on the list's parent, so the enclosing container scrolls instead.
    ''' Events already handled elsewhere are left alone. Any failure is logged under this method's
    ''' name.
    ''' </summary>
    Private Sub FilterPresetList_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Try
            Dim listBox As ListBox = CType(sender, ListBox)
            If listBox Is Nothing OrElse e.Handled Then Return
            e.Handled = True
            Dim eventArg As MouseWheelEventArgs
            eventArg = New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            eventArg.RoutedEvent = UIElement.MouseWheelEvent
            eventArg.Source = sender
            CType(CType(sender, Control).Parent, UIElement).RaiseEvent(eventArg)
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

#End Region

#Region "Context Menu Override"

    Private Sub SavePresetButton_Click(sender As Object, e As RoutedEventArgs)
        ' The type must match exactly, so a DataContext of a derived type is ignored.
        If DataContext Is Nothing OrElse DataContext.GetType() IsNot GetType(FilterSearchViewModel) Then Return
        SavePresetPopup.IsOpen = False
        btnSearchFilter.Focus()
        CType(DataContext, FilterSearchViewModel).SavePresetSetting()
    End Sub

    Private Sub ApplyPresetButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext Is Nothing OrElse DataContext.GetType() IsNot GetType(FilterSearchViewModel) Then Return
        Dim presetItem As PresetItemViewModel = FilterPresetList.SelectedItem
        ' With nothing selected the popup stays open and nothing is applied.
        If presetItem Is Nothing Then Return
        PresetPopup.IsOpen = False
        OpenPresetPopupButton.Focus()
        CType(DataContext, FilterSearchViewModel).RestorePresetItem(presetItem)
    End Sub

    Private Sub DeletePresetItem_Click(sender As Object, e As RoutedEventArgs)
        If DataContext Is Nothing OrElse DataContext.GetType() IsNot GetType(FilterSearchViewModel) Then Return
        Dim presetItem As PresetItemViewModel = Nothing
        Dim menu As MenuItem = sender
        If menu IsNot Nothing Then
            ' The preset to delete comes from the clicked menu item's own DataContext, not from
            ' the list selection.
            presetItem = menu.DataContext
        End If
        If presetItem Is Nothing Then Return
        ' The popup closes before the confirmation box appears. Deletion happens only when
        ' ShowMessageBox returns True.
        PresetPopup.IsOpen = False
        If Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DeletePresetItemConfirmMessage, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1.0) Then
            CType(DataContext, FilterSearchViewModel).DeletePresetItem(presetItem)
        End If
    End Sub

    ''' <summary>
    ''' A TextBlock whose text is "!" clears the tooltip name instead of showing one. Elements other
    ''' than TextBlock, Grid or Border leave presetItem as Nothing, so the tooltip is not changed.
    ''' </summary>
    Private Sub ListViewItem_MouseMove(sender As Object, e As MouseEventArgs)
        Dim presetItem As PresetItemViewModel = Nothing
        Select Case e.OriginalSource.GetType
            Case GetType(TextBlock)
                presetItem = CType(e.OriginalSource, TextBlock).DataContext
                If CType(e.OriginalSource, TextBlock).Text.Equals("!") Then
                    CType(DataContext, FilterSearchViewModel).DisplayTooltipPresetName(String.Empty)
                    Return
                End If
            Case GetType(Grid)
                presetItem = CType(e.OriginalSource, Grid).DataContext
            Case GetType(Border)
                presetItem = CType(e.OriginalSource, Border).DataContext
        End Select

        If presetItem IsNot Nothing Then
            CType(DataContext, FilterSearchViewModel).DisplayTooltipPresetName(presetItem.PresetName)
            PresetPopupTooltip.DataContext = presetItem
        End If
    End Sub

    Private Sub ListViewItem_MouseLeave(sender As Object, e As MouseEventArgs)
        If DataContext Is Nothing OrElse DataContext.GetType() IsNot GetType(FilterSearchViewModel) Then Return
        CType(DataContext, FilterSearchViewModel).DisplayTooltipPresetName(String.Empty)
    End Sub

    Private Sub PresetPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Escape Then Return
        PresetPopup.IsOpen = False
        OpenPresetPopupButton.Focus()
    End Sub

    Private Sub SavePresetPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Escape Then Return
        SavePresetPopup.IsOpen = False
        btnSearchFilter.Focus()
    End Sub

    ''' <summary>
    ''' Presses that are not on a preset item, or are on an item with IsEnablePresetSettingItem
    ''' False, are marked handled. The list therefore never receives them.
    ''' </summary>
    Private Sub FilterPresetList_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim presetItem As PresetItemViewModel = Nothing
            Select Case e.OriginalSource.GetType
                Case GetType(TextBlock)
                    presetItem = CType(e.OriginalSource, TextBlock).DataContext
                Case GetType(Grid)
                    presetItem = CType(e.OriginalSource, Grid).DataContext
                Case GetType(Border)
                    presetItem = CType(e.OriginalSource, Border).DataContext
            End Select
            If presetItem Is Nothing OrElse Not presetItem.IsEnablePresetSettingItem Then
                e.Handled = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Only records that disposal happened; calling it again has no further effect.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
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
