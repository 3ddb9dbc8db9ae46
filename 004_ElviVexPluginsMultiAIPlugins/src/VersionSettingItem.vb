''' <summary>
''' Both classes are plain containers of string values with no logic. LatestVersionItem carries a
''' LastUpdated value plus one string per component.
''' </summary>
Public Class LatestVersionItem
    Public Property LastUpdated As String
    Public Property ActiveGuardserver_VMS As String
    Public Property ActiveGuardserver_ASM300 As String
    Public Property VIplugin As String
    Public Property Genetecplugin As String
    Public Property ASM300plugin_global As String
    Public Property ASA100UX As String
    Public Property ASE335WUX As String
End Class

''' <summary>
''' Each value here has a matching ...Latest value, letting a caller compare the two.
''' </summary>
Public Class VersionSettingItem
    Public Property ActiveGuardserver As String
    Public Property ActiveGuardPlugin As String
    Public Property ActiveGuardserverLatest As String
    Public Property ActiveGuardPluginLatest As String
    Public Property ASA100UXLatest As String
    Public Property ASE335WUXLatest As String
End Class
