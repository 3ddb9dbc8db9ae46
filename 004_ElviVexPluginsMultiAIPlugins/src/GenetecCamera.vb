''' <summary>
''' Plain data holder for one camera: its own and its server's GUIDs, names, icon, SDK role, network
''' address, hardware and firmware details, user name and password, and online and audio flags.
''' </summary>
Public Class GenetecCamera
    Public Property CameraID As Guid
    Public Property ServerID As Guid
    Public Property ServerName As String
    Public Property CameraName As String
    Public Property Icon As System.Windows.Media.ImageSource
    Public Property Role As Genetec.Sdk.Entities.Role
    Public Property CameraIP As String
    Public Property CameraMacAddress As String
    Public Property CameraModel As String
    Public Property CameraManaufacture As String
    Public Property HttpPort As String
    Public Property UserName As String
    Public Property Password As String
    Public Property HardwareVersion As String
    Public Property FirmwareVersion As String
    Public Property IsOnline As Boolean
    Public Property IsAudioEnabled As Boolean
End Class
