Public Class LPRItem
    Public Property PlateID As String
    Public Property DisplayText As String
    ''' <summary>
    ''' A recording-search LPR preset item: the filter's key (licenseplate, country_code,
    ''' issuing_entity, speed, vehicle_brand, vehicle_model) and its value.
    ''' </summary>
    Public Property KeyValue As String
    Public Property ValueText As String
    ''' <summary>
    ''' Both lists start empty rather than Nothing.
    ''' </summary>
    Public Property PlateIDList As New List(Of Integer)
    Public Property LicensePlateList As New List(Of String)
End Class
