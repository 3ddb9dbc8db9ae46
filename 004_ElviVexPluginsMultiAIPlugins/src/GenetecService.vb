''' <summary>
''' Reads the Genetec entities the plug-in needs through the host engine.
''' </summary>
Public Class GenetecService

    Private ReadOnly _Sdk As Genetec.Sdk.IEngine

    Public Sub New(ByVal sdk As Genetec.Sdk.IEngine)
        _Sdk = sdk
    End Sub

    ''' <summary>
    ''' The plug-in role of this plug-in's type (its settings live in the role's mapping), or
    ''' Nothing when no such role is set up.
    ''' </summary>
    Public Function GetRoleConfig() As Genetec.Sdk.Entities.Role
        Dim query As Genetec.Sdk.Queries.EntityConfigurationQuery = CType(_Sdk.ReportManager.CreateReportQuery(Genetec.Sdk.ReportType.EntityConfiguration), Genetec.Sdk.Queries.EntityConfigurationQuery)
        query.EntityTypeFilter.Add(Genetec.Sdk.EntityType.Role)
        Dim results As Genetec.Sdk.Queries.QueryCompletedEventArgs = query.Query()
        If results.Success Then
            For Each row As DataRow In results.Data.Rows
                Dim role As Genetec.Sdk.Entities.Role = TryCast(_Sdk.GetEntity(CType(row.Item(0), Guid)), Genetec.Sdk.Entities.Role)
                If role IsNot Nothing AndAlso role.Type = Genetec.Sdk.RoleType.Plugin AndAlso role.SubType = GenetecPluginDescriptor.AIPluginID Then
                    Return role
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The camera with this id, or Nothing when the engine has no such camera.
    ''' </summary>
    Public Function GetCamera(ByVal cameraID As Guid) As GenetecCamera
        Dim camera As Genetec.Sdk.Entities.Camera = TryCast(_Sdk.GetEntity(cameraID), Genetec.Sdk.Entities.Camera)
        If camera Is Nothing Then
            Return Nothing
        End If
        Return New GenetecCamera With {.CameraID = camera.Guid, .CameraName = camera.Name}
    End Function

End Class
