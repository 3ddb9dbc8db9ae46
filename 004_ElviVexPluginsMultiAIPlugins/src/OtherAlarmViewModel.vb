' Builds alarm list entries for alarm types that have no dedicated view model. The search result's
' or live event's own fields are shown as-is instead of localized titles. Both factories log any
' exception and return Nothing.
Imports System.Reflection
Imports ASM300PluginSDK
Imports ASM300PluginSDK.Constants
Public Class OtherAlarmViewModel
    Inherits AlarmItemViewModel

    ''' <summary>
    ''' With no As clause, the function returns Object, so callers must cast. The event name is the
    ''' raw AlarmType and Details stays empty; confirmed status and comment are not copied.
    ''' </summary>
    Public Shared Function CreateAlarmPastEventTab(eventType As Constants.SystemType, alarmSearch As AlarmItemResult, alarmDefaultDate As Date)
        Dim alarmItem As New OtherAlarmViewModel()
        Try
            With alarmItem
                .DateItem = alarmDefaultDate
                .EventName = alarmSearch.AlarmType
                .EventType = eventType
                .AlarmCategory = String.Empty
                .DetectedThumbnailKey = alarmSearch.DetectedThumbnail
                .IsRegisteredImage = False
                .IsRegisteredFeature = False
                .IsAIVMDOrSoundItem = True

                .Details = String.Empty
            End With
            Return alarmItem
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The category is lower-cased, so a Nothing Category throws; the exception is caught and
    ''' logged, and Nothing is returned.
    ''' </summary>
    Public Shared Function CreateAlarmLiveEvenTab(eventType As Constants.SystemType, ae As AlarmEvent)
        Dim alarmItem As New OtherAlarmViewModel()
        Try
            With alarmItem
                .DateItem = ae.EventTime
                .EventName = ae.AlertName
                .EventType = eventType
                .AlarmCategory = ae.Category.ToLower
                .Img1Name = ae.Image1Name
                .Img2Name = ae.Image2Name
                .HasDetectionImage = False
                ' Image1Data is treated as base64 directly, without the thumbnail fetch that other
                ' alarm types use. HasDetectionImage follows whether it decodes to a bitmap.
                If Not String.IsNullOrEmpty(ae.Image1Data) Then
                    .BitmapDetection = BaseViewModel.Base64ToImage(ae.Image1Data)
                    .Base64Detection = ae.Image1Data
                    If .BitmapDetection IsNot Nothing Then
                        .HasDetectionImage = True
                    End If
                End If
                .IsRegisteredImage = False
                .IsRegisteredFeature = False
                .IsAIVMDOrSoundItem = True

                ' Other1 is shown verbatim as the detail text.
                .Details = ae.Other1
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
