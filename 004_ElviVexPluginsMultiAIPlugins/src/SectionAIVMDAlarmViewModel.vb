' Builds and manages the AI VMD alarm-type filter list for one section of the search panel, on top
' of SectionAlarmEvent. CreateAIVMDAlarmEvent fills the inherited AlarmEventList from raw type
' strings and then attaches item handlers. Saving a preset records the raw values of the checked
' items, and restoring hands those values back to the base selection logic.
Imports System.Collections.ObjectModel
Imports VMS_Win_AI.LanguageManager
Imports ASM300PluginSDK
Imports Newtonsoft.Json
Imports ElviVex.Plugins.MultiAIPlugins.Constants
<Serializable()>
Public Class SectionAIVMDAlarmViewModel
    Inherits SectionAlarmEvent


    ''' <summary>
    ''' Tags this section as the Aivmd system type.
    ''' </summary>
    Public Sub New()
        SectionEventType = Constants.SystemType.Aivmd
    End Sub

    ''' <summary>
    ''' A Nothing argument leaves the current list untouched. Otherwise the list is rebuilt from
    ''' scratch in input order, with every item unchecked and duplicates kept.
    ''' </summary>
    Public Overloads Sub CreateAIVMDAlarmEvent(alarmEventTypes As List(Of String))
        If alarmEventTypes IsNot Nothing Then
            If (AlarmEventList Is Nothing) Then
                AlarmEventList = New ObservableCollection(Of AlarmEventItem)()
            End If
            AlarmEventList.Clear()
            For Each eventItem In alarmEventTypes
                Dim alarmEvent As AlarmEventItem = Nothing
                ' The four known types get localized titles while keeping the raw string as
                ' EventItemValue, and a known type whose title resource is empty is skipped. Any
                ' other string is added with itself as the display name, so an unknown type shows
                ' its raw text.
                If eventItem = "intruder detection" OrElse eventItem = "loitering detection" OrElse eventItem = "cross line detection" OrElse eventItem = "direction detection" Then
                    Dim eventName As String = String.Empty
                    If eventItem.Equals("intruder detection") Then
                        eventName = My.Resources.AIVMDIntruderDetectionTitle
                    ElseIf eventItem.Equals("loitering detection") Then
                        eventName = My.Resources.AIVMDLoiteringDetectionTitle
                    ElseIf eventItem.Equals("cross line detection") Then
                        eventName = My.Resources.AIVMDCrossLineDetecitonTitle
                    ElseIf eventItem.Equals("direction detection") Then
                        eventName = My.Resources.AIVMDDirectionDectectionTitle
                    End If
                    If Not String.IsNullOrEmpty(eventName) Then
                        alarmEvent = New AlarmEventItem() With {.AlarmType = Constants.SystemType.Aivmd, .IsCheckedEvent = False, .EventItemName = eventName, .EventItemValue = eventItem}
                    End If
                Else
                    alarmEvent = New AlarmEventItem() With {.AlarmType = Constants.SystemType.Aivmd, .IsCheckedEvent = False, .EventItemName = eventItem, .EventItemValue = eventItem}
                End If
                If alarmEvent IsNot Nothing Then
                    AlarmEventList.Add(alarmEvent)
                End If
            Next
            ' Handlers are attached only after the list is rebuilt, so every new item is covered.
            AddHandlerForAlarmEventItem()
        End If
    End Sub

    Public Overloads Sub RemoveFilterDataItem(filterDataItem As FilterDataItem)
        ClearFilterDataItem(filterDataItem)
    End Sub

    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
    End Sub

    Public Sub InitAIVMDAlarmEventPastEventTab()
        AddHandlerForAlarmEventItem()
    End Sub

    ''' <summary>
    ''' userData.AiVmdPreset must already exist. Its AlarmType is replaced with the raw values of
    ''' the checked items, so an empty or missing AlarmEventList stores an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Sub AddNewPresetAivmdSearch(ByRef userData As PastEventUserPresetData)
        Dim alarmEvents As List(Of String) = New List(Of String)()
        userData.AiVmdPreset.AlarmType = New List(Of String)
        If AlarmEventList IsNot Nothing AndAlso AlarmEventList.Count > 0 Then
            userData.AiVmdPreset.AlarmType.Clear()
            For Each eventItem In AlarmEventList.Where(Function(x) x.IsCheckedEvent).ToList()
                alarmEvents.Add(eventItem.EventItemValue)
            Next
        End If
        userData.AiVmdPreset.AlarmType = alarmEvents
    End Sub

    ''' <summary>
    ''' Hands the saved raw type strings to the inherited selection logic; presetData and its
    ''' AiVmdPreset must not be Nothing.
    ''' </summary>
    Public Sub RestorePresetAIVMDSearch(presetData As PastEventUserPresetData)
        PresetFilterItemSelectionChanged(presetData.AiVmdPreset.AlarmType)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
