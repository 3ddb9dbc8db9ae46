' Holds the plugin's configuration in shared fields that the rest of the plugin reads, filled from
' stored plugin settings. LoadAuthenticate has to run first: it loads the connection setting, the
' per-watchlist level table and the per-user level JSON, rebuilds UserSettings, and loads the two
' preset objects. Until it runs, AuthenticateUser finds no level data and the connection
' properties return empty values. AIServerConnections narrows the configured AI servers to those
' with a version and an http or https check, and AIConnectionSetting returns the selected entry of
' that list. AuthenticateUser turns the current user's level and the watchlist level flags into
' three permission flags, and ReleaseMemoryObject drops cached state.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Threading.Tasks
Imports Newtonsoft.Json

Public Class PluginConfigUtils
    ''' <summary>
    ''' Starts as an empty object so the connection properties work before anything is loaded.
    ''' LoadAuthenticate and GetServerAIConnectionSetting replace it outright, and it becomes
    ''' Nothing if the stored JSON deserializes to Nothing.
    ''' </summary>
    Private Shared ConnectionSetting As PluginConnectionSetting = New PluginConnectionSetting()

    Private Shared RecorderConnectionData As RecorderConnectionSetting
    ''' <summary>
    ''' Set by LoadAuthenticate to the AI server whose ServerName sorts first, and cleared by
    ''' ReleaseMemoryObject.
    ''' </summary>
    Private Shared ConnectionData As AIConnectionSetting
    ''' <summary>
    ''' Maps a watchlist display name to a level string of six space-separated booleans, which
    ''' LoadLevel parses. After ReleaseMemoryObject it is Nothing until LoadAuthenticate runs again,
    ''' and meanwhile AuthenticateUser falls into its catch and grants nothing.
    ''' </summary>
    Private Shared LevelData As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Raw JSON that maps a lower-cased user name to a nullable level. It is kept as text and
    ''' deserialized again on every AuthenticateUser call.
    ''' </summary>
    Private Shared UserLevelData As String
    Public Shared UserSettings As ObservableCollection(Of UserLevel) = New ObservableCollection(Of UserLevel)
    Public Shared PresetSettings As PresetSetting
    Public Shared RecoderSetting As RecoderInfo
    Public Shared EventMonitorUserSettingPreset As EventMonitorUserSettingPreset

    Public Shared ReadOnly Property IsShowMultiServerSelect As Boolean
        Get
            ' AIServerConnections rebuilds its list on each read, so this getter builds it twice.
            If AIServerConnections() IsNot Nothing Then
                Return AIServerConnections().Count > 1
            End If

            Return False
        End Get
    End Property

    Public Shared ReadOnly Property AIConnectionSetting As AIConnectionSetting
        Get
            Try
                ' The list is rebuilt on every read, so the selected entry is always the first
                ' usable server in sort order. If the list is empty, FirstOrDefault gives Nothing,
                ' the .AIServer access throws, the catch returns Nothing and the cache is left
                ' unchanged.
                Dim mCurrentServerSetting = AIServerConnections().Where(Function(x) x.IsSelected).FirstOrDefault()
                ' Stores the chosen server under "CurrentAIServer" on every read of this property.
                PluginCacheProvider.Set("CurrentAIServer", mCurrentServerSetting.AIServer)
                Return mCurrentServerSetting.AIServer
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property RecorderConnectionSetting As RecorderConnectionSetting
        Get
            Return RecorderConnectionData
        End Get
    End Property

    Public Shared ReadOnly Property PluginConnectionSetting As PluginConnectionSetting
        Get
            Return ConnectionSetting
        End Get
    End Property
    Public Shared Property AIServerCheck As List(Of AIServerConnection)
    ''' <summary>
    ''' Builds a new list of new AIServerConnection objects on every read, so IsSelected changes
    ''' made on a returned item do not survive to the next read.
    ''' </summary>
    Public Shared ReadOnly Property AIServerConnections As List(Of AIServerConnection)
        Get
            Dim mTempServerList As New List(Of AIServerConnection)
            Try
                If ConnectionSetting IsNot Nothing Then
                    If ConnectionSetting.AIConnectionSettings IsNot Nothing Then
                        ' Servers marked IsDefault sort first, the rest by ServerName, so a
                        ' usable default server gets IsSelected, else the first usable name
                        ' alphabetically.
                        Dim mServerInfos = ConnectionSetting.AIConnectionSettings _
                            .OrderByDescending(Function(x) x.IsDefault).ThenBy(Function(x) x.ServerName)

                        Dim mCount = 0
                        For Each mAIServer In mServerInfos
                            ' Servers with an empty version or the placeholder "-" are skipped.
                            If Not String.IsNullOrEmpty(mAIServer.Version) Then
                                If mAIServer.Version <> "-" Then
                                    Dim mTempServerInfo As New AIServerConnection
                                    ' mCount counts the servers the protocol check below adds,
                                    ' so the first one added gets IsSelected.
                                    If mCount = 0 Then
                                        mTempServerInfo.IsSelected = True
                                    End If

                                    Dim mCheckSsl = mAIServer.HttpCheck
                                    Dim mCheckTls = mAIServer.HttpsCheck

                                    ' The nested IIf yields "http", "https" or an empty string, so
                                    ' the test passes when either HttpCheck or HttpsCheck is true.
                                    ' For example, HttpCheck False with HttpsCheck True gives
                                    ' "https" and the server is added. With both false, the object
                                    ' that may have had IsSelected set is dropped, and the next
                                    ' server added gets the selection instead.
                                    If Not String.IsNullOrEmpty(CStr(IIf(mCheckSsl, "http", IIf(mCheckTls, "https", String.Empty)))) Then
                                        mTempServerInfo.AIServer = mAIServer
                                        mTempServerList.Add(mTempServerInfo)
                                        mCount += 1
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
                Return mTempServerList
            Catch ex As Exception
                ' Any exception throws away the servers collected so far and returns an empty
                ' list.
                Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
                Return New List(Of AIServerConnection)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' By default only Level0 is true. The config must split on single spaces into exactly six
    ''' tokens. For example, "True False True False False False" allows levels 0 and 2. Any other
    ''' count, including the extra empty token that a double space produces, keeps the default. A
    ''' token that CBool cannot convert throws to the caller.
    ''' </summary>
    Private Shared Function LoadLevel(functionName As String, levelConfig As String) As ModuleLevel
        Dim mModuleLevel As New ModuleLevel(functionName) With {
            .Level0 = True
        }
        If Not String.IsNullOrEmpty(levelConfig) Then
            Dim mLevels = levelConfig.Split(New Char() {" "c})
            If (mLevels.Count) = 6 Then
                mModuleLevel.Level0 = CBool(mLevels(0))
                mModuleLevel.Level1 = CBool(mLevels(1))
                mModuleLevel.Level2 = CBool(mLevels(2))
                mModuleLevel.Level3 = CBool(mLevels(3))
                mModuleLevel.Level4 = CBool(mLevels(4))
                mModuleLevel.Level5 = CBool(mLevels(5))
            End If
        End If

        Return mModuleLevel
    End Function

    ''' <summary>
    ''' Returns the (face, people, vehicle) allow flags in that order. An admin gets all three
    ''' without any level data being read.
    ''' </summary>
    Public Shared Function AuthenticateUser() As Tuple(Of Boolean, Boolean, Boolean)
        Try
            Dim CurrentUser = ASM300Service.GetCurrentUser()

            If CurrentUser.IsAdmin Then
                Return New Tuple(Of Boolean, Boolean, Boolean)(True, True, True)
            Else
                Dim IsMachingAllow As Boolean = False
                Dim IsPeopleListAllow As Boolean = False
                Dim IsVehiclessAllow As Boolean = False
                Dim levelString As String = Nothing
                ' A watchlist with no entry leaves its string as Nothing, and LoadLevel then
                ' allows level 0 only.
                LevelData.TryGetValue(My.Resources.DisplayTextFacewatchlist, levelString)
                Dim peopleLevelString As String = Nothing
                LevelData.TryGetValue(My.Resources.Peoplewatchlist, peopleLevelString)
                Dim plateLevelString As String = Nothing
                LevelData.TryGetValue(My.Resources.DisplayTextVehiclewatchlist, plateLevelString)

                Dim matchingLevel = LoadLevel(My.Resources.DisplayTextFacewatchlist, levelString)
                Dim MatchingPeopleLevel = LoadLevel(My.Resources.Peoplewatchlist, peopleLevelString)
                Dim MatchingVehiclesLevel = LoadLevel(My.Resources.DisplayTextVehiclewatchlist, plateLevelString)

                Dim dicUserLevel As Dictionary(Of String, Integer?) = Nothing
                ' With no stored user levels, dicUserLevel stays Nothing and all three flags stay
                ' False.
                If (Not String.IsNullOrEmpty(UserLevelData)) Then
                    dicUserLevel = JsonConvert.DeserializeObject(Of Dictionary(Of String, Integer?))(UserLevelData)
                End If

                If dicUserLevel IsNot Nothing Then
                    ' Keys are the lower-cased user names that UserManagementViewModel
                    ' saves, as LoadUserSettings looks them up.
                    If dicUserLevel.ContainsKey(CurrentUser.UserName.ToLower()) Then
                        Dim userLevel = dicUserLevel(CurrentUser.UserName.ToLower())

                        ' A null level, or a level outside 0 to 5, leaves every flag False. For
                        ' example, a user at level 2 with a face config of "False False True False
                        ' False False" is allowed face matching. With no people config, the
                        ' default allows only level 0, so that same user is denied people access.
                        If userLevel Is Nothing Then
                        ElseIf userLevel = 0 Then
                            If matchingLevel.Level0 Then
                                IsMachingAllow = True
                            End If

                            If MatchingPeopleLevel.Level0 Then
                                IsPeopleListAllow = True
                            End If

                            If MatchingVehiclesLevel.Level0 Then
                                IsVehiclessAllow = True
                            End If
                        ElseIf userLevel = 1 Then
                            If matchingLevel.Level1 Then
                                IsMachingAllow = True
                            End If

                            If MatchingPeopleLevel.Level1 Then
                                IsPeopleListAllow = True
                            End If

                            If MatchingVehiclesLevel.Level1 Then
                                IsVehiclessAllow = True
                            End If
                        ElseIf userLevel = 2 Then
                            If matchingLevel.Level2 Then
                                IsMachingAllow = True
                            End If

                            If MatchingPeopleLevel.Level2 Then
                                IsPeopleListAllow = True
                            End If

                            If MatchingVehiclesLevel.Level2 Then
                                IsVehiclessAllow = True
                            End If
                        ElseIf userLevel = 3 Then
                            If matchingLevel.Level3 Then
                                IsMachingAllow = True
                            End If

                            If MatchingPeopleLevel.Level3 Then
                                IsPeopleListAllow = True
                            End If

                            If MatchingVehiclesLevel.Level3 Then
                                IsVehiclessAllow = True
                            End If
                        ElseIf userLevel = 4 Then
                            If matchingLevel.Level4 Then
                                IsMachingAllow = True
                            End If

                            If MatchingPeopleLevel.Level4 Then
                                IsPeopleListAllow = True
                            End If

                            If MatchingVehiclesLevel.Level4 Then
                                IsVehiclessAllow = True
                            End If
                        ElseIf userLevel = 5 Then
                            If matchingLevel.Level5 Then
                                IsMachingAllow = True
                            End If

                            If MatchingPeopleLevel.Level5 Then
                                IsPeopleListAllow = True
                            End If

                            If MatchingVehiclesLevel.Level5 Then
                                IsVehiclessAllow = True
                            End If
                        End If
                    End If
                End If

                Return New Tuple(Of Boolean, Boolean, Boolean)(IsMachingAllow, IsPeopleListAllow, IsVehiclessAllow)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            ' Any failure denies all three, such as GetCurrentUser throwing, malformed level JSON
            ' or a bad level token.
            Return New Tuple(Of Boolean, Boolean, Boolean)(False, False, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds one row per ASM300 user for editing, sorted by UserName. Admins are fixed at level 0
    ''' and marked not editable.
    ''' </summary>
    Private Shared Sub LoadUserSettings(Optional settings As String = Nothing)
        Try
            ' Clearing first means an exception leaves UserSettings empty rather than holding the
            ' previous users.
            UserSettings = New ObservableCollection(Of UserLevel)

            Dim users As List(Of ASM300UserInfo) = ASM300Service.GetUsers()
            Dim userLevels = New ObservableCollection(Of UserLevel)

            If users IsNot Nothing AndAlso users.Count > 0 Then
                If (Not String.IsNullOrEmpty(settings)) Then
                    Dim dicUserLevel As Dictionary(Of String, Integer?) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Integer?))(settings)

                    For Each user In users
                        Dim userLevel = New UserLevel() With {
                            .UserName = user.UserName,
                             .IsLevelEnabled = Not user.IsAdmin
                        }

                        ' If the JSON deserializes to Nothing, Level is never assigned and keeps
                        ' UserLevel's own default.
                        If dicUserLevel IsNot Nothing Then
                            Dim uName = user.UserName.ToLower()
                            If dicUserLevel.ContainsKey(uName) Then
                                ' A user missing from the JSON gets a null level unless they are
                                ' an admin.
                                userLevel.Level = If(user.IsAdmin, 0, dicUserLevel(uName))
                            Else
                                userLevel.Level = If(user.IsAdmin, 0, DirectCast(Nothing, Integer?))
                            End If
                        End If

                        userLevels.Add(userLevel)
                    Next
                Else
                    For Each user In users
                        Dim userLevel = New UserLevel() With {
                            .UserName = user.UserName,
                            .Level = If(user.IsAdmin, 0, DirectCast(Nothing, Integer?)),
                           .IsLevelEnabled = Not user.IsAdmin
                        }

                        userLevels.Add(userLevel)
                    Next
                End If
            End If

            ' Replaces the collection instead of refilling it, so anything still holding the old
            ' UserSettings instance does not see the new rows.
            UserSettings = New ObservableCollection(Of UserLevel)(userLevels.OrderBy(Function(a) a.UserName).ToList())
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the cached connection item, level table, user rows, recorder info and presets, and
    ''' disposes the presets first. ConnectionSetting, RecorderConnectionData, UserLevelData and
    ''' EventMonitorUserSettingPreset are left as they are.
    ''' </summary>
    Public Shared Sub ReleaseMemoryObject()
        If ConnectionData IsNot Nothing Then ConnectionData = Nothing
        If LevelData IsNot Nothing Then
            LevelData.Clear()
            LevelData = Nothing
        End If

        If UserSettings IsNot Nothing Then
            UserSettings.Clear()
            UserSettings = Nothing
        End If

        If RecoderSetting IsNot Nothing Then
            RecoderSetting = Nothing
        End If

        If PresetSettings IsNot Nothing Then
            PresetSettings.Dispose()
            PresetSettings = Nothing
        End If
    End Sub

    Public Shared Async Function LoadAuthenticate() As Task(Of Boolean)
        Try
            ' The first fetch, with False, holds the connection, level-table and user-level
            ' records, which are told apart by SettingID.
            Dim settingInfos = Await ASMPluginSetting.GetSettingsAsync(False)
            For Each settingInfo In settingInfos
                Dim authenRule As Dictionary(Of String, String) = New Dictionary(Of String, String)
                Dim settingId = settingInfo.SettingID.ToString()
                Select Case settingId
                    Case "9dbf5693-a21d-4a67-bd88-69cd3f579a01"
                        ConnectionSetting = JsonConvert.DeserializeObject(Of PluginConnectionSetting)(settingInfo.CharData)
                        ' A record that deserializes to Nothing leaves ConnectionSetting as
                        ' Nothing, which AIServerConnections treats as no servers.
                        If ConnectionSetting Is Nothing Then Continue For

                        If ConnectionSetting.AIConnectionSettings IsNot Nothing Then
                            ConnectionData = ConnectionSetting.AIConnectionSettings.OrderBy(Function(x) x.ServerName).FirstOrDefault()
                        End If

                        ' The recorder setting is overwritten only when present, so an earlier
                        ' value survives a record that has none.
                        If ConnectionSetting.RecorderServerSetting IsNot Nothing Then RecorderConnectionData = ConnectionSetting.RecorderServerSetting
                        Exit Select
                    Case "49a29844-4528-4328-ae54-bda34f953f4a"
                        ' Replaces the whole level table, so AuthenticateUser sees only the
                        ' watchlists in this record.
                        LevelData = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(settingInfo.CharData)
                        Exit Select
                    Case "48a1579d-a3e3-438f-a92f-f58c2dfd1478"
                        ' The raw text is kept for AuthenticateUser and also used to rebuild
                        ' UserSettings. With no such record, UserSettings keeps its earlier
                        ' contents.
                        UserLevelData = settingInfo.CharData
                        LoadUserSettings(settingInfo.CharData)
                        Exit Select
                End Select
            Next

            ' The second fetch, with True, holds the two preset records. The first record matching
            ' each ID is used, and a missing record leaves the earlier preset in place.
            Dim settingInterfaces = Await ASMPluginSetting.GetSettingsAsync(True)
            Dim presetSettingInfo = settingInterfaces.FirstOrDefault(Function(x) x.SettingID.ToString() = "b7d27780-6e25-4048-ab7a-61bdd1da0598")

            If (presetSettingInfo IsNot Nothing) Then
                PresetSettings = JsonConvert.DeserializeObject(Of PresetSetting)(presetSettingInfo.CharData)
            End If

            Dim eventPresetSetting = settingInterfaces.FirstOrDefault(Function(x) x.SettingID.ToString() = "b7d27780-6e25-4048-ab7a-61bdd1da0500")
            If (eventPresetSetting IsNot Nothing) Then
                EventMonitorUserSettingPreset = JsonConvert.DeserializeObject(Of EventMonitorUserSettingPreset)(eventPresetSetting.CharData)
            End If

            Return True
        Catch ex As Exception
            ' Any exception returns False without logging, and fields set before the failure keep
            ' their new values.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the connection record from storage again and replaces the shared ConnectionSetting as
    ''' a side effect. It then builds the same filtered list as AIServerConnections, but as an
    ''' ObservableCollection. ConnectionData and RecorderConnectionData are not updated.
    ''' </summary>
    Public Shared Async Function GetServerAIConnectionSetting() As Task(Of ObservableCollection(Of AIServerConnection))
        Dim mServerList As ObservableCollection(Of AIServerConnection) = New ObservableCollection(Of AIServerConnection)
        Try
            Dim settingInfos = Await ASMPluginSetting.GetSettingsAsync(False)
            ' With no matching record, ConnectionSetting is kept and the returned list is empty.
            Dim setting = settingInfos.Where(Function(x) x.SettingID.ToString() = "9dbf5693-a21d-4a67-bd88-69cd3f579a01").FirstOrDefault()

            If setting IsNot Nothing Then
                ConnectionSetting = JsonConvert.DeserializeObject(Of PluginConnectionSetting)(setting.CharData)
                If ConnectionSetting IsNot Nothing Then
                    If ConnectionSetting.AIConnectionSettings IsNot Nothing Then
                        Dim mServerInfos = ConnectionSetting.AIConnectionSettings _
                            .OrderByDescending(Function(x) x.IsDefault)

                        Dim mCount = 0
                        For Each mAIServer In mServerInfos
                            If Not String.IsNullOrEmpty(mAIServer.Version) Then
                                If mAIServer.Version <> "-" Then
                                    Dim mTempServerInfo As New AIServerConnection
                                    If mCount = 0 Then
                                        mTempServerInfo.IsSelected = True
                                    End If

                                    Dim mCheckSsl = mAIServer.HttpCheck
                                    Dim mCheckTls = mAIServer.HttpsCheck

                                    If Not String.IsNullOrEmpty(CStr(IIf(mCheckSsl, "http", IIf(mCheckTls, "https", String.Empty)))) Then
                                        mTempServerInfo.AIServer = mAIServer
                                        mServerList.Add(mTempServerInfo)
                                        mCount += 1
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Unlike AIServerConnections, an exception here returns the servers already added
            ' rather than an empty list.
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try

        Return mServerList
    End Function
End Class
