' Stand-in for the ASM300 host SDK: the data types the host hands to the plug-in (members as the plug-in reads them).
Imports System.Collections.ObjectModel

Namespace ELVIVEXPLUGIN
    Public Enum EquipmentType
        Camera = 1
    End Enum
End Namespace

Namespace ASM300PluginSDK

    Public Class PluginSDKEquipmentModel
        Public Property EquipmentType As ELVIVEXPLUGIN.EquipmentType
        Public Property EquipmentId As Integer
        Public Property IPAddress As String
        ''' <summary>Cameras of this equipment by camera ID.</summary>
        Public Property CameraList As New Dictionary(Of Integer, PluginSDKCameraModel)
    End Class

    Public Class PluginSDKCameraModel
        Public Property CameraId As Integer
        Public Property CameraName As String
        Public Property IPAddress As String
        Public Property DispCatalogName As String
        Public Property GetTarget As Integer
        Public Property FtpPortNo As Integer
        Public Property HttpPortNo As Integer
        Public Property EncChannelId As Integer
        Public Property ChannelId As Integer
        Public Property TimeZone As Integer
        Public Property AIPrivacyGuard As Integer
    End Class

    Public Class PluginSDKUserModel
        Public Property UserId As String
        Public Property AdminFlag As Boolean
    End Class

    Public Class PluginSDKMapModel
        Public Property MapSeq As Integer
        Public Property MapName As String
        Public Property MapImage As Byte()
        Public Property CameraData As New Collection(Of PluginSDKMapCameraModel)
    End Class

    ''' <summary>A camera icon on a map; positions are in 1/10000 of the map's width and height.</summary>
    Public Class PluginSDKMapCameraModel
        Public Property CameraId As Integer
        Public Property XPosition As Integer
        Public Property YPosition As Integer
    End Class

    ''' <summary>An alarm the plug-in asks the host to show in its popup.</summary>
    Public Class AlarmDataModel
        Public Property Title As String
        Public Property SourceName As String
        Public Property InfoTitle1 As String
        Public Property InfoTitle2 As String
        Public Property InfoImageUrl1 As String
        Public Property InfoImageUrl2 As String
        Public Property GMT As Date
        Public Property SummerTime As Boolean
        ''' <summary>UTC offset in minutes.</summary>
        Public Property TimeZone As Integer
        Public Property EquipmentId As Integer
        Public Property CameraId As Integer
    End Class

End Namespace
