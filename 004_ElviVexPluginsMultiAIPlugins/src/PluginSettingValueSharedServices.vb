''' <summary>
''' Column settings of the past-event result grid, shared by every grid (PastEventResultControl.xaml
''' binds them with x:Static): which columns show and the width of the two editable ones.
''' </summary>
Public NotInheritable Class PluginSettingValueSharedServices
    Public Shared ReadOnly Property AlarmCameraTitleVisibility As Boolean = True
    Public Shared ReadOnly Property AlarmEventNameTitleVisibility As Boolean = True
    Public Shared ReadOnly Property AlarmSimilarityTitleVisibility As Boolean = True
    Public Shared ReadOnly Property DisplayTextAlarmDateTimeVisibility As Boolean = True
    Public Shared ReadOnly Property DisplayTextAlarmActionsTakenVisibility As Boolean = True
    Public Shared ReadOnly Property DisplayTextAlarmCommentVisibility As Boolean = True
    Public Shared ReadOnly Property AlarmConfirmedStatusColumnWidth As DataGridLength = DataGridLength.Auto
    Public Shared ReadOnly Property AlarmCommentColumnWidth As DataGridLength = New DataGridLength(1, DataGridLengthUnitType.Star)
End Class
