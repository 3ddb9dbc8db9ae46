''' <summary>
''' Holds the lowercase string keys for person and vehicle attributes, grouped as head, body, worn
''' items, mask, bag, shoes and vehicle. Each key is a compile-time constant, so every caller that
''' builds or compares attribute keys shares one spelling.
''' </summary>
Public Class AttributeConstant
    Public Const Gender As String = "gender"
    Public Const Age As String = "age"

    'head
    Public Const Hair As String = "hair"

    'body
    Public Const Top As String = "top"
    Public Const Bottom As String = "bottom"

    'wear facade
    Public Const Sunglasses As String = "sunglasses"
    Public Const Beard As String = "beard"

    'wear mask
    Public Const Mask As String = "mask"

    'Carry bag
    Public Const Bag As String = "bag"

    'shoes
    Public Const Shoes As String = "shoes"

    'Vehicle
    Public Const VehicleSpeed As String = "vehiclespeed"
    Public Const VehicleType As String = "vehicletype"
    Public Const VehicleColor As String = "vehiclecolor"
    Public Const Direction As String = "direction"
    Public Const CountryState As String = "countrystate"
    Public Const BrandModel As String = "brandmodel"
    Public Const Owner As String = "owner"
End Class
