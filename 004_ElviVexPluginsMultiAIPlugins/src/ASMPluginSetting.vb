Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Xml.Serialization


Public Class ASMPluginSetting
    ''' <summary>
    ''' Shared by the whole process and rewritten before every save or load, so the last caller's
    ''' plugin decides the path.
    ''' </summary>
    Public Shared _PluginSettingFilePath = String.Empty
    Public Shared _PresetSettingFilePath = String.Empty

    ''' <summary>
    ''' Builds both paths from the running WPF application's assembly folder, so Application.Current
    ''' must exist, unless the registry value PluginDataFolder names another folder. The two named
    ''' sub-plugins strip their own folder so they share the host's PluginData. For example,
    ''' X:\Host\SubPlugins\EventMonitorPlugin gives X:\Host\PluginData\PluginSetting.xml.
    ''' </summary>
    Private Shared Sub PluginSettingFilePath()

        Dim dllPath = Utilities.VIGetRegistryValue(AppConstant.PluginDataFolder)
        If String.IsNullOrEmpty(dllPath) Then dllPath = HostFolder()

        ' The name must match exactly. Any other plugin uses its own folder as it is.
        If (Plugin.PluginName = "EventMonitorPlugin") Then
            _PluginSettingFilePath = String.Format("{0}{1}", dllPath.Replace("\SubPlugins\EventMonitorPlugin", String.Empty), "\PluginData\PluginSetting.xml")
            _PresetSettingFilePath = String.Format("{0}{1}", dllPath.Replace("\SubPlugins\EventMonitorPlugin", String.Empty), "\PluginData\PresetSetting.xml")
        ElseIf (Plugin.PluginName = "RecordingSearchPlugin") Then
            _PluginSettingFilePath = String.Format("{0}{1}", dllPath.Replace("\SubPlugins\RecordingSearchPlugin", String.Empty), "\PluginData\PluginSetting.xml")
            _PresetSettingFilePath = String.Format("{0}{1}", dllPath.Replace("\SubPlugins\RecordingSearchPlugin", String.Empty), "\PluginData\PresetSetting.xml")
        Else
            _PluginSettingFilePath = String.Format("{0}{1}", dllPath, "\PluginData\PluginSetting.xml")
            _PresetSettingFilePath = String.Format("{0}{1}", dllPath, "\PluginData\PresetSetting.xml")
        End If

    End Sub

    Private Shared Function HostFolder() As String
        Return String.Format("{0}", System.IO.Path.GetDirectoryName(System.Windows.Application.Current.GetType().Assembly.Location))
    End Function

    ''' <summary>
    ''' The attribute settings have a file of their own beside PluginSetting.xml, which the setup
    ''' page rewrites with its settings only.
    ''' </summary>
    Private Shared Function AttributeSettingFilePath() As String
        Return CStr(_PluginSettingFilePath).Replace("\PluginSetting.xml", "\AttributeSetting.xml")
    End Function

    ''' <summary>
    ''' Makes the PluginData folder on the first save.
    ''' </summary>
    Private Shared Sub CreateSettingFolder(filePath As String)
        Directory.CreateDirectory(filePath.Substring(0, filePath.LastIndexOf("\"c)))
    End Sub

    ''' <summary>
    ''' Serializes on a thread-pool task. A missing PluginData folder is made; any failure, such as
    ''' denied access, is logged and returns False instead of throwing. File.Create overwrites, so
    ''' the list replaces all earlier settings, except on a preset save: both sub-plug-ins keep their
    ''' presets in PresetSetting.xml, each saving its own record, so the file's records of other IDs
    ''' are kept.
    ''' </summary>
    Public Shared Async Function SaveSettingsAsync(settings As List(Of SettingInfo), Optional presetSetting As Boolean = False) As Task(Of Boolean)

        'Add backward compatability
        ASMPluginSetting.PluginSettingFilePath()
        If presetSetting Then
            settings = (Await GetSettingsAsync(True)) _
                .Where(Function(kept) Not settings.Any(Function(saved) saved.SettingID = kept.SettingID)) _
                .Concat(settings).ToList()
        End If
        ' Paths are resolved on the calling thread before the task starts.
        Return Await Task.Factory.StartNew(Function()

                                               Dim result = False
                                               Try
                                                   Dim xmlFormatter As New List(Of SettingInfo)
                                                   ' The serializer is built for List(Of SettingInfo),
                                                   ' so the file's root matches what GetSettingsAsync
                                                   ' reads back.
                                                   Dim dataFormatter = New XmlSerializer(xmlFormatter.[GetType]())

                                                   CreateSettingFolder(CStr(If(presetSetting, _PresetSettingFilePath, _PluginSettingFilePath)))
                                                   Using settingWriter = New StringWriter()
                                                       If (presetSetting = True) Then
                                                           Using settingFileStream = File.Create(String.Format("{0}", _PresetSettingFilePath))
                                                               dataFormatter.Serialize(settingFileStream, settings)
                                                               settingFileStream.Close()
                                                           End Using
                                                       Else
                                                           Using settingFileStream = File.Create(String.Format("{0}", _PluginSettingFilePath))
                                                               dataFormatter.Serialize(settingFileStream, settings)
                                                               settingFileStream.Close()
                                                           End Using
                                                       End If
                                                   End Using

                                                   result = True

                                               Catch ex As Exception
                                                   Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
                                               End Try

                                               Return result
                                           End Function)
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the file is missing or unreadable, so a missing
    ''' file looks the same as having no settings. In Genetec (RequestAPI.GenetecPluginSetting set)
    ''' the settings are those of the plug-in role; the presets stay in their file.
    ''' </summary>
    Public Shared Async Function GetSettingsAsync(Optional presetSetting As Boolean = False) As Task(Of List(Of SettingInfo))
        Dim genetecSetting = RequestAPI.GetInstance().GenetecPluginSetting
        If genetecSetting IsNot Nothing AndAlso Not presetSetting Then
            Return (Await genetecSetting.GetGenetecSettingsAsync()) _
                .Select(Function(s) New SettingInfo With {.SettingID = s.SettingID, .PluginID = s.PluginID, .CharData = s.CharData}) _
                .ToList()
        End If
        'Add backward compatability
        ASMPluginSetting.PluginSettingFilePath()
        Return Await Task.Factory.StartNew(Function()
                                               Dim result = New List(Of SettingInfo)()
                                               Try
                                                   Dim settingsDeserialized As New List(Of SettingInfo)
                                                   Dim dataDeserialized = New XmlSerializer(settingsDeserialized.[GetType]())

                                                   ' The flag selects PresetSetting.xml over
                                                   ' PluginSetting.xml, so saving and loading must pass
                                                   ' the same value.
                                                   If (presetSetting = True) Then
                                                       Using settingsReader = New StreamReader(String.Format("{0}", _PresetSettingFilePath))
                                                           result = CType(dataDeserialized.Deserialize(settingsReader), List(Of SettingInfo))
                                                       End Using
                                                   Else
                                                       Using settingsReader = New StreamReader(String.Format("{0}", _PluginSettingFilePath))
                                                           result = CType(dataDeserialized.Deserialize(settingsReader), List(Of SettingInfo))
                                                       End Using
                                                   End If

                                               Catch ex As Exception
                                                   Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
                                               End Try

                                               Return result
                                           End Function)
    End Function
    ''' <summary>
    ''' The attribute settings (ID 1a37bee0-...), read as GetSettingsAsync reads its files: an empty
    ''' list when the file is missing or unreadable.
    ''' </summary>
    Public Shared Async Function GetSettingsAttributeAsync() As Task(Of List(Of SettingInfo))
        ASMPluginSetting.PluginSettingFilePath()
        Dim filePath = AttributeSettingFilePath()
        Return Await Task.Factory.StartNew(Function()
                                               Dim result = New List(Of SettingInfo)()
                                               Try
                                                   If File.Exists(filePath) Then
                                                       Using settingsReader = New StreamReader(filePath)
                                                           result = CType(New XmlSerializer(result.GetType()).Deserialize(settingsReader), List(Of SettingInfo))
                                                       End Using
                                                   End If
                                               Catch ex As Exception
                                                   Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
                                               End Try
                                               Return result
                                           End Function)
    End Function

    ''' <summary>
    ''' Replaces the whole attribute-settings file with settings. False, logged, on any failure.
    ''' </summary>
    Public Shared Async Function SaveAttributeSettingsAsync(settings As List(Of SettingInfo)) As Task(Of Boolean)
        ASMPluginSetting.PluginSettingFilePath()
        Dim filePath = AttributeSettingFilePath()
        Return Await Task.Factory.StartNew(Function()
                                               Try
                                                   CreateSettingFolder(filePath)
                                                   Using settingFileStream = File.Create(filePath)
                                                       Dim dataFormatter = New XmlSerializer(GetType(List(Of SettingInfo)))
                                                       dataFormatter.Serialize(settingFileStream, settings)
                                                   End Using
                                                   Return True
                                               Catch ex As Exception
                                                   Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
                                                   Return False
                                               End Try
                                           End Function)
    End Function

End Class
