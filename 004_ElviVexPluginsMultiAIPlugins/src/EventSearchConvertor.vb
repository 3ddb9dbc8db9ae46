''' <summary>
''' Turns a past-event search result into the view model for the past-event tab of its alarm type.
''' CreateAlarmItem switches on AlarmType, and for "listed-alarm" also on AlarmName to pick face,
''' people or vehicle. Each branch passes a fixed system type, the search item and the default date
''' to that view model's factory. An unknown AlarmType, or a listed alarm with an unknown name,
''' returns Nothing, so callers must check the result.
''' </summary>
Public Class EventSearchConvertor

    Public Shared Function CreateAlarmItem(ByVal alarmSearch As AlarmItemResult, ByVal alarmDefaultDate As Date) As AlarmItemViewModel
        Dim result As AlarmItemViewModel = Nothing
        Select Case alarmSearch.AlarmType
            Case "listed-alarm"
                Select Case alarmSearch.AlarmName
                    Case "Registered face detection"
                        result = FaceAlarmViewModel.CreateAlarmPastEventTab(Constants.SystemType.Face, alarmSearch, alarmDefaultDate)
                    Case "Registered people detection"
                        result = PeopleAlarmViewModel.CreateAlarmPastEventTab(Constants.SystemType.People, alarmSearch, alarmDefaultDate)
                    Case "Registered vehicle detection"
                        result = VehicleAlarmViewModel.CreateAlarmPastEventTab(Constants.SystemType.Vehicle, alarmSearch, alarmDefaultDate)
                End Select
            ' Only the listed-alarm branch looks at AlarmName; every other type is picked by
            ' AlarmType alone.
            Case "cross line detection", "direction detection", "intruder detection", "loitering detection"
                result = AIVmdAlarmViewModel.CreateAlarmPastEventTab(Constants.SystemType.Aivmd, alarmSearch, alarmDefaultDate)
            Case "audio detection", "gunshot", "yell", "glass break", "vehicle horn"
                result = SoundAlarmViewModel.CreateAlarmPastEventTab(Constants.SystemType.Sound, alarmSearch, alarmDefaultDate)

            Case "occupancy"
                result = OccupancyAlarmViewModel.CreateAlarmPastEventTab(Constants.SystemType.PeopleCount, alarmSearch, alarmDefaultDate)

            Case "anomaly"
                result = AnomalyAlarmViewModel.CreateAlarmPastEventTab(Constants.SystemType.Anomaly, alarmSearch, alarmDefaultDate)

        End Select
        Return result
    End Function

End Class
