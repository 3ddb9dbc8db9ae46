' Holds connection settings as plain classes that Newtonsoft.Json serializes. There is a list of
' AI connection entries and one mobile server entry. Each property is tied to a fixed JSON key
' through JsonProperty, so renaming a property in code leaves the stored key unchanged.
Imports Newtonsoft.Json


Public Class ConnectionSetting
    <JsonProperty(PropertyName:="AIConnectionSettings")>
    Public Property AIConnectionSettings As List(Of AIConnectionSetting)
    <JsonProperty(PropertyName:="VIMobileServerSetting")>
    Public Property VIMobileServerSetting As VIMobileConnectionSetting

    Public Sub New()
        ' Starts the list empty, so a new object, or JSON that lacks this key, gives an empty list
        ' rather than Nothing.
        AIConnectionSettings = New List(Of AIConnectionSetting)
    End Sub
End Class

Public Class VIMobileConnectionSetting
    <JsonProperty(PropertyName:="MobileIPAddress")>
    Public Property MobileIPAddress As String
    <JsonProperty(PropertyName:="MobileHttpPort")>
    Public Property MobileHttpPort As String
    <JsonProperty(PropertyName:="MobileHttpsPort")>
    Public Property MobileHttpsPort As String
    <JsonProperty(PropertyName:="MobileStatusConnection")>
    Public Property MobileStatusConnection As String
    <JsonProperty(PropertyName:="MobileVersion")>
    Public Property MobileVersion As String
    <JsonProperty(PropertyName:="MobileHttpCheck")>
    Public Property MobileHttpCheck As Boolean
    <JsonProperty(PropertyName:="MobileHttpsCheck")>
    Public Property MobileHttpsCheck As Boolean
End Class
