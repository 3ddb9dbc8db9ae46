' Defines the JSON shape of the plugin's connection settings. One PluginConnectionSetting holds a
' list of AI server entries and a single recorder entry, and Newtonsoft.Json writes each property
' under a key equal to its own name. Ports, status and version are kept as strings, while the HTTP
' and HTTPS check flags are Booleans.
Imports Newtonsoft.Json

Public Class PluginConnectionSetting
    Public Sub New()
        ' The list is created here, so a new instance exposes an empty list rather than Nothing;
        ' RecorderServerSetting has no such default and starts as Nothing.
        AIConnectionSettings = New List(Of AIConnectionSetting)

    End Sub

    <JsonProperty(PropertyName:="AIConnectionSettings")>
    Public Property AIConnectionSettings() As List(Of AIConnectionSetting)

    <JsonProperty(PropertyName:="RecorderServerSetting")>
    Public Property RecorderServerSetting() As RecorderConnectionSetting
End Class

Public Class AIConnectionSetting

    Public Sub New()
    End Sub

    <JsonProperty(PropertyName:="ServerName")>
    Public Property ServerName() As String
    <JsonProperty(PropertyName:="IPAddress")>
    Public Property IPAddress() As String
    <JsonProperty(PropertyName:="HttpPort")>
    Public Property HttpPort() As String
    <JsonProperty(PropertyName:="HttpsPort")>
    Public Property HttpsPort() As String
    <JsonProperty(PropertyName:="Username")>
    Public Property Username() As String
    ''' <summary>
    ''' Salt is stored as its own string next to Password; nothing in these classes combines the
    ''' two.
    ''' </summary>
    <JsonProperty(PropertyName:="Salt")>
    Public Property Salt() As String
    <JsonProperty(PropertyName:="Password")>
    Public Property Password() As String
    <JsonProperty(PropertyName:="StatusConnection")>
    Public Property StatusConnection() As String

    <JsonProperty(PropertyName:="WebAccess")>
    Public Property WebAccess() As String

    <JsonProperty(PropertyName:="Version")>
    Public Property Version() As String

    <JsonProperty(PropertyName:="MultiAISoftVersion")>
    Public Property MultiAISoftVersion() As String
    <JsonProperty(PropertyName:="HttpCheck")>
    Public Property HttpCheck As Boolean
    <JsonProperty(PropertyName:="HttpsCheck")>
    Public Property HttpsCheck As Boolean

    ''' <summary>
    ''' IsDefault is a separate flag on each entry, and nothing here limits how many entries in the
    ''' list may set it.
    ''' </summary>
    <JsonProperty(PropertyName:="IsDefault")>
    Public Property IsDefault As Boolean

End Class
''' <summary>
''' Mirrors the AI entry's address, port, credential, status and check fields, with a Recorder
''' prefix on each key, and has no server name, web access, version or IsDefault field.
''' </summary>
Public Class RecorderConnectionSetting

    <JsonProperty(PropertyName:="RecorderIPAddress")>
    Public Property RecorderIPAddress() As String
    <JsonProperty(PropertyName:="RecorderHttpPort")>
    Public Property RecorderHttpPort() As String
    <JsonProperty(PropertyName:="RecorderHttpsPort")>
    Public Property RecorderHttpsPort() As String
    <JsonProperty(PropertyName:="RecorderUsername")>
    Public Property RecorderUsername() As String
    <JsonProperty(PropertyName:="RecorderSalt")>
    Public Property RecorderSalt() As String
    <JsonProperty(PropertyName:="RecorderPassword")>
    Public Property RecorderPassword() As String
    <JsonProperty(PropertyName:="RecorderStatusConnection")>
    Public Property RecorderStatusConnection() As String
    <JsonProperty(PropertyName:="RecorderHttpCheck")>
    Public Property RecorderHttpCheck As Boolean
    <JsonProperty(PropertyName:="RecorderHttpsCheck")>
    Public Property RecorderHttpsCheck As Boolean


End Class
