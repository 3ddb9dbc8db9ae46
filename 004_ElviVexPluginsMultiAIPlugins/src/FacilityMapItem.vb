' Describes one item placed on a facility map: its link type, name, direction and camera details.
' It is placed by X_Percent and Y_Percent and tied to its map through MapID. It is marked
' Serializable for runtime serialization.
Imports ElviVex.Plugins.MultiAIPlugins.Constants

<Serializable()> Public Class FacilityMapItem
    Public Property ItemID As Integer
    Public Property MapID As Integer
    Public Property Data As String
    Public Property LinkType As FacilityMapItemTypes
    Public Property Direction As Integer
    Public Property Name As String
    Public Property Length As Integer
    Public Property Range As Boolean
    Public Property Active As Boolean
    Public Property Y_Percent As Double
    Public Property X_Percent As Double
    Public Property LinkID As Integer

    Public Property CameraIp As String
    Public Property ChannelId As String

End Class
