' Describes the recording search page to the workspace. It supplies the name, description, icon
' and thumbnail from resources, the category from the plugin ID, and the page type from the
' Privilege constant. HasPrivilege decides whether the page is offered to the logged-on user.
Imports System.Collections.ObjectModel
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Workspace.Pages

Public Class GenetecRecordingWorkspacePageDescriptor
    Inherits PageDescriptor


    ''' <summary>
    ''' This privilege is looked for among the logged-on user's privileges in HasPrivilege.
    ''' </summary>
    Private ReadOnly _ViewMultiAIApp As Guid = New Guid("413c53d7-fdb5-43ba-aee7-17ab5f69705e")


    Public Overrides ReadOnly Property CategoryId() As Guid
        Get
            Return PluginGenetecDefinitions.PluginID
        End Get
    End Property


    Public Overrides ReadOnly Property Name() As String
        Get
            Return My.Resources.PluginName
        End Get
    End Property


    Public Overrides ReadOnly Property Description() As String
        Get
            Return My.Resources.PluginDescription
        End Get
    End Property


    Public Const Privilege As String = "{D548FC66-E6DA-4FEC-B1A5-D87DAE6CF3AE}"

    Public Overrides ReadOnly Property Type() As Guid
        Get
            ' The braced string constant is parsed on each call, and the Guid constructor accepts
            ' the braces.
            Return New Guid(Privilege)
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Windows.Media.ImageSource
        Get
            Return BaseViewModel.BitmapToImageSource(My.Resources.ge_multiAI_recording_search)
        End Get
    End Property

    Public Overrides ReadOnly Property Thumbnail As System.Windows.Media.ImageSource
        Get
            Return BaseViewModel.BitmapToImageSource(My.Resources.ge_multiAI_recording_search)
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the SDK is not connected. Administrators pass outright. Otherwise the
    ''' first privilege entry matching _ViewMultiAIApp decides: Granted gives True and any other
    ''' state gives False. If no entry matches, the result is False.
    ''' </summary>
    Public Overrides Function HasPrivilege() As Boolean
        If (Me.m_sdk.LoginManager.IsConnected) Then
            Dim currentUser As User = Me.m_sdk.LoggedUser
            If (currentUser.IsAdministrator) Then
                Return True
            End If
            Dim privilegesOfUser As ReadOnlyCollection(Of PrivilegeInformation) = currentUser.Privileges
            For Each privilegeInformation As PrivilegeInformation In privilegesOfUser
                If (privilegeInformation.PrivilegeGuid.Equals(_ViewMultiAIApp)) Then
                    Return (privilegeInformation.State = PrivilegeAccess.Granted)
                End If
            Next
        End If
        Return False
    End Function

End Class
