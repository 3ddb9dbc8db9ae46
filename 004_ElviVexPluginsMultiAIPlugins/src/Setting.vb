''' <summary>
''' Serializable record for one plugin setting: a Long ID, Guid SettingID and PluginID, a payload as
''' a byte array or a string, and an integer DataType. Each property only reads and writes its
''' private backing field, with no validation or conversion. Because the class is marked
''' Serializable, a formatter that serializes it includes these backing fields, the byte array among
''' them.
''' </summary>
<Serializable()> _
Public Class Setting

    Public Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
        End Set
    End Property
    Private m_ID As Long

    Public Property SettingID() As Guid
        Get
            Return m_SettingID
        End Get
        Set(value As Guid)
            m_SettingID = value
        End Set
    End Property
    Private m_SettingID As Guid

    Public Property PluginID() As Guid
        Get
            Return m_PluginID
        End Get
        Set(value As Guid)
            m_PluginID = value
        End Set
    End Property
    Private m_PluginID As Guid

    Public Property BinaryData() As Byte()
        Get
            Return m_BinaryData
        End Get
        Set(value As Byte())
            m_BinaryData = Value
        End Set
    End Property
    Private m_BinaryData As Byte()

    Public Property CharData() As String
        Get
            Return m_CharData
        End Get
        Set(value As String)
            m_CharData = Value
        End Set
    End Property
    Private m_CharData As String


    Public Property DataType() As Integer
        Get
            Return m_DataType
        End Get
        Set(value As Integer)
            m_DataType = Value
        End Set
    End Property
    Private m_DataType As Integer

End Class
