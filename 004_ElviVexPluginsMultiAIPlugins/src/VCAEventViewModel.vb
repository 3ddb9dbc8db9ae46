' Builds alarm-list view models for VCA analytics events, from a live VCAEvent or a stored
' AlarmItemResult. Both factories always set the placeholder image and mark the registered image
' as empty, because no snapshot or photo is fetched for VCA events. Details read "<rule title>:
' <rule name>" and are built through CreateDetails.
Imports ElviVex.PluginSDK

Public Class VCAEventViewModel
    Inherits AlarmItemViewModel
    Public Shared Function CreateVCAEventForLiveTab(ByVal newEvent As VCAEvent) As VCAEventViewModel
        Dim vcaEventViewModel As New VCAEventViewModel()
        vcaEventViewModel.DateItem = newEvent.EventTime
        vcaEventViewModel.EventName = My.Resources.VCAEvent
        vcaEventViewModel.EventType = Constants.SystemType.VCA
        ' The alarm type is converted to String and used as the category, unlike access events,
        ' which use fixed lowercase names.
        vcaEventViewModel.AlarmCategory = CType(newEvent.AlarmItemType, String)

        vcaEventViewModel.HasDetectedImage = False
        If vcaEventViewModel.HasDetectedImage = False Then
            vcaEventViewModel.BitmapDetection = BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
            vcaEventViewModel.Base64Detection = String.Empty
        End If
        vcaEventViewModel.IsRegisteredFeature = False
        vcaEventViewModel.IsRegisteredImage = False
        vcaEventViewModel.IsRegisteredImageEmpty = Not vcaEventViewModel.IsRegisteredImage
        ' When Metadata is Nothing, Details is not assigned and keeps its default.
        If Not newEvent.Metadata Is Nothing Then
            Dim lstMetadata As String() = newEvent.Metadata.Split(","c)
            ' The rule name is the second comma-separated field, so "a,Line1,c,d" yields "<title>:
            ' Line1". With fewer than four fields, such as "a,Line1", Details is empty.
            If lstMetadata.Count >= 4 Then
                vcaEventViewModel.Details = CreateDetails(lstMetadata(1))
            Else
                vcaEventViewModel.Details = ""
            End If
        End If

        Return vcaEventViewModel
    End Function

    Public Shared Function CreateVCAEventForPastTab(ByVal newEvent As AlarmItemResult, ByVal alarmDefaultDate As Date) As VCAEventViewModel
        Dim vcaEventViewModel As New VCAEventViewModel()
        vcaEventViewModel.DateItem = alarmDefaultDate
        vcaEventViewModel.EventName = My.Resources.VCAEvent
        vcaEventViewModel.EventType = Constants.SystemType.VCA
        ' Past records take the category straight from AlarmType and the rule name from AlarmName,
        ' with no metadata parsing.
        vcaEventViewModel.AlarmCategory = newEvent.AlarmType

        vcaEventViewModel.HasDetectedImage = False
        If vcaEventViewModel.HasDetectedImage = False Then
            vcaEventViewModel.BitmapDetection = BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
            vcaEventViewModel.Base64Detection = String.Empty
        End If
        vcaEventViewModel.IsRegisteredFeature = False
        vcaEventViewModel.IsRegisteredImage = False
        vcaEventViewModel.IsRegisteredImageEmpty = Not vcaEventViewModel.IsRegisteredImage
        vcaEventViewModel.Details = CreateDetails(newEvent.AlarmName)
        Return vcaEventViewModel
    End Function

    ''' <summary>
    ''' Prefixes the localized analytic-rule title and is shared by both factories.
    ''' </summary>
    Private Shared Function CreateDetails(ByVal message As String) As String
        Return $"{My.Resources.VCAAnalyticRuleTitle}: {message}"
    End Function

End Class
