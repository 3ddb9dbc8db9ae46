''' <summary>
''' Custom-alarm section carrying only the inherited camera list, with no alarm type.
''' </summary>
Public Class SectionCustomAlarmRequest
    Inherits SectionAlarmRequest

End Class
