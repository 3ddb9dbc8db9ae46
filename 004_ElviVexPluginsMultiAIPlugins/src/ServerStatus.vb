' Maps a server status JSON object onto typed properties through Newtonsoft.Json attributes. Every
' reading stays the string the server sent. The usage figures arrive as lists of strings, and the
' operating-system details arrive as a list of OperatingSystem objects.
Imports Newtonsoft.Json
Public Class ServerStatus
    <JsonProperty(PropertyName:="connection")>
    Public Property connection As String
    <JsonProperty(PropertyName:="disk_free")>
    Public Property DiskFree As String
    <JsonProperty(PropertyName:="disk_total")>
    Public Property DiskTotal As String
    ''' <summary>
    ''' CPU, memory, disk-access and network figures are lists of strings rather than single values,
    ''' and nothing here parses them into numbers.
    ''' </summary>
    <JsonProperty(PropertyName:="cpu_usage_total")>
    Public Property CPUUsageTotal As List(Of String)
    <JsonProperty(PropertyName:="cpu_usage_ai")>
    Public Property CPUUsageAI As List(Of String)
    <JsonProperty(PropertyName:="memory_usage_total")>
    Public Property MemoryUsageTotal As List(Of String)
    <JsonProperty(PropertyName:="memory_usage_ai")>
    Public Property MemoryUsageAI As List(Of String)
    <JsonProperty(PropertyName:="disk_access")>
    Public Property DiskAccess As List(Of String)
    <JsonProperty(PropertyName:="network_usage")>
    Public Property NetworkUsage As List(Of String)

    ''' <summary>
    ''' Here os_info maps to a list, whereas AISystemVersion maps its own os_info key to a single
    ''' OSInfo object.
    ''' </summary>
    <JsonProperty(PropertyName:="os_info")>
    Public Property OperatingSystem As List(Of OperatingSystem)
End Class

''' <summary>
''' Each operating-system setting is kept as the raw string received.
''' </summary>
Public Class OperatingSystem
    <JsonProperty(PropertyName:="rev")>
    Public Property Rev As String
    <JsonProperty(PropertyName:="windows_update")>
    Public Property WindowsUpdate As String
    <JsonProperty(PropertyName:="tamper_protection")>
    Public Property TamperProtection As String
    <JsonProperty(PropertyName:="fast_boot")>
    Public Property FastBoot As String
    <JsonProperty(PropertyName:="defrag")>
    Public Property Defrag As String

    <JsonProperty(PropertyName:="virtual_memory")>
    Public Property VirtualMemory As String
End Class
