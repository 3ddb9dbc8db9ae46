' Stand-in for the Genetec host SDK (Genetec.Sdk): the engine, its managers and the small value types
' the plug-in calls. The engine holds only what a run or a test puts in it (entities, the logged user,
' the connection state); queries are answered from those entities.
Imports System.Collections.ObjectModel
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Queries

Namespace Genetec.Sdk

    Public Enum EntityType
        Role
        CustomEntity
        Camera
        User
        UserGroup
        SystemConfiguration
    End Enum

    Public Enum RoleType
        Plugin
    End Enum

    Public Enum PrivilegeAccess
        Denied
        Granted
    End Enum

    Public Enum ReportType
        EntityConfiguration
    End Enum

    Public Enum StringSearchMode
        StartsWith
        Exact
    End Enum

    Public Class SdkGuids
        ''' <summary>Id of the Administrators user group; the group itself is whatever the run puts in the engine.</summary>
        Public Shared ReadOnly Administrators As Guid = Guid.NewGuid()
    End Class

    Public Class GeoCoordinate
        Public Sub New(latitude As Double, longitude As Double)
            Me.Latitude = latitude
            Me.Longitude = longitude
        End Sub
        Public ReadOnly Property Latitude As Double
        Public ReadOnly Property Longitude As Double
    End Class

    Public Class DateTimeRange
        Public Sub New(startTime As DateTime, endTime As DateTime)
            Me.StartTime = startTime
            Me.EndTime = endTime
        End Sub
        Public ReadOnly Property StartTime As DateTime
        Public ReadOnly Property EndTime As DateTime
    End Class

    Public Class PrivilegeInformation
        Public Sub New(privilegeGuid As Guid, state As PrivilegeAccess)
            Me.PrivilegeGuid = privilegeGuid
            Me.State = state
        End Sub
        Public ReadOnly Property PrivilegeGuid As Guid
        Public ReadOnly Property State As PrivilegeAccess
    End Class

    Public Interface IEngine
        Function GetEntity(id As Guid) As Entity
        ReadOnly Property LoggedUser As User
        ReadOnly Property LoginManager As LoginManager
        ReadOnly Property ReportManager As ReportManager
        ReadOnly Property TransactionManager As TransactionManager
        Sub DeleteEntity(entity As Entity)
        Function CreateCustomEntity(name As String, id As Guid) As CustomEntity
    End Interface

    Public Class LoginManager
        Public Property IsConnected As Boolean
    End Class

    Public Class ReportManager
        Private ReadOnly _Engine As Engine
        Friend Sub New(engine As Engine)
            _Engine = engine
        End Sub
        Public Function CreateReportQuery(type As ReportType) As ReportQuery
            Return New EntityConfigurationQuery(_Engine)
        End Function
    End Class

    ''' <summary>Counts the transactions begun and committed; changes apply at once.</summary>
    Public Class TransactionManager
        Private _Active As Boolean
        Public ReadOnly Property CommittedCount As Integer
        Public Sub CreateTransaction()
            _Active = True
        End Sub
        Public Sub CommitTransaction()
            If Not _Active Then Throw New InvalidOperationException("No transaction to commit.")
            _Active = False
            _CommittedCount += 1
        End Sub
        Public Sub RollbackTransaction()
            _Active = False
        End Sub
    End Class

    ''' <summary>The stand-in engine: a store of the entities the run puts in.</summary>
    Public Class Engine
        Implements IEngine

        Private ReadOnly _Entities As New Dictionary(Of Guid, Entity)

        Public Sub New()
            _ReportManager = New ReportManager(Me)
        End Sub

        Public Property LoggedUser As User Implements IEngine.LoggedUser
        Public ReadOnly Property LoginManager As New LoginManager() Implements IEngine.LoginManager
        Public ReadOnly Property ReportManager As ReportManager Implements IEngine.ReportManager
        Public ReadOnly Property TransactionManager As New TransactionManager() Implements IEngine.TransactionManager

        Public ReadOnly Property Entities As IEnumerable(Of Entity)
            Get
                Return _Entities.Values.ToList()
            End Get
        End Property

        Public Sub AddEntity(entity As Entity)
            _Entities(entity.Guid) = entity
        End Sub

        Public Function GetEntity(id As Guid) As Entity Implements IEngine.GetEntity
            Dim entity As Entity = Nothing
            _Entities.TryGetValue(id, entity)
            Return entity
        End Function

        Public Sub DeleteEntity(entity As Entity) Implements IEngine.DeleteEntity
            _Entities.Remove(entity.Guid)
        End Sub

        Public Function CreateCustomEntity(name As String, id As Guid) As CustomEntity Implements IEngine.CreateCustomEntity
            Dim entity As New CustomEntity(id, name)
            AddEntity(entity)
            Return entity
        End Function
    End Class

End Namespace
