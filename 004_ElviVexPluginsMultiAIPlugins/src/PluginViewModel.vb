''' <summary>
''' Holds plain permission flags and a display message for the plugin. Each property just stores and
''' returns its backing field, the permission flags start as False and MessageDisplay starts as
''' Nothing. The setters raise no change notification, unlike the other view models beside it. A
''' bound view therefore sees new values only when it reads the properties again or gets a new
''' object.
''' </summary>
Public Class PluginViewModel
#Region "Define variable"

    Private _HasPluginSettingPermission As Boolean = False
    Public Property HasPluginSettingPermission() As Boolean
        Get
            Return _HasPluginSettingPermission
        End Get
        Set(value As Boolean)
            _HasPluginSettingPermission = value
        End Set
    End Property

    Private _HasRecodingSearchPermission As Boolean = False
    Public Property HasRecodingSearchPermission() As Boolean
        Get
            Return _HasRecodingSearchPermission
        End Get
        Set(value As Boolean)
            _HasRecodingSearchPermission = value
        End Set
    End Property

    Private _HasEventMonitorPermission As Boolean = False
    Public Property HasEventMonitorPermission() As Boolean
        Get
            Return _HasEventMonitorPermission
        End Get
        Set(value As Boolean)
            _HasEventMonitorPermission = value
        End Set
    End Property

    Private _MessageDisplay As String
    Public Property MessageDisplay() As String
        Get
            Return _MessageDisplay
        End Get
        Set(ByVal value As String)
            _MessageDisplay = value
        End Set
    End Property

    Private _HasPluginPermision As Boolean = False
    Public Property HasPluginPermision() As Boolean
        Get
            Return _HasPluginPermision
        End Get
        Set(value As Boolean)
            _HasPluginPermision = value
        End Set
    End Property

#End Region
End Class
