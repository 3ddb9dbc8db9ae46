''' <summary>
''' Holds the string keys, one constant each, under which plugin-wide values such as user, camera,
''' map and AI server lists are stored and looked up. Each value repeats its constant's name, except
''' AIServerCameraList.
''' </summary>
Public Class PluginCacheKey
    Public Const ASM300AvailableCommands As String = "ASM300AvailableCommands"
    Public Const DisplayMagnification As String = "DisplayMagnification"
    Public Const DisplayMagnificationOld As String = "DisplayMagnificationOld"
    Public Const ASM300UserList As String = "ASM300UserList"
    Public Const ASM300CurrentUser As String = "ASM300CurrentUser"
    Public Const ASM300CameraList As String = "ASM300CameraList"
    Public Const ASM300AvailableCameras As String = "ASM300AvailableCameras"
    Public Const ASM300EquipmentList As String = "ASM300EquipmentList"
    Public Const ASM300AvailableMapList As String = "ASM300AvailableMapList"
    Public Const ASM300UserAvailableMapList As String = "ASM300UserAvailableMapList"
    Public Const ASM300MapList As String = "ASM300MapList"

    Public Const CurrentAIServer As String = "CurrentAIServer"
    Public Const CurrentAIServerConnecting As String = "CurrentAIServerConnecting"
    Public Const AIServerListInfo As String = "AIServerListInfo"
    ''' <summary>
    ''' Its value is "AIServerList", so lookups by this constant and by that literal hit the same
    ''' entry.
    ''' </summary>
    Public Const AIServerCameraList As String = "AIServerList"
    Public Const ConnectionData As String = "ConnectionData"

End Class
