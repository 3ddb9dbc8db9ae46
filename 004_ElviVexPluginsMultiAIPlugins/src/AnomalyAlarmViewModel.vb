' Turns anomaly (scene-change) alarm data into alarm list entries for two sources: past search
' results (AlarmItemResult) and live pushed events (AlarmEvent). Both factories fill a new
' instance inside a With block, mark it as an anomaly/AIVMD-style item with no registered image or
' feature, and build a multi-line Details text of area ID, area name and area ratio. Any exception
' is logged and the factory returns Nothing, so callers must handle a Nothing result. Area names
' arrive URL-encoded and are decoded before display.
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports ASM300PluginSDK
Imports ASM300PluginSDK.Constants
Public Class AnomalyAlarmViewModel
    Inherits AlarmItemViewModel

    ''' <summary>
    ''' The date comes from alarmDefaultDate, not from the search result. The detected image is not
    ''' loaded here; only its thumbnail key is stored for later lookup.
    ''' </summary>
    Friend Shared Function CreateAlarmPastEventTab(eventType As Constants.SystemType, alarmSearch As AlarmItemResult, alarmDefaultDate As Date) As AlarmItemViewModel
        Dim alarmItem As New AnomalyAlarmViewModel()
        Try
            With alarmItem
                .DateItem = alarmDefaultDate
                .EventName = My.Resources.AnomalyEventControlTitle
                .EventType = eventType
                .DetectedThumbnailKey = alarmSearch.DetectedThumbnail
                .ConfirmedStatus = alarmSearch.NotificationConfirmedFlag
                .Comment = alarmSearch.Comment

                ' Both registered flags are False, so no registered side is shown.
                ' HasDetectionImage also stays False because no bitmap is built from a past
                ' result.
                .IsRegisteredImage = False
                .IsRegisteredFeature = False
                .HasDetectionImage = False
                .IsAnomalyAlarmItem = True
                .IsAIVMDOrSoundItem = True

                ' Details lines appear only for fields that have data. Each area line uses "{0}:
                ' {1} {2}", which leaves a space and then a newline after the value.
                Dim detailString As New StringBuilder
                If Not String.IsNullOrEmpty(alarmSearch.AreaID) Then
                    detailString.Append(String.Format("{0}: {1} {2}",
                        My.Resources.AISceneChangeDetectionAreaTitle,
                        alarmSearch.AreaID,
                        Environment.NewLine))
                End If
                If Not String.IsNullOrEmpty(alarmSearch.AreaName) Then
                    detailString.Append(String.Format("{0}: {1} {2}",
                        My.Resources.AISceneChangeDetectionAreaNameTitle,
                        WebUtility.UrlDecode(alarmSearch.AreaName),
                        Environment.NewLine))
                End If
                ' The ratio line is written only when an Anomaly block exists. If its
                ' AlarmAreaRatio is empty, the not-available text is shown instead; for example,
                ' "12" is shown as "12%". When Anomaly is Nothing, Details keeps the trailing
                ' newline of the last area line.
                If alarmSearch.Anomaly IsNot Nothing Then
                    Dim anomalyItem As AnomalyItemResult = alarmSearch.Anomaly
                    detailString.Append(String.Format("{0}: {1}",
                        My.Resources.AISceneChangeDetectionAreaRatioTitle,
                        IIf(anomalyItem IsNot Nothing AndAlso
                            Not String.IsNullOrEmpty(anomalyItem.AlarmAreaRatio),
                            anomalyItem.AlarmAreaRatio & "%",
                            My.Resources.DisplayTextNotAvailable)))
                    .Details = detailString.ToString
                End If
                .Details = detailString.ToString
            End With
            Return alarmItem
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the past-tab factory, eventType arrives as an Integer and is cast to SystemType.
    ''' CType does not range-check, so an unknown number yields an undefined enum value rather than
    ''' an error.
    ''' </summary>
    Friend Shared Function CreateAlarmLiveEventTab(eventType As Integer, ae As AlarmEvent, Optional client As DefaultClientApi = Nothing) As AlarmItemViewModel
        Dim alarmItem As New AnomalyAlarmViewModel()
        Try
            With alarmItem
                .DateItem = ae.EventTime
                .EventName = My.Resources.AnomalyEventControlTitle
                .EventType = CType(eventType, Constants.SystemType)
                .AlarmCategory = My.Resources.AnomalyEventControlTitle
                .IsRegisteredImage = False
                .IsRegisteredFeature = False
                .HasDetectionImage = False
                .IsAnomalyAlarmItem = True
                .IsAIVMDOrSoundItem = True

                ' The raw image data is passed through ResponseWrapper together with the optional
                ' client to get a base64 thumbnail. HasDetectionImage turns True only if that
                ' base64 decodes to a bitmap, so a failed decode still keeps Base64Detection but
                ' shows no image.
                If Not String.IsNullOrEmpty(ae.Image1Data) Then
                    Dim base64 As String = ResponseWrapper.GetThumbnailImageToBase64(ae.Image1Data, client)
                    .BitmapDetection = BaseViewModel.Base64ToImage(base64)
                    .Base64Detection = base64
                    If .BitmapDetection IsNot Nothing Then
                        .HasDetectionImage = True
                    End If
                End If

                Dim detailDisplay As New StringBuilder
                Dim area As String = ae.Area
                Dim areaName As String = ae.AreaName
                Dim areaRatio As String = ae.AlmAreaRatio

                ' All three lines are always written here. A missing value falls back to the
                ' not-available text, so the live Details layout is fixed at three lines.
                detailDisplay.Append(String.Format("{0}: {1} {2}",
                                                           My.Resources.AISceneChangeDetectionAreaTitle,
                                                            IIf(Not String.IsNullOrEmpty(area),
                                                                area, My.Resources.DisplayTextNotAvailable),
                                                               Environment.NewLine))
                detailDisplay.Append(String.Format("{0}: {1} {2}",
                                                My.Resources.AISceneChangeDetectionAreaNameTitle,
                                                 IIf(Not String.IsNullOrEmpty(areaName),
                                                    WebUtility.UrlDecode(areaName),
                                                    My.Resources.DisplayTextNotAvailable),
                                                Environment.NewLine))

                ' Other2, when it holds "name=value", overrides AlmAreaRatio with the part after
                ' the first "=". For example, "r=35" gives "35", shown as "35%"; "a=b=c" gives
                ' "b". Without an "=", the AlmAreaRatio value is kept.
                If Not String.IsNullOrEmpty(ae.Other2) AndAlso
                    ae.Other2.Split("="c).Length > 1 Then
                    areaRatio = String.Format("{0}", ae.Other2.Split("="c)(1))
                End If

                detailDisplay.Append(String.Format("{0}: {1}",
                                                My.Resources.AISceneChangeDetectionAreaRatioTitle,
                                                IIf(Not String.IsNullOrEmpty(areaRatio),
                                                    areaRatio & "%",
                                                    My.Resources.DisplayTextNotAvailable)))

                .Details = detailDisplay.ToString
                .ConfirmedStatus = ae.ConfirmedFlag
            End With
            Return alarmItem
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function
End Class
