''' <summary>
''' Turns a live alarm event into the view model for its alarm type. CreateAlarmItem gets a type
''' from the alert name through GetEventType. It then makes that type face when Image1Name is
''' "Detected face", and calls the live-tab factory of the matching view model. Every factory gets
''' the optional client except the Other one. A result with no detection image gets a placeholder
''' bitmap, and any exception is logged and gives Nothing.
''' </summary>
Public Class EventNotifyConvertor

    Public Shared Function CreateAlarmItem(ByVal alarmEvent As AlarmEvent, Optional ByVal client As DefaultClientApi = Nothing) As AlarmItemViewModel
        Try
            Dim result As AlarmItemViewModel = Nothing
            Dim alarmType = GetEventType(alarmEvent.AlertName)
            ' The image name check comes after the alert name lookup and wins over it. For
            ' example, an "Intruder" alert whose Image1Name is "Detected face" is built as a face
            ' alarm, not an AI VMD alarm.
            If "Detected face".Equals(alarmEvent.Image1Name) Then
                alarmType = Constants.SystemType.Face
            End If
            Select Case alarmType
                Case Constants.SystemType.Face
                    result = FaceAlarmViewModel.CreateAlarmLiveEventTab(alarmType, alarmEvent, client)
                Case Constants.SystemType.People
                    result = PeopleAlarmViewModel.CreateAlarmLiveEventTab(alarmType, alarmEvent, client)
                Case Constants.SystemType.Aivmd
                    result = AIVmdAlarmViewModel.CreateAlarmLiveEventTab(alarmType, alarmEvent, client)
                Case Constants.SystemType.Sound
                    result = SoundAlarmViewModel.CreateAlarmLiveEvenTab(alarmType, alarmEvent, client)
                Case Constants.SystemType.PeopleCount
                    result = OccupancyAlarmViewModel.CreateAlarmLiveEvenTab(alarmType, alarmEvent, client)
                Case Constants.SystemType.Other
                    result = OtherAlarmViewModel.CreateAlarmLiveEvenTab(alarmType, alarmEvent)
                Case Constants.SystemType.Vehicle
                    result = VehicleAlarmViewModel.CreateAlarmLiveEventTab(alarmType, alarmEvent, client)
                Case Constants.SystemType.Anomaly
                    result = AnomalyAlarmViewModel.CreateAlarmLiveEventTab(alarmType, alarmEvent, client)
            End Select
            ' A result without a detection image gets the placeholder picture, and its base64 is
            ' emptied so the bitmap and the base64 don't disagree.
            If Not result Is Nothing AndAlso Not result.HasDetectionImage Then
                result.BitmapDetection = BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
                result.Base64Detection = String.Empty
            End If
            Return result
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps an alert name to a system type by exact match on the listed names. Any other name,
    ''' Nothing included, maps to Other. For example, "Glass Break" gives Sound and "Occupancy
    ''' detection" gives PeopleCount.
    ''' </summary>
    Private Shared Function GetEventType(ByVal category As String) As Integer
        Dim result As String = -1
        Select Case category
            ' Face
            Case "VIP", "Employee", "Criminal"
                result = Constants.SystemType.Face
            ' People
            Case "Registered people detection"
                result = Constants.SystemType.People
            ' Vehicle
            Case "Registered vehicle detection"
                result = Constants.SystemType.Vehicle
            ' Sound
            Case "Gunshot", "Glass Break", "Vehicle horn", "Yell", "Audio detection"
                result = Constants.SystemType.Sound

            ' AI VMD
            Case "Intruder", "Loitering", "Cross Line", "Direction"
                result = Constants.SystemType.Aivmd

            ' OCCUPANCY
            Case "Occupancy detection"
                result = Constants.SystemType.PeopleCount

            'Anomaly
            Case "AI Scene Change Detection"
                result = Constants.SystemType.Anomaly
            Case Else
                result = Constants.SystemType.Other
        End Select
        Return result
    End Function

    Private Shared Function ConvertToTitleCase(ByVal str As String) As String
        Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(str)
    End Function

End Class
