Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports Newtonsoft.Json

''' <summary>
''' The plug-in's setup as far as it runs without WPF: the settings files with the AI-server
''' connection, the user levels and the attribute settings (ASMPluginSetting, read by
''' PluginConfigUtils), the preferences (PreferenceViewModel) and the update check
''' (AIPluginViewModel) with its version XML served on 127.0.0.1. The setup page's own view models
''' cannot be made under Mono: ServerConnection holds a WPF image, PluginDefinitions a WPF icon, and
''' RequestAPI's GET carries a body through private .NET Framework members. PluginData sits in a
''' folder of the test (registry value PluginDataFolder).
''' </summary>
<Collection("Process-wide state")>
Public Class SetupTests
    Implements IDisposable

    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "setup-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _SavedValues As New Dictionary(Of String, String)

    Public Sub New()
        For Each name In {AppConstant.PluginDataFolder, AppConstant.LatestVersionUrl, "PlaybackMode", "PrePlaybackTime", "RepeatPlaybackDuration",
                          "ShowLastestAlarm", "OpenLiveMonitorReceiveAlarm", "PopupDisplayReceiveAlarm", "MultiServerLiveAlarm", "AlarmReceivePort"}
            _SavedValues(name) = Utilities.VIGetRegistryValue(name)
        Next
        Utilities.VISetRegistryValue(AppConstant.PluginDataFolder, _Folder, "")
        ASM300PluginSDK.PluginSDKHost.Users.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using key = Registry.CurrentUser.CreateSubKey(Utilities.RegistryKeyPath)
            For Each saved In _SavedValues
                If String.IsNullOrEmpty(saved.Value) Then key.DeleteValue(saved.Key, False) Else key.SetValue(saved.Key, saved.Value)
            Next
        End Using
        ASM300PluginSDK.PluginSDKHost.Users.Clear()
        PluginConfigUtils.AIServerCheck = Nothing
        If Directory.Exists(_Folder) Then Directory.Delete(_Folder, True)
    End Sub

    ''' <summary>An AI server as PluginSetupViewModel.CreateSettings stores it: password under a new salt.</summary>
    Private Shared Function StoredServer(name As String, port As Integer, version As String, password As String) As AIConnectionSetting
        Dim salt = Utilities.AES256PackUK(Utilities.RandomString())
        Return New AIConnectionSetting With {.ServerName = name, .IPAddress = "127.0.0.1", .HttpPort = port.ToString(), .HttpsPort = "8091",
            .Username = "admin", .Salt = salt, .Password = Utilities.AES256Encrypt(password, salt), .StatusConnection = "Connected",
            .Version = version, .MultiAISoftVersion = "1.6.0.1", .HttpCheck = True}
    End Function

    Private Shared Function Setting(id As String, value As Object) As SettingInfo
        Return New SettingInfo With {.SettingID = New Guid(id), .CharData = JsonConvert.SerializeObject(value)}
    End Function

    Private Shared Function ClosedPort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ' AdminSetupViewModel.SaveConfigAsync → ASMPluginSetting.SaveSettingsAsync; the plug-in reads it
    ' back through PluginConfigUtils.LoadAuthenticate (RequestAPI.InitialDefaultClientAPI). The
    ' attribute settings (AttributeSettingViewModel) keep a file of their own.
    <Fact>
    Public Async Function FirstRunStartsEmptyAndTheSavedServerIsReadBackWithItsPasswordEncrypted() As Task
        Assert.Empty(Await ASMPluginSetting.GetSettingsAsync(False))
        Assert.Empty(Await ASMPluginSetting.GetSettingsAsync(True))
        Assert.Empty(Await ASMPluginSetting.GetSettingsAttributeAsync())
        Assert.True(Await PluginConfigUtils.LoadAuthenticate())
        Assert.Empty(PluginConfigUtils.AIServerConnections)
        ' A server just added (AddNewAIServerConnection → OnServerConnectionChanged) has no salt yet,
        ' the recorder's item no password either: both are encrypted as they are.
        Assert.NotEmpty(Utilities.AES256Encrypt(String.Empty, Nothing))
        Assert.NotEmpty(Utilities.AES256Encrypt(Nothing, Nothing))

        ' The PluginData folder does not exist yet: the first save makes it.
        Assert.True(Await ASMPluginSetting.SaveAttributeSettingsAsync(New List(Of SettingInfo) From {
            Setting("1a37bee0-ff50-4234-adf4-9ca5c7c607ab", {New AttributeSettingItem With {.Name = "owner", .IsChecked = False}})}))
        Dim connection As New PluginConnectionSetting()
        connection.AIConnectionSettings.AddRange({StoredServer("Server B", 8090, "v2.0", "pässword 1"), StoredServer("Server A", 8090, "-", "other")})
        Assert.True(Await ASMPluginSetting.SaveSettingsAsync(New List(Of SettingInfo) From {Setting("9dbf5693-a21d-4a67-bd88-69cd3f579a01", connection)}))
        Dim fileText = File.ReadAllText(Path.Combine(_Folder, "PluginData", "PluginSetting.xml"))
        Assert.Contains("Server B", fileText)
        Assert.DoesNotContain("pässword 1", fileText)

        Assert.True(Await PluginConfigUtils.LoadAuthenticate())
        ' A server never connected (version "-") is not offered; the one left is the selected one.
        Dim server = Assert.Single(PluginConfigUtils.AIServerConnections)
        Assert.True(server.IsSelected)
        Dim selected = PluginConfigUtils.AIConnectionSetting
        Assert.Equal("Server B", selected.ServerName)
        Assert.Equal("pässword 1", Utilities.AES256Decrypt(selected.Password, selected.Salt))
        ' Saving the setup page did not take the attribute settings with it.
        Assert.Contains("owner", Assert.Single(Await ASMPluginSetting.GetSettingsAttributeAsync()).CharData)
    End Function

    ' A server with neither HTTP nor HTTPS ticked is not offered, and the selection goes to one that is:
    ' the one flagged default, else the first by name.
    <Fact>
    Public Async Function TheSelectedServerIsOneThatIsOffered() As Task
        Dim noProtocol = StoredServer("Server A", 8090, "v2.0", "a")
        noProtocol.HttpCheck = False
        Dim connection As New PluginConnectionSetting()
        connection.AIConnectionSettings.AddRange({noProtocol, StoredServer("Server C", 8090, "v2.0", "c"), StoredServer("Server B", 8090, "v2.0", "b")})
        Assert.True(Await ASMPluginSetting.SaveSettingsAsync(New List(Of SettingInfo) From {Setting("9dbf5693-a21d-4a67-bd88-69cd3f579a01", connection)}))
        Assert.True(Await PluginConfigUtils.LoadAuthenticate())
        Dim selected = PluginConfigUtils.AIConnectionSetting
        ' GetServerAIConnectionSetting keeps the stored order (no server is flagged default).
        Dim listed = (Await PluginConfigUtils.GetServerAIConnectionSetting()).Where(Function(s) s.IsSelected).Select(Function(s) s.AIServer.ServerName).ToArray()
        connection.AIConnectionSettings(1).IsDefault = True
        Assert.True(Await ASMPluginSetting.SaveSettingsAsync(New List(Of SettingInfo) From {Setting("9dbf5693-a21d-4a67-bd88-69cd3f579a01", connection)}))
        Assert.True(Await PluginConfigUtils.LoadAuthenticate())
        Dim defaultSelected = PluginConfigUtils.AIConnectionSetting
        ' No servers again for the tests after this one.
        Assert.True(Await ASMPluginSetting.SaveSettingsAsync(New List(Of SettingInfo) From {Setting("9dbf5693-a21d-4a67-bd88-69cd3f579a01", New PluginConnectionSetting())}))
        Assert.True(Await PluginConfigUtils.LoadAuthenticate())
        Assert.Equal("Server B", selected?.ServerName)
        Assert.Equal({"Server C"}, listed)
        Assert.Equal("Server C", defaultSelected?.ServerName)
    End Function

    ' PreferenceControl.SaveButton_Click → PreferenceViewModel.SaveConfig; the window reads them with
    ' LoadConfig when it opens, the players the pre-playback time with Utilities.GetPrePlaybackTime.
    ' (The time and port setters can show a WPF message, so Mono can't run them: the time is stored
    ' in the registry as they store it.)
    <Fact>
    Public Sub PreferencesAreSavedAndReadBack()
        Using key = Registry.CurrentUser.CreateSubKey(Utilities.RegistryKeyPath)
            For Each name In _SavedValues.Keys.Skip(2)
                key.DeleteValue(name, False)
            Next
        End Using
        Assert.Equal(5, Utilities.GetPrePlaybackTime())
        Dim preferences = PreferenceViewModel.GetInstance()
        preferences.LoadConfig()
        Assert.Equal("5", preferences.StartPlaybackTime)
        Assert.Equal("1819", preferences.AlarmReceivePort)
        Assert.True(preferences.IsPopupDisplayReceiveAlarm)
        Assert.False(preferences.IsDisableDuration)

        preferences.SelectedOption = 1
        preferences.IsOpenLiveMonitorReceiveAlarm = True
        preferences.IsMultiServerLiveAlarm = True
        preferences.IsPopupDisplayReceiveAlarm = False
        preferences.ShowLatestAlarm = True
        Assert.True(preferences.SaveConfig())
        Assert.True(Utilities.VISetRegistryValue(AppConstant.PrePlaybackTime, 12, ""))

        preferences.SelectedOption = 0
        preferences.IsMultiServerLiveAlarm = False
        preferences.LoadConfig()
        Assert.Equal(1, preferences.SelectedOption)
        Assert.True(preferences.IsDisableDuration)
        Assert.True(preferences.IsOpenLiveMonitorReceiveAlarm)
        Assert.True(preferences.IsMultiServerLiveAlarm)
        Assert.False(preferences.IsPopupDisplayReceiveAlarm)
        Assert.True(preferences.ShowLatestAlarm)
        Assert.Equal("12", preferences.StartPlaybackTime)
        Assert.Equal(12, Utilities.GetPrePlaybackTime())
    End Sub

    ' The setup page's user and module levels, as UserManagementViewModel.CreateSettings writes them
    ' (user names lower-cased); PluginConfigUtils gives each host user their level and the
    ' watchlists it opens.
    <Fact>
    Public Async Function UserLevelsAreStoredPerUserAndOpenTheWatchlistsOfTheirLevel() As Task
        For Each user In {"Bob", "Carol"}
            ASM300PluginSDK.PluginSDKHost.Users.Add(New ASM300PluginSDK.PluginSDKUserModel With {.UserId = user, .AdminFlag = False})
        Next
        ASM300PluginSDK.PluginSDKHost.Users.Add(New ASM300PluginSDK.PluginSDKUserModel With {.UserId = "Root", .AdminFlag = True})
        ' Modules in the order of UserManagementViewModel: face, people, vehicle watchlists.
        Dim moduleNames = New UserManagementViewModel().ModuleLevelList.Select(Function(m) m.FunctionName).ToArray()
        Dim modules As New Dictionary(Of String, String) From {
            {moduleNames(0), "True False True False False False"}, {moduleNames(1), "True False False False False False"}, {moduleNames(2), "True False False False False False"}}
        Dim users As New Dictionary(Of String, Integer?) From {{"bob", 2}, {"carol", 0}, {"root", 3}}
        Assert.True(Await ASMPluginSetting.SaveSettingsAsync(New List(Of SettingInfo) From {
            Setting("49a29844-4528-4328-ae54-bda34f953f4a", modules), Setting("48a1579d-a3e3-438f-a92f-f58c2dfd1478", users)}))

        Assert.True(Await PluginConfigUtils.LoadAuthenticate())
        ' Admins show level 0 and cannot be changed.
        Assert.Equal({"Bob 2 True", "Carol 0 True", "Root 0 False"},
                     PluginConfigUtils.UserSettings.Select(Function(u) $"{u.UserName} {u.Level} {u.IsLevelEnabled}"))

        ' The current user is the host's first user, an admin if there is one: admins may use every
        ' watchlist, Bob (level 2) the face watchlist only.
        Assert.Equal(Tuple.Create(True, True, True), PluginConfigUtils.AuthenticateUser())
        ASM300PluginSDK.PluginSDKHost.Users.RemoveAt(2)
        Assert.Equal(Tuple.Create(True, False, False), PluginConfigUtils.AuthenticateUser())
    End Function

    ' AIPluginViewModel.SettingNotificationUpgradeVersion reads the vendor's version XML (registry
    ' value LatestVersionUrl on this machine) with HttpWebRequestV2 and compares it with the
    ' plug-in's and the AI server's versions. The server's own version comes through RequestAPI,
    ' which cannot send under Mono, so that part is seen failing: no notice.
    <Fact>
    Public Sub UpdateCheckReadsTheVersionsServedFromThisMachine()
        Using server As New LocalAIServer(Function(route, body) "<xml_data><ASM300plugin_global>1.7.0.0</ASM300plugin_global><ActiveGuardserver_ASM300>1.6.0.1</ActiveGuardserver_ASM300></xml_data>")
            Utilities.VISetRegistryValue(AppConstant.LatestVersionUrl, $"http://127.0.0.1:{server.Port}/LatestVersion.xml", "")

            ' Built by hand: SettingNotificationUpgradeVersion fetches after RequestAPI.GetSystemInfo, which Mono can't send.
            Dim latest = AIPluginViewModel.ExtractLatestVersionItem(New HttpWebRequestV2().GetRequestWithQueryParameter(Utilities.VIGetRegistryValue(AppConstant.LatestVersionUrl)))
            Assert.Equal("1.7.0.0", latest.ASM300plugin_global)
            Assert.Equal("1.6.0.1", latest.ActiveGuardserver_ASM300)
            Assert.Equal(String.Empty, latest.VIplugin)
            Assert.True(Utilities.CompareVersion("1.6.0.1", latest.ASM300plugin_global))
            Assert.Equal({"GET /LatestVersion.xml"}, server.Requests.Select(Function(r) r.Key))
        End Using
        ' Another root than xml_data gives no versions.
        Assert.Null(AIPluginViewModel.ExtractLatestVersionItem("<versions><VIplugin>2.0</VIplugin></versions>").VIplugin)

        ' An admin with a connected AI server that does not answer gets no notice.
        ASM300PluginSDK.PluginSDKHost.Users.Add(New ASM300PluginSDK.PluginSDKUserModel With {.UserId = "Root", .AdminFlag = True})
        PluginConfigUtils.AIServerCheck = New List(Of AIServerConnection) From {
            New AIServerConnection With {.IsSelected = True, .AIServer = StoredServer("S", ClosedPort(), "v2.0", "pw")}}
        Assert.Null(AIPluginViewModel.SettingNotificationUpgradeVersion())
        Assert.False(AIPluginViewModel.HasNotificationNewerVersion)
        Assert.False(AIPluginViewModel.HasInternetConnection)
    End Sub

    ' The recorder pane keeps the stored test status, which CreateSettings writes back on a save
    ' made without a new test.
    <Fact>
    Public Sub RecorderLoadKeepsTheStoredTestStatus()
        Dim recorder As New RecorderSetupViewModel()
        recorder.LoadConfig(New Dictionary(Of String, String) From {{"RecorderIpAddress", "127.0.0.1"}, {"RecorderStatus", "Connected"}})
        Assert.Equal("Connected", recorder.RecorderTestStatus)
    End Sub
End Class
