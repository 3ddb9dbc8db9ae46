Imports Genetec.Sdk.Plugin

''' <summary>
''' Describes the plugin to the Directory; every ID property returns the same GUID from
''' PluginGenetecDefinitions.
''' </summary>
Public Class GenetecPluginDescriptor
    Inherits PluginDescriptor


#Region "Properties"

    ''' <summary>
    ''' Shared so role subtypes can be compared without a descriptor instance, as the config
    ''' page does.
    ''' </summary>
    Public Shared ReadOnly Property AIPluginID As Guid
        Get
            Return PluginGenetecDefinitions.PluginID
        End Get
    End Property

    Public ReadOnly Property PluginID As Guid
        Get
            Return PluginGenetecDefinitions.PluginID
        End Get
    End Property

    ''' <summary>
    ''' Guid that uniquely identifies the plugin type.
    ''' </summary>
    Public Overrides ReadOnly Property PluginGuid() As Guid
        Get
            Return PluginGenetecDefinitions.PluginID
        End Get
    End Property

    ''' <summary>
    ''' Plugin name, as it will appear in the System Config Workspace.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return My.Resources.PluginName
        End Get
    End Property

    ''' <summary>
    ''' Plugin description, as it will appear in the System Config Workspace.
    ''' </summary>
    Public Overrides ReadOnly Property Description() As String
        Get
            Return My.Resources.PluginDescription
        End Get
    End Property

    Public Overrides ReadOnly Property SpecificDefaultConfig As String
        Get
            ' Returns Nothing, so no default configuration text is supplied.
            Return Nothing
        End Get
    End Property
#End Region

End Class
