''' <summary>
''' Holds the single plugin GUID that the descriptor and the config page compare against.
''' </summary>
Public Class PluginGenetecDefinitions
    ' PLUGIN GUID - Warning: Changing this guid will impact users using a previous version of the plugin.
    'Must be unique for every plugin. (Used to identify the plugin when it is loaded)
    Public Shared ReadOnly PluginID As New Guid("8a0bdf92-e2b0-4f55-9186-f318e1cdfb6b")
End Class
