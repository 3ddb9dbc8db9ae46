Public Class LPRItem
    Public Property PlateID As String
    Public Property DisplayText As String
    ''' <summary>
    ''' Both lists start empty rather than Nothing.
    ''' </summary>
    Public Property PlateIDList As New List(Of Integer)
    Public Property LicensePlateList As New List(Of String)
End Class
