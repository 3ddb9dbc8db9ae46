''' <summary>
''' The Genetec host's logic that needs no WPF type, run through the plug-in's classes against the
''' stand-in engine and exporter (stubs/Genetec.Sdk).
''' </summary>
<Collection("Process-wide state")>
Public Class GenetecHostTests
    Implements IDisposable

    Private ReadOnly _Engine As New Genetec.Sdk.Engine()
    Private ReadOnly _Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "genetec-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _CameraID As Guid = Guid.NewGuid()

    Public Sub New()
        IO.Directory.CreateDirectory(_Folder)
        _Engine.LoggedUser = New Genetec.Sdk.Entities.User(Guid.NewGuid(), "operator1")
        _Engine.AddEntity(_Engine.LoggedUser)
        _Engine.AddEntity(New Genetec.Sdk.Entities.Role(Guid.NewGuid(), "Other plug-in", Genetec.Sdk.RoleType.Plugin, Guid.NewGuid()))
        _Engine.AddEntity(New Genetec.Sdk.Entities.Role(Guid.NewGuid(), "Multi AI", Genetec.Sdk.RoleType.Plugin, GenetecPluginDescriptor.AIPluginID))
        _Engine.AddEntity(New Genetec.Sdk.Entities.Camera(_CameraID, "Gate", TimeZoneInfo.Utc))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RequestAPI.GetInstance().GenetecPluginSetting = Nothing
        IO.Directory.Delete(_Folder, True)
    End Sub

    Private Function NewPluginSetting() As GenetecPluginSetting
        ' As the recording page joins it: the role of this plug-in's type holds the settings.
        Return New GenetecPluginSetting(_Engine, New GenetecService(_Engine).GetRoleConfig())
    End Function

    <Fact>
    Public Sub RolePluginReportsStartingThenStarted()
        Dim plugin As New GenetecMultiAIPlugin()
        plugin.Start(_Engine)
        ' One status entry, set to starting and then to started.
        Assert.Equal(2, plugin.States.Count)
        Assert.Equal(plugin.States(0).Name, plugin.States(1).Name)
        Assert.NotEqual(plugin.States(0).State, plugin.States(1).State)
    End Sub

    <Fact>
    Public Async Function RoleSettingsAreSavedInTheRoleMappingWithoutTheExcludedSetting() As Task
        Dim kept As New Setting With {.SettingID = Guid.NewGuid(), .CharData = "kept"}
        Dim excluded As New Setting With {.SettingID = New Guid("1cc1e797-9f41-44da-bbc1-e3eb95a246f2"), .CharData = "dropped"}
        Assert.True(Await NewPluginSetting().SaveGenetecSettingsAsync(New List(Of Setting) From {kept, excluded}))

        Dim role = New GenetecService(_Engine).GetRoleConfig()
        Assert.Equal(GenetecPluginDescriptor.AIPluginID, role.SubType)
        Assert.Single(role.EntityMappings)
        Dim loaded = Await NewPluginSetting().GetGenetecSettingsAsync()
        Assert.Equal({kept.SettingID}, loaded.Select(Function(s) s.SettingID).ToArray())
        Assert.Equal("kept", loaded(0).CharData)
        Assert.Equal(1, _Engine.TransactionManager.CommittedCount)
    End Function

    <Fact>
    Public Async Function UserPresetIsCreatedOnceThenRewrittenAndReadBack() As Task
        Dim store = NewPluginSetting()
        Assert.True(Await store.SaveUserPresetSettings(New Setting With {.CharData = "first"}))
        Assert.True(Await store.SaveUserPresetSettings(New Setting With {.CharData = "second"}))

        Dim presets = _Engine.Entities.OfType(Of Genetec.Sdk.Entities.CustomEntity)().ToList()
        Assert.Single(presets)
        Assert.Equal("UserPreset_operator1", presets(0).Name)
        Assert.Equal("second", (Await store.GetUserPresetSettings()).CharData)
    End Function

    <Fact>
    Public Async Function DeletingAPresetRemovesOnlyTheLoggedUsersOne() As Task
        Dim other = _Engine.CreateCustomEntity("UserPreset_operator10", Guid.NewGuid())
        Dim store = NewPluginSetting()
        Assert.False(Await store.DeleteUserPresetSettings())
        Await store.SaveUserPresetSettings(New Setting With {.CharData = "mine"})

        Assert.True(Await store.DeleteUserPresetSettings())
        Assert.Equal({other.Guid}, _Engine.Entities.OfType(Of Genetec.Sdk.Entities.CustomEntity)().Select(Function(e) e.Guid).ToArray())
        Assert.Null((Await store.GetUserPresetSettings()).CharData)
    End Function

    ' The config page saves the servers into the role (PluginSetupControl.SaveGenetecConfigAsync); the
    ' recording page hands the role's store to RequestAPI and connects (GenetecRecordingWorkspacePage.Initialize).
    <Fact>
    Public Async Function ServersSavedInTheRoleAreTheRecordingPagesConnections() As Task
        Dim connection As New PluginConnectionSetting()
        For Each server In {"Server B:7002", "Server A:7001"}
            connection.AIConnectionSettings.Add(New AIConnectionSetting With {.ServerName = server.Split(":"c)(0), .IPAddress = "127.0.0.1",
                .HttpPort = server.Split(":"c)(1), .Username = "admin", .Version = "v2", .HttpCheck = True})
        Next
        Assert.True(Await NewPluginSetting().SaveGenetecSettingsAsync(New List(Of Setting) From {
            New Setting With {.SettingID = New Guid("9dbf5693-a21d-4a67-bd88-69cd3f579a01"), .CharData = Newtonsoft.Json.JsonConvert.SerializeObject(connection)}}))

        RequestAPI.GetInstance().GenetecPluginSetting = NewPluginSetting()
        Assert.True(Await ResponseWrapper.InitAIServerConnection())
        Assert.Equal({"Server A", "Server B"}, PluginConfigUtils.AIServerConnections.Select(Function(s) s.AIServer.ServerName).ToArray())
        Assert.Equal("http://127.0.0.1:7001/ai/v2/system/info", RequestAPI.ClientAPI.GetInterfaceUrl("system/info"))
    End Function

    Private Function RunDownload(cameraID As Guid, convertType As ConverterTypes, fileName As String, progress As List(Of Integer)) As DownloadTaskResult
        GenetecDownloadTask._SdkEngine = _Engine
        Dim result As DownloadTaskResult = Nothing
        Dim resultSet As New Threading.ManualResetEventSlim()
        Dim start = New DateTime(2026, 12, 14, 10, 0, 0, DateTimeKind.Utc)
        Using task As New GenetecDownloadTask(cameraID, convertType, New Genetec.Sdk.DateTimeRange(start, start.AddSeconds(15)), fileName, True, False, False)
            AddHandler task.Progress, Sub(sender, e) progress.Add(e.Percentage)
            AddHandler task.Finished, Sub(sender, e)
                                          result = e.Result
                                          resultSet.Set()
                                      End Sub
            task.Begin()
            Assert.True(resultSet.Wait(TimeSpan.FromSeconds(10)))
            Assert.True(task.FinishedSignal.WaitOne(0))
            Assert.Equal(convertType = ConverterTypes.Mp4, task.DeleteIntermediaryG64x())
        End Using
        Return result
    End Function

    <Fact>
    Public Sub DownloadExportsToG64xThenConvertsToTheRequestedMp4()
        Dim mp4 = IO.Path.Combine(_Folder, "clip.mp4")
        Dim progress As New List(Of Integer)
        Assert.Equal(DownloadTaskResult.Success, RunDownload(_CameraID, ConverterTypes.Mp4, mp4, progress))

        ' The MP4 is written at the requested path, beside the intermediary export.
        Assert.Equal({"clip.g64x", "clip.mp4"}, IO.Directory.GetFiles(_Folder).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        ' Export fills 0-50, conversion 50-100.
        Assert.Equal({50, 75, 100}, progress.ToArray())
    End Sub

    <Fact>
    Public Sub G64xDownloadStopsAfterTheExport()
        Dim progress As New List(Of Integer)
        Assert.Equal(DownloadTaskResult.Success, RunDownload(_CameraID, ConverterTypes.G64X, IO.Path.Combine(_Folder, "clip.g64x"), progress))
        Assert.Equal({"clip.g64x"}, IO.Directory.GetFiles(_Folder).Select(Function(f) IO.Path.GetFileName(f)).ToArray())
        Assert.Equal({100}, progress.ToArray())
    End Sub

    <Fact>
    Public Sub DownloadOfAnUnknownCameraEndsInError()
        Assert.Equal(DownloadTaskResult.Errors, RunDownload(Guid.NewGuid(), ConverterTypes.Mp4, IO.Path.Combine(_Folder, "clip.mp4"), New List(Of Integer)))
        Assert.Empty(IO.Directory.GetFiles(_Folder))
    End Sub

    ' The download queue starts its next task only once the finished one reports IsFinished.
    <Fact>
    Public Sub G64xDownloadReportsItselfFinished()
        GenetecDownloadTask._SdkEngine = _Engine
        Dim start = New DateTime(2026, 12, 14, 10, 0, 0, DateTimeKind.Utc)
        Using task As New GenetecDownloadTask(_CameraID, ConverterTypes.G64X, New Genetec.Sdk.DateTimeRange(start, start.AddSeconds(15)), IO.Path.Combine(_Folder, "clip.g64x"), True, False, False)
            task.Begin()
            Assert.True(task.FinishedSignal.WaitOne(TimeSpan.FromSeconds(10)))
            Assert.True(task.IsFinished)
        End Using
    End Sub

End Class
