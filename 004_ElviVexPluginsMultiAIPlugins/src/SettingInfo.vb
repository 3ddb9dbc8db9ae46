''' <summary>
''' Saving table
''' </summary>
''' <remarks></remarks>

<Serializable()> _
Public Class SettingInfo
    ''' <summary>
    ''' One serialisable stored setting row, identified by ID plus setting and plugin GUIDs.
    ''' </summary>
    Public Property ID As Long

	Public Property SettingID As Guid

	Public Property PluginID As Guid

	Public Property BinaryData As Byte()

	Public Property CharData As String

	Public Property DataType As Integer

End Class
