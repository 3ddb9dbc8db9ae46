''' <summary>
''' Holds the fixed strings that name alarm and event types. They fall into groups: a section label,
''' registration categories, lowercase detection values, and the capitalized forms named as received
''' alarms. Matching is by exact text, so each string's casing and spacing must be kept as is.
''' </summary>
Public Class SectionAlarmEventType
    Public Const ListedAll As String = "listed-alarm"
    Public Const RegisteredFaceDetection As String = "Registered face detection"
    Public Const RegisteredPeopleDetection As String = "Registered people detection"
    Public Const RegisteredVehicleDetection As String = "Registered vehicle detection"

    Public Const VIPValue As String = "VIP"
    Public Const EmployeeValue As String = "Employee"
    Public Const CriminalValue As String = "Criminal"

    Public Const OccupancyDetecitonAlarmReceived As String = "Occupancy detection"
    ''' <summary>
    ''' The received label for anomaly differs in wording from its value "anomaly" below, not only
    ''' in case.
    ''' </summary>
    Public Const AnomalyDetectionAlarmReceived As String = "AI Scene Change Detection"

    ''' <summary>
    ''' Lowercase values; each has a capitalized counterpart below, such as "gunshot" and "Gunshot",
    ''' which compare unequal under VB's default binary comparison.
    ''' </summary>
    Public Const GunshotValue As String = "gunshot"
    Public Const GlassBreakValue As String = "glass break"
    Public Const VehicleHornValue As String = "vehicle horn"
    Public Const YellValue As String = "yell"
    Public Const AudioDetectionValue As String = "audio detection"
    Public Const IntruderDetectionValue As String = "intruder detection"
    Public Const LoiteringDetectionValue As String = "loitering detection"
    Public Const CrossLineDetectionValue As String = "cross line detection"
    Public Const DirectionDetectionValue As String = "direction detection"

    Public Const GunshotAlarmReceived As String = "Gunshot"
    Public Const GlassBreakAlarmReceived As String = "Glass Break"
    Public Const VehicleHornAlarmReceived As String = "Vehicle horn"
    Public Const YellAlarmReceived As String = "Yell"
    Public Const AudioDetectionAlarmReceived As String = "Audio detection"
    Public Const IntruderDetectionAlarmReceived As String = "Intruder"
    Public Const LoiteringDetecitonAlarmReceived As String = "Loitering"
    Public Const DirectionDetectionAlarmReceived As String = "Direction"
    Public Const CrossLineDetecitonAlarmReceived As String = "Cross Line"

    Public Const OccupancyDetectionValue As String = "occupancy"
    Public Const AnomalyDetectionValue As String = "anomaly"

End Class
