' Code-behind for a WPF menu control that opens a settings popup beneath its button, joins the two
' with a drawn border, forwards the preference menu item to the view model, and builds an update
' dialog from version strings. The popup handler opens the popup first and then calls
' DrawingRectangleBorder, which reads the button's current on-screen position. The update handler
' trims the version strings for display and compares the untrimmed values to decide which plugin
' and server sections the dialog shows. Disposal hands cleanup to the view model held in
' DataContext.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class PluginMenuControl
    Implements IDisposable
    ''' <summary>
    ''' A new UpdateSoftware is assigned on every update-menu click, so this holds only the most
    ''' recently opened dialog.
    ''' </summary>
    Private UpdateSoftwareControl As UpdateSoftware
    Private Sub btnMenuSetting_Click(sender As Object, e As RoutedEventArgs)
        Me.MenuSettingPopup.IsOpen = True
        ' Placement runs after IsOpen is set, so the offsets use the button's position at the
        ' moment of the click.
        DrawingRectangleBorder()
    End Sub
    Public Sub DrawingRectangleBorder()
        Me.SettingButtonBorder.InvalidateMeasure()
        Me.SettingButtonBorder.InvalidateArrange()
        Me.SettingButtonBorder.InvalidateVisual()

        ' The three invalidations followed by UpdateLayout force a synchronous layout pass, so
        ' GetAbsolutePlacement below reads current sizes and not stale ones.
        Me.SettingButtonBorder.UpdateLayout()
        Dim mainRect = Utilities.GetAbsolutePlacement(Me.SettingButtonBorder, True)

        'Set Y offset
        Dim offsetY = mainRect.Top + 39 + Me.SettingButtonBorder.MinHeight
        ' Screen bounds come from the screen holding the main window, so the overflow test below
        ' is made against that screen's height.
        Dim currentScreen1 = ASM300VideoPlayer.GetScreenFrom(Application.Current.MainWindow)
        Dim offsetY1 = currentScreen1.Bounds.Height - offsetY - Me.SettingButtonBorder.ActualHeight
        ' If the popup would extend past the screen bottom, the offset becomes offsetY + offsetY1,
        ' which reduces to screen height minus the button's ActualHeight: with a height of 1080
        ' and a 30-high button that is 1050. IIf evaluates both branches and returns Object, which
        ' is converted back to Double.
        Me.MenuSettingPopup.VerticalOffset = IIf(offsetY + Me.MenuSettingPopup.Height > currentScreen1.Bounds.Height, offsetY + offsetY1, offsetY)

        'Set X offset
        Me.MenuSettingPopup.HorizontalOffset = mainRect.Right - Me.MenuSettingPopup.Width

        'Draw the common border
        Dim margin = 2.0
        ' Converts the popup offset back into a top margin inside the popup. In the unclamped case
        ' this equals the button's MinHeight, because VerticalOffset was Top + 39 + MinHeight.
        ' CInt rounds the result to a whole number.
        Dim commonMarginTop = CInt(Me.MenuSettingPopup.VerticalOffset - mainRect.Top - 39)
        ' Starts the border 2 units inside the button's left edge: a left of 800 and a popup
        ' offset of 600 give 202.
        Dim commonMarginLeft = CInt(mainRect.Left - Me.MenuSettingPopup.HorizontalOffset + margin)

        Me.BorderCommon.Margin = New Thickness(commonMarginLeft, commonMarginTop, 0, 0)
        ' Subtracting the margin on both sides keeps the border 2 units inside each edge of the
        ' button.
        Me.BorderCommon.Width = mainRect.Width - margin * 2
    End Sub
    Private Sub MnuPreference_Click(sender As Object, e As RoutedEventArgs)
        ' GetType Is matches the exact type only, so a DataContext of a derived type is ignored
        ' here.
        If Not Me.DataContext Is Nothing AndAlso Me.DataContext.GetType Is GetType(PluginMenuViewModel) Then

            DirectCast(Me.DataContext, PluginMenuViewModel).OpenPreferenceWindow()
        End If
    End Sub
    Private Sub MnuUpdateVersion_Click(sender As Object, e As RoutedEventArgs)

        UpdateSoftwareControl = New UpdateSoftware()
        ' Versions not known (user not an administrator; no item while no AI server is connected) show empty.
        Dim ActiveGuardserver = If(AIPluginViewModel.VersionSettingItem?.ActiveGuardserver, String.Empty)
        Dim ActiveGuardPlugin = If(AIPluginViewModel.VersionSettingItem?.ActiveGuardPlugin, String.Empty)
        Dim ActiveGuardserverSplit = ActiveGuardserver.Split("."c)
        Dim ActiveGuardPluginSplit = ActiveGuardPlugin.Split("."c)
        If ActiveGuardserverSplit.Length > 3 Then
            ActiveGuardserver = String.Join(".", ActiveGuardserverSplit.Take(ActiveGuardserverSplit.Length - 1).ToArray())
        End If
        If ActiveGuardPluginSplit.Length > 3 Then
            ActiveGuardPlugin = String.Join(".", ActiveGuardPluginSplit.Take(ActiveGuardPluginSplit.Length - 1).ToArray())
        End If

        Dim ActiveGuardPluginLatest = If(AIPluginViewModel.VersionSettingItem?.ActiveGuardPluginLatest, String.Empty)
        Dim ActiveGuardserverLatest = If(AIPluginViewModel.VersionSettingItem?.ActiveGuardserverLatest, String.Empty)

        Dim ActiveGuardserverLatestSplit = ActiveGuardserverLatest.Split("."c)
        Dim ActiveGuardPluginLatestSplit = ActiveGuardPluginLatest.Split("."c)
        If ActiveGuardserverLatestSplit.Length > 3 Then
            ActiveGuardserverLatest = String.Join(".", ActiveGuardserverLatestSplit.Take(ActiveGuardserverLatestSplit.Length - 1).ToArray())
        End If
        If ActiveGuardPluginLatestSplit.Length > 3 Then
            ActiveGuardPluginLatest = String.Join(".", ActiveGuardPluginLatestSplit.Take(ActiveGuardPluginLatestSplit.Length - 1).ToArray())
        End If

        Dim PluginNewest = False
        ' The comparison receives the untrimmed values, which may be Nothing. The trimmed strings
        ' above are used only for the label text.
        If (Utilities.CompareVersion(AIPluginViewModel.VersionSettingItem?.ActiveGuardPlugin, AIPluginViewModel.VersionSettingItem?.ActiveGuardPluginLatest)) = True Then
            PluginNewest = True
        End If
        Dim ServerNewest = False
        If (Utilities.CompareVersion(AIPluginViewModel.VersionSettingItem?.ActiveGuardserver, AIPluginViewModel.VersionSettingItem?.ActiveGuardserverLatest)) = True Then
            ServerNewest = True
        End If
        ' The two flags select one of four layouts. A True flag shows that component's group along
        ' with its current and latest version text.
        If PluginNewest = True AndAlso ServerNewest = True Then
            UpdateSoftwareControl.lblPluginVersion.Text = String.Format("{0} {1}", My.Resources.Version, ActiveGuardPlugin)
            UpdateSoftwareControl.lblPluginVersionLastest.Text = String.Format(My.Resources.SoftwareUpdateVersionMessage, ActiveGuardPluginLatest)
            UpdateSoftwareControl.lblServerVersion.Text = String.Format("{0} {1}", My.Resources.Version, ActiveGuardserver)
            UpdateSoftwareControl.lblServerVersionLastest.Text = String.Format(My.Resources.SoftwareUpdateVersionMessage, ActiveGuardserverLatest)

            UpdateSoftwareControl.lblPluginTitle.Text = My.Resources.PluginName
            UpdateSoftwareControl.lblServerTitle.Text = My.Resources.MultiAIServerTitle
            UpdateSoftwareControl.grPlugin.Visibility = Visibility.Visible
            UpdateSoftwareControl.grServer.Visibility = Visibility.Visible
            UpdateSoftwareControl.pnPluginVersion.Visibility = Visibility.Visible
            UpdateSoftwareControl.pnServerVersion.Visibility = Visibility.Visible
            UpdateSoftwareControl.BtnOpenLink.Visibility = Visibility.Visible
            UpdateSoftwareControl.BtnGotoUpdate.Visibility = Visibility.Collapsed
        ElseIf PluginNewest = True AndAlso ServerNewest = False Then
            UpdateSoftwareControl.lblPluginVersion.Text = String.Format("{0} {1}", My.Resources.Version, ActiveGuardPlugin)
            UpdateSoftwareControl.lblPluginVersionLastest.Text = String.Format(My.Resources.SoftwareUpdateVersionMessage, ActiveGuardPluginLatest)
            UpdateSoftwareControl.lblPluginTitle.Text = My.Resources.PluginName
            UpdateSoftwareControl.lblServerTitle.Text = My.Resources.MultiAIServerTitle
            UpdateSoftwareControl.grPlugin.Visibility = Visibility.Visible
            UpdateSoftwareControl.grServer.Visibility = Visibility.Collapsed
            UpdateSoftwareControl.pnPluginVersion.Visibility = Visibility.Visible
            UpdateSoftwareControl.pnServerVersion.Visibility = Visibility.Collapsed
            UpdateSoftwareControl.BtnOpenLink.Visibility = Visibility.Visible
            UpdateSoftwareControl.BtnGotoUpdate.Visibility = Visibility.Collapsed
        ElseIf PluginNewest = False AndAlso ServerNewest = True Then
            UpdateSoftwareControl.lblServerVersion.Text = String.Format("{0} {1}", My.Resources.Version, ActiveGuardserver)
            UpdateSoftwareControl.lblServerVersionLastest.Text = String.Format(My.Resources.SoftwareUpdateVersionMessage, ActiveGuardserverLatest)
            UpdateSoftwareControl.lblPluginTitle.Text = My.Resources.PluginName
            UpdateSoftwareControl.lblServerTitle.Text = My.Resources.MultiAIServerTitle

            ' This mirrors the branch above, with the plugin group collapsed and the server group
            ' shown.
            UpdateSoftwareControl.grPlugin.Visibility = Visibility.Collapsed
            UpdateSoftwareControl.grServer.Visibility = Visibility.Visible
            UpdateSoftwareControl.pnPluginVersion.Visibility = Visibility.Collapsed
            UpdateSoftwareControl.pnServerVersion.Visibility = Visibility.Visible
            UpdateSoftwareControl.BtnOpenLink.Visibility = Visibility.Visible
            UpdateSoftwareControl.BtnGotoUpdate.Visibility = Visibility.Collapsed
        Else
            ' When both flags are False, the version texts are cleared and generic messages fill
            ' the titles. BtnGotoUpdate then replaces BtnOpenLink.
            UpdateSoftwareControl.lblPluginVersion.Text = Nothing
            UpdateSoftwareControl.lblPluginVersionLastest.Text = Nothing
            UpdateSoftwareControl.lblServerVersion.Text = Nothing
            UpdateSoftwareControl.lblServerVersionLastest.Text = Nothing
            UpdateSoftwareControl.lblPluginTitle.Text = My.Resources.PluginUpdateVersionMessage
            UpdateSoftwareControl.lblServerTitle.Text = My.Resources.ServerUpdateVersionMessage
            UpdateSoftwareControl.grPlugin.Visibility = Visibility.Visible
            UpdateSoftwareControl.grServer.Visibility = Visibility.Visible
            UpdateSoftwareControl.pnPluginVersion.Visibility = Visibility.Collapsed
            UpdateSoftwareControl.pnServerVersion.Visibility = Visibility.Collapsed
            UpdateSoftwareControl.BtnOpenLink.Visibility = Visibility.Collapsed
            UpdateSoftwareControl.BtnGotoUpdate.Visibility = Visibility.Visible
        End If

        ' The dialog is shown only after every label and visibility has been set for the chosen
        ' case.
        Utilities.OpenWindowDialog(UpdateSoftwareControl)

    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Records that disposal has already run, so later calls do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)

        If Not Me._DisposedValue Then
            If disposing Then
                ' The view model is disposed only when it is exactly PluginMenuViewModel. Clearing
                ' DataContext afterwards detaches the bindings from the disposed object.
                If Not Me.DataContext Is Nothing AndAlso Me.DataContext.GetType Is GetType(PluginMenuViewModel) Then
                    DirectCast(Me.DataContext, PluginMenuViewModel).Dispose()
                    Me.DataContext = Nothing
                End If

            End If

        End If
        ' Set on every call, including calls with disposing False, so the cleanup above runs at
        ' most once.
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
