' Builds the access-control event filter and turns the user's ticks into event-type strings.
' InitAccessControlFilter must run before GetEventTypes, because it fills AlarmEventList with the
' two unchecked items that the later loop reads.
Imports System.Collections.ObjectModel
Imports ElviVex.Core.Definition

Public Class AccessControlFilterViewModel
	Inherits SectionAlarmEvent

	Public Sub New()
		SectionEventType = Constants.SystemType.AccessControl
	End Sub

	Public Sub InitAccessControlFilter()
		AlarmEventList = New ObservableCollection(Of AlarmEventItem) From {
			New AlarmEventItem() With {
				.IsCheckedEvent = False,
				.EventItemValue = Constants.AccessControlEventType.AccessAlarm.ToString.ToLower(),
				.EventItemName = My.Resources.AccessAlarm
			},
			New AlarmEventItem() With {
				.IsCheckedEvent = False,
				.EventItemValue = Constants.AccessControlEventType.AccessEntry.ToString.ToLower(),
				.EventItemName = My.Resources.AccessEntry
			}
		}
		AddHandlerForAlarmEventItem()
	End Sub

	''' <summary>
	''' Returns the lowercased values of the checked items, such as "accessalarm". When nothing is
	''' checked the flag stays True and both types are returned, so an empty selection filters on
	''' every access-control event.
	''' </summary>
	Friend Function GetEventTypes() As List(Of String)
		Dim retVal As New List(Of String)
		Dim bCheckAll As Boolean = True
		For Each item In AlarmEventList
			If item.IsCheckedEvent Then
				retVal.Add(item.EventItemValue)
				bCheckAll = False
			End If
		Next
		If bCheckAll Then
			retVal.Add(Constants.AccessControlEventType.AccessAlarm.ToString.ToLower())
			retVal.Add(Constants.AccessControlEventType.AccessEntry.ToString.ToLower())
		End If
		Return retVal
	End Function

End Class
