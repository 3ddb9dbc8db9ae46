''' <summary>
''' Creates occupancy-detection alarm items for the past-event and live tabs, marking each as an
''' AIVMD-or-sound item with no registered image or feature. Details holds three lines: count,
''' threshold and area. The past-event factory reads these from the Occupancy block and AreaID and
''' skips Details when Occupancy is Nothing. It assigns Comment while AllowUpdateAlarm is False, so
''' no request is sent. The live factory decodes the detection image with the optional client and
''' sets HasDetectionImage only when a bitmap results. It takes the three values from Other1, Other2
''' and Area. Both factories log exceptions and return Nothing.
''' </summary>
Public Class OccupancyAlarmViewModel
    Inherits AlarmItemViewModel

    Public Sub New()
        MyBase.New()
    End Sub
    Public Shared Function CreateAlarmPastEventTab(ByVal eventType As Constants.SystemType, ByVal alarmSearch As AlarmItemResult, ByVal alarmDefaultDate As Date) As Object
        Try
            Dim occupancyAlarmItem As New OccupancyAlarmViewModel()
            occupancyAlarmItem.DateItem = alarmDefaultDate
            occupancyAlarmItem.EventName = My.Resources.DisplayTextOccupancyDetection
            occupancyAlarmItem.EventType = eventType
            occupancyAlarmItem.DetectedThumbnailKey = alarmSearch.DetectedThumbnail
            occupancyAlarmItem.ConfirmedStatus = alarmSearch.NotificationConfirmedFlag
            occupancyAlarmItem.Comment = alarmSearch.Comment
            occupancyAlarmItem.IsRegisteredImage = False
            occupancyAlarmItem.IsRegisteredFeature = False
            occupancyAlarmItem.IsAIVMDOrSoundItem = True
            If Not alarmSearch.Occupancy Is Nothing Then
                occupancyAlarmItem.Details = String.Format("{0}: {1} {2}{3}: {4} {5}{6}:{7}", My.Resources.OccupancyCountTitle, alarmSearch.Occupancy.Count, Environment.NewLine, My.Resources.OccupancyThresholdTitle, alarmSearch.Occupancy.Threshold, Environment.NewLine, My.Resources.OccupancyAreaTitle, alarmSearch.AreaID)
            End If
            Return occupancyAlarmItem
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    Public Shared Function CreateAlarmLiveEvenTab(ByVal eventType As Constants.SystemType, ByVal ae As AlarmEvent, Optional ByVal client As DefaultClientApi = Nothing) As Object
        Try
            Dim occupancyAlarmItem As OccupancyAlarmViewModel = New OccupancyAlarmViewModel()
            occupancyAlarmItem.DateItem = ae.EventTime
            occupancyAlarmItem.EventName = My.Resources.DisplayTextOccupancyDetection
            occupancyAlarmItem.EventType = eventType
            occupancyAlarmItem.ConfirmedStatus = ae.ConfirmedFlag
            occupancyAlarmItem.HasDetectionImage = False
            occupancyAlarmItem.IsRegisteredImage = False
            occupancyAlarmItem.IsRegisteredFeature = False
            occupancyAlarmItem.IsAIVMDOrSoundItem = True
            occupancyAlarmItem.Img1Name = ae.Image1Name
            occupancyAlarmItem.Img2Name = ae.Image2Name
            If Not String.IsNullOrEmpty(ae.Image1Data) Then
                Dim detectetionBase64 As String = ResponseWrapper.GetThumbnailImageToBase64(ae.Image1Data, client)
                occupancyAlarmItem.BitmapDetection = BaseViewModel.Base64ToImage(detectetionBase64)
                occupancyAlarmItem.Base64Detection = detectetionBase64
                If Not occupancyAlarmItem.BitmapDetection Is Nothing Then
                    occupancyAlarmItem.HasDetectionImage = True
                End If
            End If
            Dim detailString As String = String.Format("{0}: {1} {2}{3}: {4} {5}{6}: {7}", My.Resources.OccupancyCountTitle, ae.Other1, Environment.NewLine, My.Resources.OccupancyThresholdTitle, ae.Other2, Environment.NewLine, My.Resources.OccupancyAreaTitle, ae.Area)
            occupancyAlarmItem.Details = detailString

            Return occupancyAlarmItem
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

End Class
