' Builds the Sound alarm filter list from a list of alarm type keys. Five known keys get localized
' names, and any other key is shown as it is. The checked keys are saved to and restored from a
' past-event preset. EventItemValue always holds the raw key, and that is what the preset stores.
Imports System.Collections.ObjectModel


<Serializable>
Public Class SectionSoundAlarmViewModel
    Inherits SectionAlarmEvent

    Sub New()
        MyBase.New()
        SectionEventType = Constants.SystemType.Sound
    End Sub
    ''' <summary>
    ''' Replaces the whole list on each call; unlike the People section, earlier check marks are not
    ''' carried over.
    ''' </summary>
    Public Sub CreateSoundAlarmEvent(ByVal alarmEventTypes As List(Of String))

        If AlarmEventList Is Nothing Then
            AlarmEventList = New ObservableCollection(Of AlarmEventItem)
        End If
        AlarmEventList.Clear()

        For Each _AlarmEvent In alarmEventTypes
            Dim newAlarmEventItem As AlarmEventItem = Nothing
            ' Keys are matched exactly and case-sensitively; "Gunshot", for example, takes the
            ' Else branch and is shown raw.
            If _AlarmEvent = "gunshot" OrElse _AlarmEvent = "glass break" OrElse _AlarmEvent = "vehicle horn" OrElse _AlarmEvent = "yell" OrElse _AlarmEvent = "audio detection" Then
                Dim _SoundAlarmEventName As String = String.Empty
                If "gunshot".Equals(_AlarmEvent) Then
                    _SoundAlarmEventName = My.Resources.Resources.SoundGunShotTitle
                ElseIf "glass break".Equals(_AlarmEvent) Then
                    _SoundAlarmEventName = My.Resources.Resources.SoundGlassBreakTitle
                ElseIf "vehicle horn".Equals(_AlarmEvent) Then
                    _SoundAlarmEventName = My.Resources.Resources.SoundVehicleHornTitle
                ElseIf "yell".Equals(_AlarmEvent) Then
                    _SoundAlarmEventName = My.Resources.Resources.SoundYellTitle
                ElseIf "audio detection".Equals(_AlarmEvent) Then
                    _SoundAlarmEventName = My.Resources.Resources.SoundAudioDetectionTitle
                End If
                ' A known key whose resource text is empty is skipped rather than shown with a
                ' blank name.
                If Not String.IsNullOrEmpty(_SoundAlarmEventName) Then
                    newAlarmEventItem = New AlarmEventItem With {
                            .AlarmType = Constants.SystemType.Sound,
                            .IsCheckedEvent = False,
                            .EventItemName = _SoundAlarmEventName,
                            .EventItemValue = _AlarmEvent
                            }
                End If
            Else
                ' Unknown keys keep the key itself as both display name and value.
                newAlarmEventItem = New AlarmEventItem With {
                        .AlarmType = Constants.SystemType.Sound,
                        .IsCheckedEvent = False,
                        .EventItemName = _AlarmEvent,
                        .EventItemValue = _AlarmEvent
                        }

            End If

            If newAlarmEventItem IsNot Nothing Then AlarmEventList.Add(newAlarmEventItem)

        Next
        MyBase.AddHandlerForAlarmEventItem()

    End Sub
    Public Sub RemoveFilterDataItem(filterDataItem As FilterDataItem)
        MyBase.ClearFilterDataItem(filterDataItem)
    End Sub
    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
    End Sub

    Public Sub InitSoundAlarmEventPastEventTab()
        MyBase.AddHandlerForAlarmEventItem()
    End Sub

    ''' <summary>
    ''' Stores the EventItemValue keys of checked items, or an empty list when none are checked.
    ''' </summary>
    Public Sub AddNewPresetSoundSearch(ByRef userData As PastEventUserPresetData)
        Dim lstKeywordString As List(Of String) = New List(Of String)
        userData.SoundPreset.AlarmType = New List(Of String)
        If AlarmEventList IsNot Nothing AndAlso AlarmEventList.Count > 0 Then
            userData.SoundPreset.AlarmType.Clear()
            For Each item In AlarmEventList.Where(Function(a) a.IsCheckedEvent).ToList

                lstKeywordString.Add(item.EventItemValue)
            Next
        End If
        userData.SoundPreset.AlarmType = lstKeywordString
    End Sub

    ''' <summary>
    ''' Passes the stored keys to the base PresetFilterItemSelectionChanged to restore the checked
    ''' items.
    ''' </summary>
    Public Sub RestorePresetSoundSearch(ByRef userData As PastEventUserPresetData)
        PresetFilterItemSelectionChanged(userData.SoundPreset.AlarmType)
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
