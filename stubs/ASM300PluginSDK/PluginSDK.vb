' Stand-in for the ASM300 host SDK: the host's language strings that the plug-in's XAML binds through x:Static.
Namespace Plugin

    Public Class PluginSDK
        Public Shared Property Language As New PluginSDKLanguage
    End Class

    ''' <summary>Texts in the host's language; a run sets them.</summary>
    Public Class PluginSDKLanguage
        Public Property ucSectionSoundAlarmContent As String
        Public Property ucSectionAnomalyAlarmContent As String
    End Class

End Namespace
