' Stores plugin settings in the Genetec directory through the SDK engine in two places. A list of
' Setting objects is kept as XML in the role's first entity mapping. A per-user preset Setting is
' kept in a custom entity named UserPreset_ followed by the logged-in user's name. Each public
' Async method runs its private worker on a task started with Task.Factory.StartNew and awaits it,
' so callers do not block while the engine is queried. Every worker shares the engine and role
' passed to the constructor.
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Queries
Imports ElviVex.Plugins.Common.Common.Entity

Public Class GenetecPluginSetting

    Private _SdkEngine As IEngine
    Private _Role As Role
    ''' <summary>
    ''' Captured once in the constructor, so every preset name follows the user logged in at that
    ''' moment.
    ''' </summary>
    Private _CurrentUser As String

    Public Sub New(ByVal sdkEngine As IEngine, ByVal role As Role)
        _Role = role
        _SdkEngine = sdkEngine
        ' LoggedUser is read here, so the engine must already have a logged-in user when this
        ' object is created.
        _CurrentUser = _SdkEngine.LoggedUser.Name
    End Sub

    Public Function GetCurrentLoginUser() As String
        Return _CurrentUser
    End Function

    ''' <summary>
    ''' Returns the list deserialized from the role's first entity mapping. When the role is
    ''' Nothing, has no mapping, or the XML fails to deserialize, the empty list is returned, and
    ''' the failure case is logged first.
    ''' </summary>
    Private Function LoadSetting_Async() As List(Of Setting)
        Dim settings As New List(Of Setting)()
        Try
            ' The serializer is built from the empty list instance, so it handles List(Of
            ' Setting), the same type SaveGenetecSetting_Async writes.
            Dim serializer As New XmlSerializer(settings.GetType())
            If _Role IsNot Nothing Then
                Dim mapping As EntityMapping = _Role.EntityMappings.FirstOrDefault()
                If mapping IsNot Nothing Then
                    Using stream As New StringReader(mapping.XmlInfo)
                        settings = CType(serializer.Deserialize(stream), List(Of Setting))
                    End Using
                End If
            End If
        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, MethodBase.GetCurrentMethod().Name)
        End Try
        Return settings
    End Function

    ''' <summary>
    ''' Deletes every custom entity whose name exactly equals the user's preset name, each in its
    ''' own committed transaction, and returns True if at least one was deleted. Exceptions are not
    ''' caught here and reach the awaiting caller.
    ''' </summary>
    Private Function ResetUserPresetSettings_Async() As Boolean
        Dim deleted As Boolean = False
        Dim presetName As String = String.Format("{0}_{1}", "UserPreset", _CurrentUser)
        Dim query As EntityConfigurationQuery = CType(_SdkEngine.ReportManager.CreateReportQuery(ReportType.EntityConfiguration), EntityConfigurationQuery)
        query.EntityTypeFilter.Add(EntityType.CustomEntity)
        query.Name = presetName
        query.NameSearchMode = StringSearchMode.Exact
        Dim results As QueryCompletedEventArgs = query.Query()
        If results.Success AndAlso results.Data.Rows.Count > 0 Then
            For Each Row As DataRow In results.Data.Rows
                ' Column 0 of each result row is read as the entity Guid, and the cast requires
                ' the fetched entity to be a CustomEntity.
                Dim entity As CustomEntity = CType(_SdkEngine.GetEntity(CType(Row.Item(0), Guid)), CustomEntity)
                If (entity IsNot Nothing) Then
                    _SdkEngine.TransactionManager.CreateTransaction()
                    _SdkEngine.DeleteEntity(entity)
                    _SdkEngine.TransactionManager.CommitTransaction()
                    deleted = True
                End If
            Next
        End If
        Return deleted
    End Function

    ''' <summary>
    ''' Uses the same exact-name query as the other preset methods. When several entities match, the
    ''' XML of the last one read wins. When none match, a new default Setting is returned. Errors
    ''' are logged, and whatever was read before the error is returned.
    ''' </summary>
    Private Function LoadUserPresetSetting_Async() As Setting
        Dim setting As Setting = New Setting()
        Try
            Dim serializer As New XmlSerializer(setting.GetType())
            Dim presetName As String = String.Format("{0}_{1}", "UserPreset", _CurrentUser)
            Dim query As EntityConfigurationQuery = CType(_SdkEngine.ReportManager.CreateReportQuery(ReportType.EntityConfiguration), EntityConfigurationQuery)
            query.EntityTypeFilter.Add(EntityType.CustomEntity)
            query.Name = presetName
            query.NameSearchMode = StringSearchMode.Exact
            Dim results As QueryCompletedEventArgs = query.Query()
            If results.Success Then
                For Each Row As DataRow In results.Data.Rows
                    Dim entity As CustomEntity = CType(_SdkEngine.GetEntity(CType(Row.Item(0), Guid)), CustomEntity)
                    If (entity IsNot Nothing) Then
                        Using stream As New StringReader(entity.Xml)
                            setting = CType(serializer.Deserialize(stream), Setting)
                        End Using
                    End If
                Next
            End If
        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, MethodBase.GetCurrentMethod().Name)
        End Try

        Return setting
    End Function

    ''' <summary>
    ''' Serializes the list into the role's mapping, keyed by the role's own Guid, after dropping
    ''' any entry whose SettingID equals one fixed Guid. The comparison uses the lowercase string
    ''' form, so the letter case of the ID does not matter. Returns False after logging if any step
    ''' fails.
    ''' </summary>
    Private Function SaveGenetecSetting_Async(ByVal settings As List(Of Setting)) As Boolean
        Dim transactionOpen As Boolean = False
        Try
            Dim GenetecSetting = New List(Of Setting)()
            Dim saver As New XmlSerializer(GenetecSetting.GetType())
            For Each s As Setting In settings
                If (s.SettingID.ToString().ToLower() = "1cc1e797-9f41-44da-bbc1-e3eb95a246f2") Then Continue For
                GenetecSetting.Add(s)
            Next
            Using writes As New StringWriter()
                saver.Serialize(writes, GenetecSetting)
                _SdkEngine.TransactionManager.CreateTransaction()
                ' The flag records whether this method opened a transaction, so the Catch block
                ' rolls back only in that case.
                transactionOpen = True
                _Role.AddMapping(_Role.Guid, writes.ToString())
                _SdkEngine.TransactionManager.CommitTransaction()
                transactionOpen = False
            End Using
            Return True
        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, MethodBase.GetCurrentMethod().Name)
            If transactionOpen Then _SdkEngine.TransactionManager.RollbackTransaction()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the exact-name query finds entities, each one's XML is overwritten with the serialized
    ''' preset. When it finds none, one entity is created inside a transaction. If the query fails,
    ''' nothing is written, yet the method still returns True whenever no exception is thrown.
    ''' </summary>
    Private Function SaveUserPresetSetting_Async(ByVal presetSetting As Setting) As Boolean
        Dim presetName As String = String.Format("{0}_{1}", "UserPreset", _CurrentUser)
        Dim query As EntityConfigurationQuery = CType(_SdkEngine.ReportManager.CreateReportQuery(ReportType.EntityConfiguration), EntityConfigurationQuery)
        query.EntityTypeFilter.Add(EntityType.CustomEntity)
        query.Name = presetName
        query.NameSearchMode = StringSearchMode.Exact
        Dim results As QueryCompletedEventArgs = query.Query()
        If results.Success Then
            If results.Data.Rows.Count > 0 Then
                ' Process result of query only when get data
                For Each row As DataRow In results.Data.Rows
                    Dim entity As CustomEntity = CType(_SdkEngine.GetEntity(CType(row.Item(0), Guid)), CustomEntity)
                    If (entity IsNot Nothing) Then
                        Dim serializer As New XmlSerializer(presetSetting.GetType())
                        Using writes As New StringWriter()
                            serializer.Serialize(writes, presetSetting)
                            entity.Xml = writes.ToString
                        End Using
                    End If
                Next
            Else
                ' Create custom entity
                Dim serializer As New XmlSerializer(presetSetting.GetType())
                Using writes As New StringWriter()
                    serializer.Serialize(writes, presetSetting)
                    _SdkEngine.TransactionManager.CreateTransaction()
                    ' The new entity gets a fresh random Guid, and its name is the preset name
                    ' that the load, save and delete queries match exactly.
                    Dim customEntity As CustomEntity = _SdkEngine.CreateCustomEntity(presetName, Guid.NewGuid())
                    customEntity.Description = "garsaVik Multi-AI Plug-in user preset setting"
                    customEntity.Xml = writes.ToString()
                    _SdkEngine.TransactionManager.CommitTransaction()
                End Using
            End If
        End If
        Return True
    End Function

    Public Async Function SaveGenetecSettingsAsync(ByVal settings As List(Of Setting)) As Task(Of Boolean)
        ' Runs the blocking save on a separate task and passes its Boolean result through to the
        ' caller.
        Return Await Task.Factory.StartNew(Function() SaveGenetecSetting_Async(settings))
    End Function

    Public Async Function GetGenetecSettingsAsync() As Task(Of List(Of Setting))
        Return Await Task.Factory.StartNew(Function() LoadSetting_Async())
    End Function

    Public Async Function SaveUserPresetSettings(ByVal presetSetting As Setting) As Task(Of Boolean)
        Return Await Task.Factory.StartNew(Function() SaveUserPresetSetting_Async(presetSetting))
    End Function

    Public Async Function DeleteUserPresetSettings() As Task(Of Boolean)
        ' AddressOf works here because the worker takes no arguments. Any exception it throws
        ' surfaces when this task is awaited.
        Return Await Task.Factory.StartNew(AddressOf ResetUserPresetSettings_Async)
    End Function

    Public Async Function GetUserPresetSettings() As Task(Of Setting)
        Return Await Task.Factory.StartNew(AddressOf LoadUserPresetSetting_Async)
    End Function

End Class
