''' <summary>
''' The two tabs of the face-alarm filter section (SectionFaceAlarmViewModel.SelectedFaceAlarmTab):
''' alarms of one watchlist, or alarms by event category.
''' </summary>
Public Enum SectionFaceAlarmTab As Integer
    WatchlistAlarmTab = 0
    GeneralAlarmTab = 1
End Enum
