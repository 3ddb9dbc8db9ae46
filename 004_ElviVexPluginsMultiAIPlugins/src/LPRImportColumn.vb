''' <summary>
''' Collects column names for importing licence plate records. The first five are snake_case field
''' keys, and the rest are spaced, capitalised header labels, so the two sets must not be mixed when
''' matching columns.
''' </summary>
Public Class LPRImportColumn
    Public Const LicensePlateNumber As String = "license_plate_number"
    Public Const Country As String = "country"
    Public Const IssuingEntity As String = "issuing_entity"
    Public Const OwnerFirstName As String = "owner_first_name"
    Public Const OwnerLastName As String = "owner_last_name"

    Public Const LicensePlateNumberVI As String = "License Plate"
    Public Const CountryStateVI As String = "Country/State"
    Public Const Year As String = "Year"
    Public Const Make As String = "Make"
    Public Const Model As String = "Model"
    Public Const Color As String = "Color"
    Public Const FirstName As String = "First Name"
    Public Const LastName As String = "Last Name"
    Public Const ThreatLevel As String = "Threat Level"
End Class
