Partial Public Class Constants
    ''' <summary>
    ''' Number formats of the alarm result counts (EventMonitorViewModel: "1,234 alarms (5,000 in
    ''' total)"), for Utilities.FormatNumber.
    ''' </summary>
    Public NotInheritable Class AlarmTypeConst
        ''' <summary>Whole number with its digits grouped by three.</summary>
        Public Const ThreeDecimal As String = "#,##0"
    End Class
End Class
