Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Threading
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Workspace.Pages
''' <summary>
''' Configuration tab shown only for roles of this plugin's type, and only to users allowed to view
''' them.
''' </summary>
Public Class GenetecConfigPage
    Inherits ConfigPage
    Implements IDisposable

#Region "Variables"

    Private _Entity As Guid = Guid.Empty
    Private _User As User
    Private _Role As Role = Nothing
    Private _Disposed As Boolean
    Private _IsAdministrator As Boolean
    Private _PluginView As PluginSetupControl
    Private ReadOnly _ViewRole As Guid = New Guid("686731a2-12b5-479c-84f1-a8f627be09e5")

#End Region

#Region "Properties"

    Public Property IsAdministrator() As Boolean
        Get
            Return _IsAdministrator
        End Get
        Set(value As Boolean)
            ' Change notification is raised only when the value really changes.
            If Not _IsAdministrator = value Then
                _IsAdministrator = value
                OnPropertyChanged("IsAdministrator")
            End If
        End Set
    End Property

    Public ReadOnly Property Role() As Role
        Get
            Return _Role
        End Get
    End Property

    ''' <summary>
    ''' The name of the config page (which will appear in the tab).
    ''' </summary>
    Protected Overrides ReadOnly Property Name() As String
        Get
            Return My.Resources.PluginName
        End Get
    End Property

    ''' <summary>
    ''' The type of entity associated with the config page.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityType() As EntityType
        Get
            Return EntityType.Role
        End Get
    End Property

    ''' <summary>
    ''' Sets the Entity bound to this config page
    ''' </summary>
    Protected Overrides WriteOnly Property Entity() As Guid
        Set

            ' TryCast gives Nothing when the GUID is not a role, and VerifyShouldShowPage then
            ' hides the page.
            _Role = TryCast(Workspace.Sdk.GetEntity(value), Role)
            IsVisible = VerifyShouldShowPage()
        End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' Active the config page.
    ''' </summary>
    Protected Overrides Sub Activate()
        ' Set on every activation because the Entity setter can rebind the page to a different
        ' role.
        _PluginView.Role = Role
        _PluginView.LoadGenetecConfig()
    End Sub

    ''' <summary>
    ''' Deactivate the config page.
    ''' </summary>
    Protected Overrides Sub Deactivate()
        MyBase.Deactivate()
    End Sub

    ''' <summary>
    ''' Initializes the component. Called when the component is registered into <seecref="ComponentCollection"/> <paramname="Workspace"/>.
    ''' Views should be created here.
    ''' </summary>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' New threads in the app domain default to this thread's culture, and this thread's UI
        ' culture is set to match it.
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = Thread.CurrentThread.CurrentCulture
        System.Globalization.CultureInfo.CurrentUICulture = Thread.CurrentThread.CurrentCulture
        ' Save keeps the logged-on user's Administrators membership as IsAdministrator says; it
        ' starts as the user's own.
        _User = Workspace.Sdk.LoggedUser
        _IsAdministrator = _User.IsAdministrator
        _PluginView = New PluginSetupControl(Workspace.Sdk)
        View = _PluginView
    End Sub

    ''' <summary>
    ''' Saves the content of the config page.
    ''' Anything not updated here will not be saved.
    ''' </summary>
    Protected Overrides Sub Save()
        ' Membership in the Administrators group is made to match IsAdministrator; nothing is
        ' changed when they already agree.
        Dim administrators As UserGroup = TryCast(Workspace.Sdk.GetEntity(Genetec.Sdk.SdkGuids.Administrators), UserGroup)
        If _IsAdministrator AndAlso Not administrators.Members.Contains(_User.Guid) Then
            administrators.Members.Add(_User.Guid)
        ElseIf Not _IsAdministrator AndAlso administrators.Members.Contains(_User.Guid) Then
            administrators.Members.Remove(_User.Guid)
        End If
    End Sub

    Public Function VerifyShouldShowPage() As Boolean
        ' Nothing, a non-plugin role, or a plugin role of another subtype all give False.
        Dim shouldShow As Boolean? = _Role IsNot Nothing AndAlso _Role.Type = RoleType.Plugin AndAlso _Role?.SubType = GenetecPluginDescriptor.AIPluginID
        If shouldShow AndAlso Not IsRoleGrantedPrivilege() Then
            shouldShow = False
        End If
        Return shouldShow
    End Function

    ''' <summary>
    ''' Administrators always pass. Otherwise the first entry for _ViewRole decides, and no entry
    ''' means not granted.
    ''' </summary>
    Private Function IsRoleGrantedPrivilege() As Boolean

        Dim user As User = Workspace.Sdk.LoggedUser

        If (user.IsAdministrator) Then Return True

        Dim privilegesOfUser As ReadOnlyCollection(Of PrivilegeInformation) = user.Privileges
        For Each privilegeInformation As PrivilegeInformation In privilegesOfUser

            If (privilegeInformation.PrivilegeGuid.Equals(_ViewRole)) Then
                Return (privilegeInformation.State = PrivilegeAccess.Granted)
            End If
        Next

        Return False
    End Function


#Region "IDisposable Members"

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Overloads Sub Dispose(disposing As Boolean)
        If Not _Disposed Then
            _Disposed = True
            Deactivate()
            If _User IsNot Nothing Then
                _User = Nothing
            End If
            If _Role IsNot Nothing Then
                _Role = Nothing
            End If
            If _PluginView IsNot Nothing Then
                _PluginView = Nothing
            End If
        End If
    End Sub

#End Region
#End Region
End Class
