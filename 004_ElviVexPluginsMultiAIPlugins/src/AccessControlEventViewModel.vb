' Builds alarm-list view models for access-control events, either from a live AccessControlEvent
' or from a stored AlarmItemResult for the past tab. Both factories follow the same path. They
' pick the localized name and lowercase category from the event type and fetch the camera snapshot
' for the event time from the client data store. They then fetch the registered person photo when
' a nonzero numeric ID is present. Image bytes go to Base64 and then to an image, and a failed
' decode falls back to the placeholder.
Imports ElviVex.PluginSDK
Imports Elvivex.LIB
Imports Elvivex.LIB.VITypes

Public Class AccessControlEventViewModel
    Inherits AlarmItemViewModel
    ''' <summary>
    ''' The live-tab factory uses the event's own EventTime both as the displayed date and as the
    ''' key for the camera snapshot lookup.
    ''' </summary>
    Public Shared Function CreateAccessControlEventForLiveTab(ByVal newEvent As AccessControlEvent) As AccessControlEventViewModel
        Dim acEventViewModel As New AccessControlEventViewModel()
        acEventViewModel.DateItem = newEvent.EventTime
        ' When AlarmItemType matches neither the alarm type nor the event type, EventName and
        ' AlarmCategory are left unset. The category is the enum name lowercased, so AccessAlarm
        ' becomes "accessalarm".
        If ServerEventItem.EventType.AccessControllerAlarm.Equals(newEvent.AlarmItemType) Then
            acEventViewModel.EventName = My.Resources.AccessAlarm
            acEventViewModel.AlarmCategory = Constants.AccessControlEventType.AccessAlarm.ToString.ToLower
        ElseIf ServerEventItem.EventType.AccessControllerEvent.Equals(newEvent.AlarmItemType) Then
            acEventViewModel.EventName = My.Resources.AccessEntry
            acEventViewModel.AlarmCategory = Constants.AccessControlEventType.AccessEntry.ToString.ToLower
        End If
        acEventViewModel.EventType = Constants.SystemType.AccessControl
        Dim imageData As Byte() = Nothing
        imageData = ClientPlugin.GetDataStore().GetCameraImageByTime(CType(newEvent.CameraId, Integer), newEvent.EventTime)
        ' HasDetectedImage becomes True only when bytes exist and decode to a non-null image. An
        ' empty or undecodable snapshot therefore still ends on the placeholder below.
        acEventViewModel.HasDetectedImage = False
        If imageData IsNot Nothing Then
            acEventViewModel.Base64Detection = BaseViewModel.ConvertByteDataToBase64String(imageData)
            acEventViewModel.BitmapDetection = BaseViewModel.Base64ToImage(acEventViewModel.Base64Detection)
            If acEventViewModel.BitmapDetection IsNot Nothing Then
                acEventViewModel.HasDetectedImage = True
            End If
        End If
        ' The fallback keeps BitmapDetection non-null for binding and clears Base64Detection, so
        ' it never keeps data that failed to decode.
        If acEventViewModel.HasDetectedImage = False Then
            acEventViewModel.BitmapDetection = BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
            acEventViewModel.Base64Detection = String.Empty
        End If
        Dim imgRegisteredData As Byte() = Nothing
        Dim customerID As Integer = 0
        ' TryParse leaves customerID at 0 for Nothing, empty or non-numeric text such as "abc", so
        ' the photo lookup is skipped. An ID of "0" is skipped the same way.
        Integer.TryParse(newEvent.CustomerID, customerID)
        If customerID <> 0 Then
            imgRegisteredData = ClientPlugin.GetDataStore().GetAccessControlCustomerPhoto(CType(newEvent.CameraId, Integer), customerID)
        End If
        ' IsRegisteredImage records whether a registered photo both arrived and decoded, and
        ' IsRegisteredImageEmpty below is always its inverse.
        If imgRegisteredData IsNot Nothing Then
            acEventViewModel.Base64Registered = BaseViewModel.ConvertByteDataToBase64String(imgRegisteredData)
            acEventViewModel.BitmapRegistered = BaseViewModel.Base64ToImage(acEventViewModel.Base64Registered)
            If acEventViewModel.BitmapRegistered IsNot Nothing Then
                acEventViewModel.IsRegisteredImage = True
            Else
                acEventViewModel.IsRegisteredImage = False
            End If
        Else
            acEventViewModel.IsRegisteredImage = False
        End If
        acEventViewModel.IsRegisteredFeature = False
        acEventViewModel.IsRegisteredImageEmpty = Not acEventViewModel.IsRegisteredImage
        ' For example, door "Gate 1" and detail "Granted" give "<DoorOrDevice>: Gate 1", a line
        ' break, then "<Detail>: Granted". The labels come from localized resources.
        acEventViewModel.Details = $"{My.Resources.DoorOrDevice}: {newEvent.DoorOrDevice}{System.Environment.NewLine}{My.Resources.Detail}: {newEvent.Detail}"
        Return acEventViewModel
    End Function

    ''' <summary>
    ''' The past-tab factory uses the caller's alarmDefaultDate for both DateItem and the snapshot
    ''' lookup, instead of any time from the record.
    ''' </summary>
    Public Shared Function CreateAccessControlEventForPastTab(ByVal newEvent As AlarmItemResult, ByVal alarmDefaultDate As Date) As AccessControlEventViewModel
        Dim acEventViewModel As New AccessControlEventViewModel()
        acEventViewModel.DateItem = alarmDefaultDate
        ' Category must equal the lowercase enum name exactly, because String.Equals compares
        ' case-sensitively. Mixed-case text such as "AccessControllerAlarm" matches neither
        ' branch.
        If VideoFilesLogType.AccessControllerAlarm.ToString.ToLower.Equals(newEvent.Category) Then
            acEventViewModel.EventName = My.Resources.AccessAlarm
            acEventViewModel.AlarmCategory = Constants.AccessControlEventType.AccessAlarm.ToString.ToLower
        ElseIf VideoFilesLogType.AccessControllerEvent.ToString.ToLower.Equals(newEvent.Category) Then
            acEventViewModel.EventName = My.Resources.AccessEntry
            acEventViewModel.AlarmCategory = Constants.AccessControlEventType.AccessEntry.ToString.ToLower
        End If
        acEventViewModel.EventType = Constants.SystemType.AccessControl
        Dim imageData As Byte() = Nothing
        imageData = ClientPlugin.GetDataStore().GetCameraImageByTime(CType(newEvent.CameraId, Integer), alarmDefaultDate)
        acEventViewModel.HasDetectedImage = False
        If imageData IsNot Nothing Then
            acEventViewModel.Base64Detection = BaseViewModel.ConvertByteDataToBase64String(imageData)
            acEventViewModel.BitmapDetection = BaseViewModel.Base64ToImage(acEventViewModel.Base64Detection)
            If acEventViewModel.BitmapDetection IsNot Nothing Then
                acEventViewModel.HasDetectedImage = True
            End If
        End If
        If acEventViewModel.HasDetectedImage = False Then
            acEventViewModel.BitmapDetection = BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
            acEventViewModel.Base64Detection = String.Empty
        End If
        Dim imgRegisteredData As Byte() = Nothing
        Dim customerID As Integer = 0
        ' Here the person ID comes from MatchingListId rather than CustomerID, and the same zero
        ' rule skips the photo lookup.
        Integer.TryParse(newEvent.MatchingListId, customerID)
        If customerID <> 0 Then
            imgRegisteredData = ClientPlugin.GetDataStore().GetAccessControlCustomerPhoto(CType(newEvent.CameraId, Integer), customerID)
        End If
        If imgRegisteredData IsNot Nothing Then
            acEventViewModel.Base64Registered = BaseViewModel.ConvertByteDataToBase64String(imgRegisteredData)
            acEventViewModel.BitmapRegistered = BaseViewModel.Base64ToImage(acEventViewModel.Base64Registered)
            If acEventViewModel.BitmapRegistered IsNot Nothing Then
                acEventViewModel.IsRegisteredImage = True
            Else
                acEventViewModel.IsRegisteredImage = False
            End If
        Else
            acEventViewModel.IsRegisteredImage = False
        End If
        acEventViewModel.IsRegisteredFeature = False
        acEventViewModel.IsRegisteredImageEmpty = Not acEventViewModel.IsRegisteredImage
        ' Door and detail come from the record's AccessControlDoor and AccessControlDetail fields,
        ' in the same two-line layout as the live tab.
        acEventViewModel.Details = $"{My.Resources.DoorOrDevice}: {newEvent.AccessControlDoor}{System.Environment.NewLine}{My.Resources.Detail}: {newEvent.AccessControlDetail}"
        Return acEventViewModel
    End Function

End Class
