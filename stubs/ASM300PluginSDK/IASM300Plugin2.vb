' Stand-in for the ASM300 host SDK: the plug-in interface the host loads, as the plug-in implements it.
Namespace ASM300PluginSDK

    Public Enum PluginMode
        LaunchPlugin
        LaunchSettings
    End Enum

    Public Interface IASM300Plugin2
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property IconPathData As String
        ReadOnly Property ExternalCGIs As String()
        ReadOnly Property SubPlugins As String()
        ReadOnly Property ProductName As String
        ReadOnly Property ProductCode As String
        ReadOnly Property VendorName As String
        ReadOnly Property NoSettings As Boolean
        Sub Run(mode As PluginMode)
    End Interface

End Namespace
