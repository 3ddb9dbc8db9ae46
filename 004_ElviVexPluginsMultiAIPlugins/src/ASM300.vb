''' <summary>
''' Plain property holders describing a server and a camera. Neither class has any behavior. Numeric
''' identifiers are integers here, unlike the string identifiers used in AIServerInfo.
''' </summary>
Public Class ASM300Server
    Public Property ServerID As Integer
    Public Property ServerName As String
    Public Property IPAdrress As String
End Class

''' <summary>
''' Carries the camera's network, channel and equipment details, together with its credentials.
''' </summary>
Public Class ASM300Camera
    Public Property GetTarget As Integer
    Public Property FtpPortNo As Integer
    Public Property HTTPPort As Integer
    Public Property IPAddress As String
    Public Property EncChannelID As Integer
    Public Property DispCatalogName As String
    Public Property ChannelID As Integer
    Public Property TimeZone As Integer
    Public Property CameraName As String
    Public Property CameraID As Integer
    Public Property EquipmentID As Integer
    Public Property EquipmentType As Integer
    Public Property EquipmentName As String
    Public Property EquipmentIP As String
    Public Property AIPrivacyGuard As Integer
    Public Property MacAddress As String
    Public Property UserName As String
    Public Property Password As String
End Class
