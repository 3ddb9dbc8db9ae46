' Provides a WPF control that opens a vehicle-detection filter popup beside its anchor border, and
' a view model factory that builds AI VMD alarm items. A click on the detection button raises the
' scroll-margin event, switches the view model into filter mode, and builds the alarm event. It
' then positions the popup and highlight border from DPI and display magnification, raises the
' border-colour event, and opens the popup. The popup closes on Escape or the close button, and
' focus returns to VehicleAlarmButtonPopup. The factory functions map search results or live alarm
' events to localized titles and a multi-line detail text, and return Nothing after logging any
' exception.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class SectionVehicleAlarmControl
    Implements IDisposable

    ''' <summary>
    ''' Raised with True and VehicleSearch when the popup opens, and with False when the mouse
    ''' leaves the popup.
    ''' </summary>
    Public Event OnHandleUpdateBorderBrushColor(ByVal isOpenPopup As Boolean, ByVal filterControl As Constants.FilterSearchItemType)
    ''' <summary>
    ''' Raised first in VehicleDetectionButton_Click, before the view model or layout is touched.
    ''' </summary>
    Public Event OnHandleUpdateMaginScrollViewer()

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The removed item is the clicked button's own DataContext, so each chip's close button
    ''' removes its templated item. Like the other handlers here, it acts only when DataContext is
    ''' exactly SectionVehicleAlarmViewModel.
    ''' </summary>
    Private Sub CloseItemSelectButton_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(SectionVehicleAlarmViewModel) Then
            Dim pb As Button = CType(sender, Button)
            If pb IsNot Nothing Then
                Dim selectItem As FilterDataItem = CType(pb.DataContext, FilterDataItem)

                If selectItem IsNot Nothing Then
                    CType(DataContext, SectionVehicleAlarmViewModel).RemoveFilterDataItem(selectItem)
                    ' Once the list is null or empty, focus goes back to VehicleAlarmButtonPopup.
                    If CType(DataContext, SectionVehicleAlarmViewModel).FilterDataAlarmList Is Nothing OrElse CType(DataContext, SectionVehicleAlarmViewModel).FilterDataAlarmList.Count = 0 Then
                        VehicleAlarmButtonPopup.Focus()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        VehicleDetectionPopup.IsOpen = False
        VehicleAlarmButtonPopup.Focus()
    End Sub

    ''' <summary>
    ''' The border is positioned before IsOpen is set, so the popup's offsets are already in place
    ''' when it appears.
    ''' </summary>
    Private Sub VehicleDetectionButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnHandleUpdateMaginScrollViewer()
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(SectionVehicleAlarmViewModel) Then
            If Not CType(DataContext, SectionVehicleAlarmViewModel).IsOnFilter Then
                CType(DataContext, SectionVehicleAlarmViewModel).IsOnFilter = True
            End If
            CType(DataContext, SectionVehicleAlarmViewModel).CreateVehicleAlarmEvent()
        End If

        DrawingRectangleBorder()

        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.VehicleSearch)

        VehicleDetectionPopup.IsOpen = True
        ' Leaves 100 units of the popup's height for content outside the list, matching the value
        ' set in DrawingRectangleBorder.
        ltbVehicle.MaxHeight = VehicleDetectionPopup.Height - 100
        ltbVehicle.Focus()
    End Sub

    ''' <summary>
    ''' Escape behaves the same as ClosePopupButton_Click.
    ''' </summary>
    Private Sub VehicleDetectionPopup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            VehicleDetectionPopup.IsOpen = False
            VehicleAlarmButtonPopup.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Only clears the border highlight; the popup itself stays open.
    ''' </summary>
    Private Sub VehicleDetectionPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.VehicleSearch)
    End Sub

    ''' <summary>
    ''' Forcing a full layout pass first means GetAbsolutePlacement reads the border's current
    ''' bounds rather than stale ones.
    ''' </summary>
    Private Sub DrawingRectangleBorder()
        BorderVehicleleDetectParent.InvalidateMeasure()
        BorderVehicleleDetectParent.InvalidateArrange()
        BorderVehicleleDetectParent.InvalidateVisual()
        BorderVehicleleDetectParent.UpdateLayout()

        Dim rec As Rect = Utilities.GetAbsolutePlacement(BorderVehicleleDetectParent)
        Dim dpiInfo As DpiScale = VisualTreeHelper.GetDpi(BorderVehicleleDetectParent)

        Dim magnification As Double = 1
        ' Starts at 1 and is handed to GetDisplayMagnification; it later scales the popup height
        ' and divides the border margin and height.
        Plugin.PluginSDK.GetDisplayMagnification(magnification)
        ' Screen pixels are converted to device-independent units by dividing by the DPI scale.
        ' Example: rec.Top 600 at DpiScaleY 1.5 gives 400; with MinHeight 40 and popup Height 500
        ' the result is 400 + 40 - 250 + 30 = 220.
        Dim verticalOffset As Double = rec.Top / dpiInfo.DpiScaleY + BorderVehicleleDetectParent.MinHeight - VehicleDetectionPopup.Height / 2 + 30

        ltbVehicle.MaxHeight = VehicleDetectionPopup.Height - 100

        ' Negative offsets are clamped so the popup is not placed above the top edge.
        If verticalOffset < 0 Then
            verticalOffset = 0
        End If
        VehicleDetectionPopup.VerticalOffset = verticalOffset

        ' The popup starts 2 units to the left of the border's right edge. rec.Left is DPI-scaled,
        ' but rec.Width is added as is.
        VehicleDetectionPopup.HorizontalOffset = rec.Left / dpiInfo.DpiScaleX + rec.Width - 2

        Dim extendTopMargin As Double = 0

        ' Measures how far the magnified popup would run past the primary screen's bottom.
        ' Example: offset 220 and Height 500 at magnification 1.5 give 970; on a 900-high screen
        ' extendTopMargin is 70.
        If verticalOffset + (VehicleDetectionPopup.Height * magnification) >= SystemParameters.PrimaryScreenHeight Then
            extendTopMargin = (verticalOffset + (VehicleDetectionPopup.Height * magnification)) - SystemParameters.PrimaryScreenHeight
        End If

        Dim borderThinknes As Integer = 2
        ' The distance from the popup's applied top to the border's top, plus the border thickness
        ' and any overflow. With the numbers above and no overflow this is 400 - 220 + 2 = 182,
        ' later divided by magnification.
        Dim mg As Double = ((rec.Top / dpiInfo.DpiScaleY) - VehicleDetectionPopup.VerticalOffset) + borderThinknes + extendTopMargin

        BorderCommon.Margin = New Thickness(0, (mg / magnification), 0, 0)
        ' Shrinks the highlight by the 2-unit thickness on both the top and bottom edges.
        BorderCommon.Height = (rec.Height / magnification) - (borderThinknes * 2)
    End Sub

    ''' <summary>
    ''' Lets callers rerun the positioning without a click; it neither opens the popup nor raises
    ''' events.
    ''' </summary>
    Public Sub RefreshFilterBorder()
        DrawingRectangleBorder()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' disposedValue makes repeat calls do nothing. The view model is disposed and detached only on
    ''' an explicit Dispose, and only when its type matches exactly.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(SectionVehicleAlarmViewModel) Then
                    CType(DataContext, SectionVehicleAlarmViewModel).Dispose()
                    DataContext = Nothing
                End If
            End If
            disposedValue = True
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

Public Class AIVmdAlarmViewModel
    Inherits AlarmItemViewModel

    ''' <summary>
    ''' EventName starts as the raw AlarmName and is replaced only for the four known categories;
    ''' other types keep the raw name. The detection area line is always written. The object-type
    ''' and likelihood lines appear only when AIVMD is present. Example: a Likelihood of 0.254
    ''' rounds to 0.25 and shows as 25%.
    ''' </summary>
    Public Shared Function CreateAlarmPastEventTab(ByVal eventType As Constants.SystemType, ByVal alarmSearch As AlarmItemResult, ByVal alarmDefaultDate As Date) As Object
        Dim newAIVmdItem As New AIVmdAlarmViewModel
        Try
            newAIVmdItem.DateItem = alarmDefaultDate
            newAIVmdItem.EventName = alarmSearch.AlarmName
            newAIVmdItem.EventType = eventType
            newAIVmdItem.AlarmCategory = alarmSearch.AlarmType
            newAIVmdItem.DetectedThumbnailKey = alarmSearch.DetectedThumbnail
            newAIVmdItem.ConfirmedStatus = alarmSearch.NotificationConfirmedFlag
            newAIVmdItem.Comment = alarmSearch.Comment
            newAIVmdItem.IsRegisteredImage = False
            newAIVmdItem.IsRegisteredFeature = False
            newAIVmdItem.IsAIVMDOrSoundItem = True

            Select Case alarmSearch.AlarmType
                Case "intruder detection"
                    newAIVmdItem.EventName = My.Resources.Resources.AIVMDIntruderDetectionTitle

                Case "loitering detection"
                    newAIVmdItem.EventName = My.Resources.Resources.AIVMDLoiteringDetectionTitle

                Case "cross line detection"
                    newAIVmdItem.EventName = My.Resources.Resources.AIVMDCrossLineDetecitonTitle

                Case "direction detection"
                    newAIVmdItem.EventName = My.Resources.Resources.AIVMDDirectionDectectionTitle

            End Select

            Dim detailData As New System.Text.StringBuilder
            If alarmSearch.AIVMD IsNot Nothing Then
                detailData.Append($"{My.Resources.Resources.AIVMDObjectType}: {alarmSearch.AIVMD.DetectObject}{Environment.NewLine}")
            End If
            detailData.Append($"{My.Resources.Resources.AIVMDDectionAreaTitle}: {alarmSearch.AreaID}")
            If alarmSearch.AIVMD IsNot Nothing Then
                If alarmSearch.AIVMD.Likelihood IsNot Nothing Then
                    detailData.Append($"{Environment.NewLine}{My.Resources.Resources.DisplayTextLikelihood}: {(Math.Round(CDbl(alarmSearch.AIVMD.Likelihood), 2) * 100).ToString()}%")
                Else
                    detailData.Append($"{Environment.NewLine}{My.Resources.Resources.DisplayTextLikelihood}: {My.Resources.Resources.DisplayTextNotAvailable}")
                End If
            End If
            newAIVmdItem.Details = detailData.ToString()
            Return newAIVmdItem
        Catch ex As Exception
            ' Any failure, including a null alarmSearch, is logged and yields Nothing rather than
            ' a partly filled item.
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Live alert names are mapped to the same lowercase category strings that
    ''' CreateAlarmPastEventTab switches on. An unknown AlertName leaves both EventName and
    ''' AlarmCategory unset.
    ''' </summary>
    Public Shared Function CreateAlarmLiveEventTab(ByVal eventType As Constants.SystemType, ByVal ae As AlarmEvent, Optional ByVal client As DefaultClientApi = Nothing) As Object
        Dim vmdEvent As New AIVmdAlarmViewModel
        Try
            vmdEvent.DateItem = ae.EventTime

            vmdEvent.EventType = eventType
            vmdEvent.ConfirmedStatus = ae.ConfirmedFlag
            vmdEvent.Img1Name = ae.Image1Name
            vmdEvent.Img2Name = ae.Image2Name

            Select Case ae.AlertName
                Case "Intruder"
                    vmdEvent.EventName = My.Resources.Resources.AIVMDIntruderDetectionTitle
                    vmdEvent.AlarmCategory = "intruder detection"

                Case "Loitering"
                    vmdEvent.EventName = My.Resources.Resources.AIVMDLoiteringDetectionTitle
                    vmdEvent.AlarmCategory = "loitering detection"

                Case "Cross Line"
                    vmdEvent.EventName = My.Resources.Resources.AIVMDCrossLineDetecitonTitle
                    vmdEvent.AlarmCategory = "cross line detection"

                Case "Direction"
                    vmdEvent.EventName = My.Resources.Resources.AIVMDDirectionDectectionTitle
                    vmdEvent.AlarmCategory = "direction detection"

            End Select

            ' The flag becomes True only when Image1Data is non-empty and its thumbnail decodes to
            ' a bitmap. client is passed through to the thumbnail fetch unchanged.
            vmdEvent.HasDetectionImage = False
            If Not String.IsNullOrEmpty(ae.Image1Data) Then
                Dim base64Image As String = ResponseWrapper.GetThumbnailImageToBase64(ae.Image1Data, client)
                vmdEvent.BitmapDetection = BaseViewModel.Base64ToImage(base64Image)
                vmdEvent.Base64Detection = base64Image
                If vmdEvent.BitmapDetection IsNot Nothing Then
                    vmdEvent.HasDetectionImage = True
                End If

            End If

            vmdEvent.IsRegisteredImage = False
            vmdEvent.IsRegisteredFeature = False
            vmdEvent.IsAIVMDOrSoundItem = True

            Dim detailData As New System.Text.StringBuilder
            If Not String.IsNullOrEmpty(ae.Other1) Then
                detailData.Append($"{My.Resources.Resources.AIVMDObjectType}: {ae.Other1}{Environment.NewLine}")
            End If
            detailData.Append($"{My.Resources.Resources.AIVMDDectionAreaTitle}: {ae.Area}")
            If Not ae.Likelihood Is Nothing AndAlso ae.Likelihood.Trim <> "" Then
                ' Strips the "Likelihood=" prefix; "Likelihood=0.254" gives 25%. A missing, blank,
                ' or prefix-only value shows the not-available text. A non-numeric remainder makes
                ' CDbl throw, so the whole item becomes Nothing.
                Dim likelihoodValue As String = ae.Likelihood.Replace("Likelihood=", "")
                If likelihoodValue.Trim <> "" Then
                    detailData.Append($"{Environment.NewLine}{My.Resources.Resources.DisplayTextLikelihood}: {(Math.Round(CDbl(likelihoodValue), 2) * 100).ToString()}%")
                Else
                    detailData.Append($"{Environment.NewLine}{My.Resources.Resources.DisplayTextLikelihood}: {My.Resources.Resources.DisplayTextNotAvailable}")
                End If

            Else
                detailData.Append($"{Environment.NewLine}{My.Resources.Resources.DisplayTextLikelihood}: {My.Resources.Resources.DisplayTextNotAvailable}")

            End If

            vmdEvent.Details = detailData.ToString()
            Return vmdEvent
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds nothing to the base disposal.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
