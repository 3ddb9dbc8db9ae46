' Holds the per-module and per-user access levels edited on a user-management screen, raising
' PropertyChanged so bound views refresh. The constructor seeds three modules with Level0 on.
' LoadLevel, LoadUserSettings or LoadUserSettingNotAdmin then fill them from stored settings, and
' CreateSettings writes them back as two JSON settings records. Every loaded item reports its
' selection changes through ItemSelectionChanged, which sets IsChangedData. The load methods clear
' IsChangedData when they finish, and Dispose detaches those handlers before releasing the lists.
Imports System.ComponentModel
Imports ElviVex.Plugins.MultiAIPlugins.Logger

Public Class UserManagementViewModel
    Implements IDisposable, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property ModuleLevelList As ObjectModel.ObservableCollection(Of ModuleLevel)
        Get
            Return _ModuleLevelList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of ModuleLevel))
            _ModuleLevelList = value
            ' The property name passed here must match the property exactly, because binding
            ' clients compare it as text.
            OnPropertyChanged("ModuleLevelList")
        End Set
    End Property

    Public Property UserLevels As ObjectModel.ObservableCollection(Of UserLevel)
        Get
            Return _UserLevels
        End Get
        Set(value As ObjectModel.ObservableCollection(Of UserLevel))
            _UserLevels = value
            OnPropertyChanged("UserLevels")
        End Set
    End Property

    Public Property IsChangedData As Boolean
        Get
            Return _IsChangedData
        End Get
        Set(value As Boolean)
            _IsChangedData = value
            ' Set to True by ItemSelectionChanged on any edit and back to False at the end of each
            ' user load, so it tells the view whether unsaved changes exist.
            OnPropertyChanged("IsChangedData")
        End Set
    End Property


    ''' <summary>
    ''' Each module starts with only Level0 checked, which stays in effect for any module that
    ''' LoadLevel finds no saved entry for.
    ''' </summary>
    Public Sub New()
        Dim faceFnc = New ModuleLevel(My.Resources.DisplayTextFacewatchlist) With {.Level0 = True}
        Dim peopleFnc = New ModuleLevel(My.Resources.Peoplewatchlist) With {.Level0 = True}
        Dim vehicleFnc = New ModuleLevel(My.Resources.DisplayTextVehiclewatchlist) With {.Level0 = True}
        _ModuleLevelList.Add(faceFnc)
        _ModuleLevelList.Add(peopleFnc)
        _ModuleLevelList.Add(vehicleFnc)
    End Sub

    Private Sub ItemSelectionChanged()
        IsChangedData = True
    End Sub

    ''' <summary>
    ''' Detaches this instance from every item so the items do not keep it alive after Dispose.
    ''' </summary>
    Private Sub RemoveHandlerControl()
        If _ModuleLevelList IsNot Nothing Then
            For Each function_ As ModuleLevel In _ModuleLevelList
                RemoveHandler function_.OnHandleMoudleLevelSelectionChanged, AddressOf ItemSelectionChanged
            Next
        End If
        If _UserLevels IsNot Nothing Then
            For Each user As UserLevel In _UserLevels
                RemoveHandler user.OnHandleUserLevelSelectionChanged, AddressOf ItemSelectionChanged
            Next
        End If
    End Sub


    ''' <summary>
    ''' Saved entries are matched by each item's FunctionName and hold six space-separated booleans
    ''' in the order Level0 to Level5, as CreateSettings writes them. For example, "True False True
    ''' False False False" sets Level0 and Level2.
    ''' </summary>
    Public Sub LoadLevel(dicSetting As Dictionary(Of String, String))
        Try
            For Each function_ As ModuleLevel In _ModuleLevelList
                Dim result = String.Empty
                dicSetting.TryGetValue(function_.FunctionName, result)
                If Not String.IsNullOrEmpty(result) Then
                    Dim values = result.Split(" "c)
                    ' CType from String to Boolean accepts "True"/"False" text. Fewer than six
                    ' parts or unparsable text throws, and the Catch below logs it and ends the
                    ' loop.
                    function_.Level0 = CType(values(0), Boolean)
                    function_.Level1 = CType(values(1), Boolean)
                    function_.Level2 = CType(values(2), Boolean)
                    function_.Level3 = CType(values(3), Boolean)
                    function_.Level4 = CType(values(4), Boolean)
                    function_.Level5 = CType(values(5), Boolean)
                End If
                ' The handler is attached even when no saved value exists, so edits to a
                ' default-level module still set IsChangedData.
                AddHandler function_.OnHandleMoudleLevelSelectionChanged, AddressOf ItemSelectionChanged
            Next
        Catch ex As Exception
            WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Public Function CreateSettings() As List(Of SettingInfo)
        Dim settings = New List(Of SettingInfo)
        Dim dicSetting = New Dictionary(Of String, String)
        For Each function_ As ModuleLevel In _ModuleLevelList
            Dim sb = New Text.StringBuilder
            ' Appending a Boolean writes "True" or "False", producing the text LoadLevel splits
            ' back apart.
            sb.Append(function_.Level0).Append(" ").Append(function_.Level1).Append(" ").Append(function_.Level2).Append(" ").Append(function_.Level3).Append(" ").Append(function_.Level4).Append(" ").Append(function_.Level5)
            dicSetting.Add(function_.FunctionName, sb.ToString())
        Next
        ' This ID marks the module-level record and the second ID below marks the user-level
        ' record, so loaders can tell the two JSON payloads apart.
        settings.Add(New SettingInfo With {.PluginID = PluginDefinitions.PluginID, .SettingID = New Guid("49a29844-4528-4328-ae54-bda34f953f4a"), .CharData = Newtonsoft.Json.JsonConvert.SerializeObject(dicSetting)})
        Dim dicUserLevel = New Dictionary(Of String, Integer?)
        If _UserLevels IsNot Nothing Then
            For Each user In _UserLevels
                ' Names are stored lowercased, matching the lowercase lookup in LoadUserSettings.
                dicUserLevel.Add(user.UserName.ToLower(), user.Level)
            Next
        Else
            ' When no user list was ever loaded, levels are rebuilt from the service:
            ' administrators get 0 and everyone else gets no level (null in the JSON).
            Dim users = ASM300Service.GetUsers()
            If users IsNot Nothing AndAlso users.Count > 0 Then
                For Each user In users
                    dicUserLevel.Add(user.UserName.ToLower(), If(user.IsAdmin, 0, CType(Nothing, Integer?)))
                Next
            End If
        End If
        settings.Add(New SettingInfo With {.PluginID = PluginDefinitions.PluginID, .SettingID = New Guid("48a1579d-a3e3-438f-a92f-f58c2dfd1478"), .CharData = Newtonsoft.Json.JsonConvert.SerializeObject(dicUserLevel)})
        Return settings
    End Function

    ''' <summary>
    ''' Builds a read-only list straight from the saved JSON, with IsLevelEnabled False on every
    ''' entry, and only when settings are given and the current user is not an administrator.
    ''' Otherwise UserLevels stays an empty collection.
    ''' </summary>
    Friend Sub LoadUserSettingNotAdmin(Optional settings As String = Nothing)
        Try
            ' Replaced with an empty collection first, so the view shows nothing rather than stale
            ' rows if loading fails.
            UserLevels = New ObjectModel.ObservableCollection(Of UserLevel)
            Dim temp As New ObjectModel.ObservableCollection(Of UserLevel)
            If Not String.IsNullOrEmpty(settings) AndAlso Not ASM300Service.GetCurrentUser.IsAdmin Then
                Dim dicSetting = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Integer?))(settings)
                If dicSetting IsNot Nothing Then
                    For Each entry As KeyValuePair(Of String, Integer?) In dicSetting
                        Dim userLvl = New UserLevel With {.UserName = entry.Key, .Level = entry.Value, .IsLevelEnabled = False}
                        temp.Add(userLvl)
                        AddHandler userLvl.OnHandleUserLevelSelectionChanged, AddressOf ItemSelectionChanged
                    Next
                    ' Sorted by user name. The names here are the stored lowercase keys.
                    UserLevels = New ObjectModel.ObservableCollection(Of UserLevel)(temp.OrderBy(Function(a As UserLevel) a.UserName).ToList())
                End If
            End If
        Catch ex As Exception
            WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        ' Runs after the Try block even when an exception was logged, so a fresh load never counts
        ' as an unsaved change.
        IsChangedData = False
    End Sub

    ''' <summary>
    ''' Lists every user from the service and takes each level from the saved JSON keyed by
    ''' lowercased name. For example, with {"bob":2}, non-admin "Bob" gets 2 and can be edited,
    ''' while an administrator always gets 0 with IsLevelEnabled False. Users missing from the JSON
    ''' get no level.
    ''' </summary>
    Friend Sub LoadUserSettings(Optional settings As String = Nothing)
        Try
            UserLevels = New ObjectModel.ObservableCollection(Of UserLevel)
            Dim temp As New ObjectModel.ObservableCollection(Of UserLevel)
            Dim users = ASM300Service.GetUsers()
            If users IsNot Nothing AndAlso users.Count > 0 Then
                If Not String.IsNullOrEmpty(settings) Then
                    Dim dicSetting = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Integer?))(settings)
                    For Each user In users
                        Dim userLvl = New UserLevel With {.UserName = user.UserName, .IsLevelEnabled = Not user.IsAdmin}
                        ' If the JSON deserializes to Nothing, Level is left unset for every user.
                        If dicSetting IsNot Nothing Then
                            Dim username = user.UserName.ToLower()
                            If dicSetting.ContainsKey(username) Then
                                userLvl.Level = If(user.IsAdmin, 0, dicSetting(username))
                            Else
                                userLvl.Level = If(user.IsAdmin, 0, CType(Nothing, Integer?))
                            End If
                        End If
                        temp.Add(userLvl)
                        AddHandler userLvl.OnHandleUserLevelSelectionChanged, AddressOf ItemSelectionChanged
                    Next
                Else
                    For Each user In users
                        Dim userLvl = New UserLevel With {.UserName = user.UserName, .Level = If(user.IsAdmin, 0, CType(Nothing, Integer?)), .IsLevelEnabled = Not user.IsAdmin}
                        temp.Add(userLvl)
                        AddHandler userLvl.OnHandleUserLevelSelectionChanged, AddressOf ItemSelectionChanged
                    Next
                End If
            End If
            UserLevels = New ObjectModel.ObservableCollection(Of UserLevel)(temp.OrderBy(Function(a As UserLevel) a.UserName).ToList())
        Catch ex As Exception
            WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        IsChangedData = False
    End Sub

#Region "IDisposable Support"
    Private _ModuleLevelList As New ObjectModel.ObservableCollection(Of ModuleLevel)
    Private _UserLevels As ObjectModel.ObservableCollection(Of UserLevel)
    Private _IsChangedData As Boolean
    Private _DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Handlers are removed before the items are disposed and the lists dropped, because afterwards
    ''' the properties are Nothing and the items can no longer be reached.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                RemoveHandlerControl()
                If ModuleLevelList IsNot Nothing Then
                    For Each item In ModuleLevelList
                        item.Dispose()
                    Next
                    ModuleLevelList.Clear()
                    ModuleLevelList = Nothing
                End If
                If UserLevels IsNot Nothing Then
                    UserLevels = Nothing
                End If
            End If
            ' Set whether or not disposing is True, so repeated Dispose calls do nothing.
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
