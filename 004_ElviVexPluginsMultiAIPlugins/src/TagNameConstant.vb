''' <summary>
''' Tag name to identify control event
''' </summary>
Public Class TagNameConstant
    'Message Box Event
    Public Const OKButtonMessageBox = "OKButtonMessageBox"
    Public Const YesButtonMessageBox = "YesButtonMessageBox"
    ''' <summary>
    ''' The constant's name is spelled "Nutton" but its value is "NoButtonMessageBox". Code refers
    ''' to the name, and tag comparisons use the value.
    ''' </summary>
    Public Const NoNuttonMessageBox = "NoButtonMessageBox"

    'CLEAR box
    Public Const ClearButtonLiveEventTab = "ClearButtonLiveEventTab"
    Public Const ClearButtonPastEventTab = "ClearButtonPastEventTab"
    Public Const ClearButtonRecordingSearch = "ClearButtonRecordingSearch"

    'Playback button
    Public Const UpButtonStartPlaybackTime = "UpButtonStartPlaybackTime"
    Public Const DownButtonStartPlaybackTime = "DownButtonStartPlaybackTime"
    Public Const UpButtonEndPlaybackTime = "UpButtonEndPlaybackTime"
    Public Const DownButtonEndPlaybackTime = "DownButtonEndPlaybackTime"

    'Alarm receive port
    Public Const UpButtonAlarmReceivePort = "UpButtonAlarmReceivePort"
    Public Const DownButtonAlarmReceivePort = "DownButtonAlarmReceivePort"

    'Save and Cancel Preference window
    Public Const CancelButtonPreferenceWindow = "CancelButtonPreferenceWindow"
    Public Const SaveButtonPreferenceWindow = "SaveButtonPreferenceWindow"

    'ViewName for TabItem
    Public Const LiveEventTabTag = "LiveEventTabTag"
    ''' <summary>
    ''' Most values repeat their constant's name, so a tag read from a control can be matched
    ''' against these texts directly.
    ''' </summary>
    Public Const PastEventTabTag = "PastEventTabTag"
    Public Const ConnectionTabTag = "ConnectionTabTag"
    Public Const UserManagementTabTag = "UserManagementTabTag"
    ''' <summary>
    ''' The value has a lower-case "c" ("MapcontainerTabTag"). A case-sensitive comparison against
    ''' "MapContainerTabTag" does not match it.
    ''' </summary>
    Public Const MapContainerTabTag = "MapcontainerTabTag"
    Public Const DetectedInfoTabTag = "DetectedInfoTabTag"
    Public Const CameraInfoTabTag = "CameraInfoTabTag"
    Public Const RecordingSearchTabTag = "RecordingSearchTabTag"
    Public Const EventMonitorTabTag = "EventMonitorTabTag"

    'Exit Vehicle Watchlist setup
    Public Const CancelButtonVehicleWatchlist = "CancelButtonVehicleWatchlist"
    Public Const SaveButtonVehicleWatchlist = "SaveButtonVehicleWatchlist"

    ''' <summary>
    ''' Not part of any group above. Its value equals its name.
    ''' </summary>
    Public Const ExportButton = "ExportButton"
End Class
