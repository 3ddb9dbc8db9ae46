''' <summary>
''' The plug-in's setup page: AI-server connections, the recorder test, user and module levels, and
''' the way to the preferences. Hosted by AdminSetupControl (VI administration menu), the ASM300
''' settings window (Core.Setting.MainWindow) and GenetecConfigPage. The view model is
''' AdminSetupViewModel; outside Genetec its settings live in PluginData\PluginSetting.xml, under
''' Genetec in the plug-in role (LoadGenetecConfig).
''' </summary>
Partial Public Class PluginSetupControl

    ''' <summary>
    ''' Raised by the close button; the hosting window closes itself.
    ''' </summary>
    Public Event OnHandleCloseWindow()

    Private ReadOnly _ViewModel As New AdminSetupViewModel
    Private ReadOnly _Engine As Genetec.Sdk.IEngine
    Private _IsLoaded As Boolean

    ''' <summary>
    ''' The Genetec plug-in role whose settings the page shows; set by GenetecConfigPage.
    ''' </summary>
    Public Property Role As Genetec.Sdk.Entities.Role

    Public Sub New()
        InitializeComponent()
        DataContext = _ViewModel
        AddHandler _ViewModel.PluginSetup.PropertyChanged, AddressOf PluginSetup_PropertyChanged
        AddHandler _ViewModel.PluginSetup.OnHandleFocusControl, AddressOf PluginSetup_FocusControl
    End Sub

    ''' <summary>
    ''' Genetec: the settings are read from and saved to the role (see LoadGenetecConfig).
    ''' </summary>
    Public Sub New(engine As Genetec.Sdk.IEngine)
        Me.New()
        _Engine = engine
    End Sub

    Private Async Sub PluginSetupControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded comes again when a host re-shows the page; the settings are read once.
        If _IsLoaded OrElse _Engine IsNot Nothing Then Return
        _IsLoaded = True
        Await _ViewModel.LoadConfigAsync()
    End Sub

    ''' <summary>
    ''' Reads the settings stored in Role into the page (Genetec).
    ''' </summary>
    Public Async Sub LoadGenetecConfig()
        Try
            Dim settings As List(Of Setting) = Await New GenetecPluginSetting(_Engine, Role).GetGenetecSettingsAsync()
            Await _ViewModel.LoadConfigAsync(settings.Select(Function(s) New SettingInfo With {.SettingID = s.SettingID, .PluginID = s.PluginID, .CharData = s.CharData}).ToList())
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Function SaveGenetecConfigAsync() As Task(Of Boolean)
        Dim settings = _ViewModel.PluginSetup.CreateSettings().Concat(_ViewModel.UserManagement.CreateSettings())
        Return New GenetecPluginSetting(_Engine, Role).SaveGenetecSettingsAsync(settings.Select(Function(s) New Setting With {.SettingID = s.SettingID, .PluginID = s.PluginID, .CharData = s.CharData}).ToList())
    End Function

    Private Async Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Dim setup = _ViewModel.PluginSetup
        ' The checks show their own message: blank or doubled names and addresses, then each
        ' server's fields and a connection test of every server not tested since its last edit.
        If setup.ValidateAIServerEmpty() OrElse setup.ValidateDuplicateAIServer() Then Return
        If Not Await setup.ValidateConnectionSetting() Then Return

        _ViewModel.IsProgress = True
        Dim isSuccess = If(_Engine Is Nothing, Await _ViewModel.SaveConfigAsync(), Await SaveGenetecConfigAsync())
        _ViewModel.IsProgress = False
        If isSuccess Then
            setup.EnableSave = "Collapsed"
            setup.IsEnableAddNewAIServer = True
            ' The plug-in's connection to the AI server follows the saved settings.
            If _Engine Is Nothing Then Await RequestAPI.InitialDefaultClientAPI()
        End If
        Utilities.ShowMessageBox(New MessageBoxUI(If(isSuccess, My.Resources.DisplayTextSaveSuccess, My.Resources.DisplayTextSaveFailure), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), True, True, 1.0)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OnHandleCloseWindow()
    End Sub

    Private Sub PreferenceButton_Click(sender As Object, e As RoutedEventArgs)
        If Not Utilities.IsWindowActivated(Of PreferenceControl)() Then
            Utilities.OpenWindowDialog(New PreferenceControl())
        End If
    End Sub

#Region "AI servers"
    Private Sub AddServerButton_Click(sender As Object, e As RoutedEventArgs)
        _ViewModel.PluginSetup.AddNewAIServerConnection()
    End Sub

    Private Sub DeleteServerButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selected = _ViewModel.PluginSetup.ServerItemSelected
        If selected IsNot Nothing Then
            _ViewModel.PluginSetup.DeleteServerConnection(selected.ServerName)
        End If
    End Sub

    Private Async Sub TestServerButton_Click(sender As Object, e As RoutedEventArgs)
        ' The fields are checked first, as the save does; the test then fills status, versions and
        ' the web-access link of the selected server.
        If _ViewModel.PluginSetup.IsValidConnectionSetting() Then
            Await _ViewModel.PluginSetup.TestConnectionToServer(True)
        End If
    End Sub

    Private Sub WebAccessLink_Click(sender As Object, e As RoutedEventArgs)
        Utilities.LaunchWebBrowser(_ViewModel.PluginSetup.AIWebAccess, True)
    End Sub

    ''' <summary>
    ''' A PasswordBox cannot be bound: the typed text goes to the view model, and a password loaded
    ''' into the view model (another server selected) comes back to the box.
    ''' </summary>
    Private Sub PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _ViewModel.PluginSetup.ServerItemSelected IsNot Nothing AndAlso txtPassword.Password <> If(_ViewModel.PluginSetup.Password, String.Empty) Then
            _ViewModel.PluginSetup.Password = txtPassword.Password
        End If
    End Sub

    Private Sub PluginSetup_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Password" AndAlso txtPassword.Password <> If(_ViewModel.PluginSetup.Password, String.Empty) Then
            txtPassword.Password = If(_ViewModel.PluginSetup.Password, String.Empty)
        End If
    End Sub

    Private Sub PluginSetup_FocusControl(controlName As Constants.SetupType)
        Select Case controlName
            Case Constants.SetupType.AIServerName
                txtServerName.Focus()
            Case Constants.SetupType.AIUserName
                txtUserName.Focus()
            Case Constants.SetupType.AIPassword
                txtPassword.Focus()
        End Select
    End Sub
#End Region

#Region "Recorder"
    Private Sub TestRecorderButton_Click(sender As Object, e As RoutedEventArgs)
        _ViewModel.RecorderSetup.TestRecorder()
    End Sub

    Private Sub RecorderWebAccessLink_Click(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(_ViewModel.RecorderSetup.RecorderWebAccess) Then
            Utilities.LaunchWebBrowser(_ViewModel.RecorderSetup.RecorderWebAccess, True)
        End If
    End Sub

    Private Sub RecorderPasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        _ViewModel.RecorderSetup.RecorderPassword = txtRecorderPassword.Password
    End Sub
#End Region
End Class
