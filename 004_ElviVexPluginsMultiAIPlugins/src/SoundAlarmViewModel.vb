' Builds sound-detection alarm entries from past search results or live events. It maps known
' sound kinds to localized titles and shows the detection level and threshold as a two-line
' Details text. Past results and live events spell the sound kinds differently, so each factory
' has its own title table. Errors are logged and Nothing is returned.
Imports System.Reflection
Imports ASM300PluginSDK
Imports ASM300PluginSDK.Constants
Public Class SoundAlarmViewModel
    Inherits AlarmItemViewModel

    ''' <summary>
    ''' EventName first takes AlarmName. The Select below replaces it only for the five known
    ''' lower-case AlarmType values; any other type keeps AlarmName.
    ''' </summary>
    Public Shared Function CreateAlarmPastEventTab(eventType As Constants.SystemType, alarmSearch As AlarmItemResult, alarmDefaultDate As Date)
        Dim alarmItem As New SoundAlarmViewModel()
        Try
            With alarmItem
                .DateItem = alarmDefaultDate
                .EventName = alarmSearch.AlarmName
                .EventType = eventType
                .AlarmCategory = alarmSearch.AlarmType
                .DetectedThumbnailKey = alarmSearch.DetectedThumbnail
                .ConfirmedStatus = alarmSearch.NotificationConfirmedFlag
                .Comment = alarmSearch.Comment

                .IsRegisteredImage = False
                .IsRegisteredFeature = False
                .IsAIVMDOrSoundItem = True

                Select Case alarmSearch.AlarmType
                    Case "gunshot"
                        .EventName = My.Resources.SoundGunShotTitle
                    Case "yell"
                        .EventName = My.Resources.SoundYellTitle
                    Case "vehicle horn"
                        .EventName = My.Resources.SoundVehicleHornTitle
                    Case "glass break"
                        .EventName = My.Resources.SoundGlassBreakTitle
                    Case "audio detection"
                        .EventName = My.Resources.SoundAudioDetectionTitle
                End Select

                ' The level and threshold lines appear only when AudioDetect is present. For
                ' example, level 70 and threshold 50 give "<Level>: 70 " with a newline, then
                ' "<Threshold>: 50".
                If alarmSearch.AudioDetect IsNot Nothing Then
                    .Details = String.Format("{0}: {1} {2}{3}: {4}",
                                             My.Resources.Level, alarmSearch.AudioDetect.Level,
                                             Environment.NewLine,
                                             My.Resources.DisplayTextThreshold, alarmSearch.AudioDetect.Threshold)
                End If
            End With
            Return alarmItem
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Here EventName is never set from the event itself; a name is assigned only when AlertName
    ''' matches one of the capitalised labels below. The lower-cased category throws on Nothing, and
    ''' that exception is logged and gives a Nothing result.
    ''' </summary>
    Public Shared Function CreateAlarmLiveEvenTab(eventType As Constants.SystemType, ae As AlarmEvent, Optional client As DefaultClientApi = Nothing)
        Dim alarmItem As New SoundAlarmViewModel()
        Try
            With alarmItem
                .DateItem = ae.EventTime
                .EventType = eventType
                .AlarmCategory = ae.Category.ToLower
                .HasDetectionImage = False
                .ConfirmedStatus = ae.ConfirmedFlag
                .Img1Name = ae.Image1Name
                .Img2Name = ae.Image2Name
                ' The live labels are spelled differently from the past-result keys ("Gunshot"
                ' versus "gunshot", "Glass Break" versus "glass break"), so the two tables must be
                ' kept separate.
                Select Case ae.AlertName
                    Case "Gunshot"
                        .EventName = My.Resources.SoundGunShotTitle
                    Case "Yell"
                        .EventName = My.Resources.SoundYellTitle
                    Case "Vehicle horn"
                        .EventName = My.Resources.SoundVehicleHornTitle
                    Case "Glass Break"
                        .EventName = My.Resources.SoundGlassBreakTitle
                    Case "Audio detection"
                        .EventName = My.Resources.SoundAudioDetectionTitle
                End Select
                If Not String.IsNullOrEmpty(ae.Image1Data) Then
                    Dim base64 As String = ResponseWrapper.GetThumbnailImageToBase64(ae.Image1Data, client)
                    .BitmapDetection = BaseViewModel.Base64ToImage(base64)
                    .Base64Detection = base64
                    If .BitmapDetection IsNot Nothing Then
                        .HasDetectionImage = True
                    End If
                End If
                .IsRegisteredImage = False
                .IsRegisteredFeature = False
                .IsAIVMDOrSoundItem = True
                ' Live events carry the level in Other1 and the threshold in Other2. Unlike the
                ' past tab, the two lines are always written, even when those values are empty.
                Dim details As String = String.Format("{0}: {1} {2}{3}: {4}",
                                         My.Resources.Level, ae.Other1,
                                         Environment.NewLine,
                                         My.Resources.DisplayTextThreshold, ae.Other2)
                .Details = details
            End With
            Return alarmItem
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
