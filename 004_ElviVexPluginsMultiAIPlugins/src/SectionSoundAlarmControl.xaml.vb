' Drives the sound alarm filter section: a button click turns filtering on in the view model,
' places a popup beside the section border, raises events for the host to adjust its scroll margin
' and border colour, then opens the popup and focuses its list. Escape or the close button hides
' the popup and returns focus to the section button, as does removing the last selected filter
' item. RefreshFilterBorder lets the host recompute the placement. Disposal disposes the view
' model and clears DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports ElviVex.Plugins.MultiAIPlugins.SectionSoundAlarmViewModel
Imports ElviVex.Plugins.MultiAIPlugins.Utilities

Public Class SectionSoundAlarmControl : Inherits UserControl : Implements IDisposable
    Public Event OnHandleUpdateBorderBrushColor(isOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
    Public Event OnHandleUpdateMaginScrollViewer()

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Events run synchronously, so any margin change the host makes here is already applied when
    ''' DrawingRectangleBorder measures the border below.
    ''' </summary>
    Private Sub SoundPopupButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnHandleUpdateMaginScrollViewer()

        ' The exact-type check means a DataContext of any other type, including a derived type, is
        ' left untouched, and the flag is only set when it is currently off.
        If Not Me.DataContext Is Nothing AndAlso Me.DataContext.GetType() = GetType(SectionSoundAlarmViewModel) AndAlso Not DirectCast(Me.DataContext, SectionSoundAlarmViewModel).IsOnFilter Then
            DirectCast(Me.DataContext, SectionSoundAlarmViewModel).IsOnFilter = True
        End If
        Me.DrawingRectangleBorder()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.SoundAlarmEvent)
        SoundAlarmEventPopup.IsOpen = True

        ltbSound.Focus()
    End Sub

    Public Sub RefreshFilterBorder()
        Me.DrawingRectangleBorder()
    End Sub

    Private Sub DrawingRectangleBorder()
        ' Forcing measure, arrange and UpdateLayout makes the placement read below reflect the
        ' current layout rather than a stale one.
        Me.BorderSoundAlarmEventParent.InvalidateMeasure()
        Me.BorderSoundAlarmEventParent.InvalidateArrange()
        Me.BorderSoundAlarmEventParent.InvalidateVisual()
        Me.BorderSoundAlarmEventParent.UpdateLayout()

        Dim rectBorderSoundAlarmEventParent As Rect = GetAbsolutePlacement(Me.BorderSoundAlarmEventParent, True)
        Dim dpi = VisualTreeHelper.GetDpi(Me.BorderSoundAlarmEventParent)
        ' Starts at 1, which leaves every division and multiplication by it below unchanged.
        Dim magnification As Double = 1
        Plugin.PluginSDK.GetDisplayMagnification(magnification)

        ' Centres the popup on a point MinHeight below the border top; e.g. Top 300 at DPI scale
        ' 1.5 gives 200, plus MinHeight 40, minus half of a 300 popup gives 90. Negative results
        ' are clamped to 0.
        Dim newVerticalOffset = rectBorderSoundAlarmEventParent.Top / dpi.DpiScaleY + Me.BorderSoundAlarmEventParent.MinHeight - Me.SoundAlarmEventPopup.Height / 2
        If newVerticalOffset < 0 Then
            newVerticalOffset = 0
        End If

        Me.SoundAlarmEventPopup.VerticalOffset = newVerticalOffset
        ' Puts the popup against the border's right edge, overlapping it by 2.
        Me.SoundAlarmEventPopup.HorizontalOffset = rectBorderSoundAlarmEventParent.Left / dpi.DpiScaleX + rectBorderSoundAlarmEventParent.Width - 2

        Dim maginBroder = 2
        Dim surplusHeight As Double = 0
        ' Measures how far the magnified popup would run past the primary screen height; e.g.
        ' offset 900, height 300, magnification 1, screen 1080 gives 120.
        If newVerticalOffset + Me.SoundAlarmEventPopup.Height * magnification >= SystemParameters.PrimaryScreenHeight Then
            surplusHeight = newVerticalOffset + Me.SoundAlarmEventPopup.Height * magnification - SystemParameters.PrimaryScreenHeight
        End If

        ' The inner border is shifted down by the border's distance below the popup top, plus the
        ' 2 margin and any overflow; with the figures above, 200 - 90 + 2 + 0 = 112.
        Dim realTopOffset = (rectBorderSoundAlarmEventParent.Top / dpi.DpiScaleY) - Me.SoundAlarmEventPopup.VerticalOffset + maginBroder + surplusHeight
        Me.BorderCommon.Margin = New Thickness(0, realTopOffset / magnification, 0, 0)

        ' Matches the section border's height, less 2 on top and bottom.
        Me.BorderCommon.Height = rectBorderSoundAlarmEventParent.Height / magnification - maginBroder * 2
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        SoundAlarmEventPopup.IsOpen = False
        SoundAlarmButtonPopup.Focus()
    End Sub

    Private Sub SoundPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            SoundAlarmEventPopup.IsOpen = False
            SoundAlarmButtonPopup.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The clicked button's DataContext is the filter item to remove; focus goes back to the
    ''' section button only once no items remain.
    ''' </summary>
    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If Not Me.DataContext Is Nothing AndAlso Me.DataContext.GetType() = GetType(SectionSoundAlarmViewModel) Then
            Dim button = CType(sender, Button)
            If Not button Is Nothing Then
                Dim filterAlarmDevice = CType(button.DataContext, FilterDataItem)
                If Not filterAlarmDevice Is Nothing Then
                    DirectCast(Me.DataContext, SectionSoundAlarmViewModel).RemoveFilterDataItem(filterAlarmDevice)
                    If DirectCast(Me.DataContext, SectionSoundAlarmViewModel).FilterDataAlarmList Is Nothing OrElse
                            DirectCast(Me.DataContext, SectionSoundAlarmViewModel).FilterDataAlarmList.Count = 0 Then
                        SoundAlarmButtonPopup.Focus()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tells the host the popup is no longer highlighted, using the same event the opening click
    ''' raises with True.
    ''' </summary>
    Private Sub SoundPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.SoundAlarmEvent)
    End Sub

    Private _DisposedValue As Boolean

    ''' <summary>
    ''' The flag makes repeated calls no-ops.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                If Not Me.DataContext Is Nothing AndAlso Me.DataContext.GetType() = GetType(SectionSoundAlarmViewModel) Then
                    DirectCast(Me.DataContext, SectionSoundAlarmViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
