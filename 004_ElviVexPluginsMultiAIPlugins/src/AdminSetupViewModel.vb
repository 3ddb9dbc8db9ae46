' Holds the plugin, user management and recorder setup sub-view-models along with screen flags,
' and raises PropertyChanged from each setter so WPF bindings refresh. Construction asks
' ASM300Service for the current user to set IsAdmin, which must be known before LoadConfigAsync
' because it picks how user settings are read. LoadConfigAsync routes each stored setting by its
' ID to the plugin setup or user management child, and SaveConfigAsync collects settings from
' those same two children and writes them back. Exceptions in the admin check, load and save are
' logged and swallowed, so callers see False or unchanged state instead of an error.
Imports System.ComponentModel
Public Class AdminSetupViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters pass their own property name; a name that matches no property refreshes no binding.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Created eagerly so LoadConfigAsync and SaveConfigAsync can use the backing fields without
    ''' null checks; assigning through the setter swaps the instance both methods act on.
    ''' </summary>
    Private _UserManagement As New UserManagementViewModel
    Public Property UserManagement As UserManagementViewModel
        Get
            Return _UserManagement
        End Get
        Set(ByVal value As UserManagementViewModel)
            _UserManagement = value
            OnPropertyChanged("UserManagement")
        End Set
    End Property

    Private _PluginSetup As New PluginSetupViewModel
    Public Property PluginSetup As PluginSetupViewModel
        Get
            Return _PluginSetup
        End Get
        Set(ByVal value As PluginSetupViewModel)
            _PluginSetup = value
            OnPropertyChanged("PluginSetup")
        End Set
    End Property

    Private _RecorderSetup As New RecorderSetupViewModel
    Public Property RecorderSetup As RecorderSetupViewModel
        Get
            Return _RecorderSetup
        End Get
        Set(ByVal value As RecorderSetupViewModel)
            _RecorderSetup = value
            OnPropertyChanged("RecorderSetup")
        End Set
    End Property

    Private _IsCollapsedHeader As Boolean = False
    Public Property IsCollapsedHeader As Boolean
        Get
            Return _IsCollapsedHeader
        End Get
        Set(ByVal value As Boolean)
            _IsCollapsedHeader = value
            OnPropertyChanged("IsCollapsedHeader")
        End Set
    End Property

    Private _IsAdmin As Boolean = False
    Public Property IsAdmin As Boolean
        Get
            Return _IsAdmin
        End Get
        Set(ByVal value As Boolean)
            _IsAdmin = value
            OnPropertyChanged("IsAdmin")
        End Set
    End Property

    Private _IsProgress As Boolean = False
    Public Property IsProgress As Boolean
        Get
            Return _IsProgress
        End Get
        Set(ByVal value As Boolean)
            _IsProgress = value
            OnPropertyChanged("IsProgress")
        End Set
    End Property

    Public Sub New()
        CheckUserIsAdmin()
    End Sub

    Public Sub CheckUserIsAdmin()
        Try
            ' When no user is returned, IsAdmin keeps its current value, which is False right
            ' after construction.
            Dim userInfo As ASM300UserInfo = ASM300Service.GetCurrentUser
            If userInfo IsNot Nothing Then
                IsAdmin = userInfo.IsAdmin
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Clears IsDropDownOpenLevel on every level; does nothing when UserManagement or its
    ''' UserLevels is Nothing.
    ''' </summary>
    Public Sub CloseDropDownListLevel()
        If UserManagement IsNot Nothing AndAlso UserManagement.UserLevels IsNot Nothing Then
            For Each level As UserLevel In UserManagement.UserLevels
                level.IsDropDownOpenLevel = False
            Next
        End If
    End Sub

    Private _Dispose As Boolean

    ''' <summary>
    ''' Only the first call sets the flag; later calls change nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _Dispose Then
            _Dispose = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Async Function SaveConfigAsync() As Task(Of Boolean)
        Try
            Dim savedSettings As New List(Of SettingInfo)
            ' Plugin settings are added before user management settings in the list that is saved.
            savedSettings.AddRange(Me._PluginSetup.CreateSettings)
            savedSettings.AddRange(Me._UserManagement.CreateSettings)

            ' The store's result is returned as is; any exception while building or saving the
            ' list ends at the Return False below.
            Return Await ASMPluginSetting.SaveSettingsAsync(savedSettings, False)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads PluginSetting.xml, or the settings given (those of the Genetec role).
    ''' </summary>
    Public Async Function LoadConfigAsync(Optional settings As List(Of SettingInfo) = Nothing) As Task
        Try
            ' The Await runs only when settings is Nothing, so a supplied list, even an empty one,
            ' skips reading the stored settings.
            Dim allSettings As List(Of SettingInfo) = If(settings, Await ASMPluginSetting.GetSettingsAsync(False))

            If allSettings IsNot Nothing Then
                For Each setting As SettingInfo In allSettings
                    ' Only the level case uses this dictionary, and it replaces it with the
                    ' deserialized one.
                    Dim dicSetting As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    ' Settings with an unmatched ID are ignored; because the Try wraps the whole
                    ' loop, a deserialization error on one setting stops the remaining settings
                    ' from loading.
                    Select Case setting.SettingID.ToString
                        Case "9dbf5693-a21d-4a67-bd88-69cd3f579a01"
                            Dim osetting As PluginConnectionSetting = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PluginConnectionSetting)(setting.CharData)
                            Me._PluginSetup.LoadConfig(osetting)
                        Case "49a29844-4528-4328-ae54-bda34f953f4a"
                            dicSetting = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(setting.CharData)
                            Me._UserManagement.LoadLevel(dicSetting)
                        Case "48a1579d-a3e3-438f-a92f-f58c2dfd1478"
                            ' Relies on IsAdmin already being set by CheckUserIsAdmin; non-admins
                            ' get a separate loader for the same stored data.
                            If Me.IsAdmin Then
                                Me._UserManagement.LoadUserSettings(setting.CharData)
                            Else
                                Me._UserManagement.LoadUserSettingNotAdmin(setting.CharData)
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        End Try
    End Function
End Class
