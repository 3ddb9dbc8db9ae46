''' <summary>
''' Anomaly alarm section that adds nothing to its SectionAlarmEvent base.
''' </summary>
Public Class SectionAnomalyAlarmViewModel
    Inherits SectionAlarmEvent

#Region "Properties"
    Public Sub New()
        MyBase.New()

    End Sub
#End Region
End Class
