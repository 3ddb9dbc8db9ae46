' Stand-in for the Genetec host SDK (Genetec.Sdk.Entities): the entities the plug-in reads and writes.
Imports System.Collections.ObjectModel

Namespace Genetec.Sdk.Entities

    Public MustInherit Class Entity
        Protected Sub New(id As Guid, name As String)
            Guid = id
            Me.Name = name
        End Sub
        Public ReadOnly Property Guid As Guid
        Public Property Name As String
        Public MustOverride ReadOnly Property EntityType As EntityType
    End Class

    Public Class EntityMapping
        Public Sub New(entityGuid As Guid, xmlInfo As String)
            Me.EntityGuid = entityGuid
            Me.XmlInfo = xmlInfo
        End Sub
        Public ReadOnly Property EntityGuid As Guid
        Public Property XmlInfo As String
    End Class

    Public Class Role
        Inherits Entity
        Private ReadOnly _Mappings As New List(Of EntityMapping)
        Public Sub New(id As Guid, name As String, type As RoleType, subType As Guid)
            MyBase.New(id, name)
            Me.Type = type
            Me.SubType = subType
        End Sub
        Public Overrides ReadOnly Property EntityType As EntityType = EntityType.Role
        Public ReadOnly Property Type As RoleType
        Public ReadOnly Property SubType As Guid
        Public ReadOnly Property EntityMappings As IEnumerable(Of EntityMapping)
            Get
                Return _Mappings.ToList()
            End Get
        End Property
        ''' <summary>Sets the XML mapped to an entity, replacing the one it had.</summary>
        Public Sub AddMapping(entityGuid As Guid, xmlInfo As String)
            _Mappings.RemoveAll(Function(m) m.EntityGuid = entityGuid)
            _Mappings.Add(New EntityMapping(entityGuid, xmlInfo))
        End Sub
    End Class

    Public Class User
        Inherits Entity
        Public Sub New(id As Guid, name As String)
            MyBase.New(id, name)
        End Sub
        Public Overrides ReadOnly Property EntityType As EntityType = EntityType.User
        Public Property IsAdministrator As Boolean
        Public Property Privileges As New ReadOnlyCollection(Of PrivilegeInformation)(New List(Of PrivilegeInformation))
    End Class

    Public Class UserGroup
        Inherits Entity
        Public Sub New(id As Guid, name As String)
            MyBase.New(id, name)
        End Sub
        Public Overrides ReadOnly Property EntityType As EntityType = EntityType.UserGroup
        Public ReadOnly Property Members As New List(Of Guid)
    End Class

    Public Class CustomEntity
        Inherits Entity
        Public Sub New(id As Guid, name As String)
            MyBase.New(id, name)
        End Sub
        Public Overrides ReadOnly Property EntityType As EntityType = EntityType.CustomEntity
        Public Property Xml As String
        Public Property Description As String
    End Class

    Public Class Camera
        Inherits Entity
        Public Sub New(id As Guid, name As String, timeZone As TimeZoneInfo)
            MyBase.New(id, name)
            Me.TimeZone = timeZone
        End Sub
        Public Overrides ReadOnly Property EntityType As EntityType = EntityType.Camera
        Public ReadOnly Property TimeZone As TimeZoneInfo
    End Class

    Public Class SystemConfiguration
        Inherits Entity
        ''' <summary>Id under which the engine keeps the system configuration a run puts in.</summary>
        Public Shared ReadOnly SystemConfigurationGuid As Guid = Guid.NewGuid()
        Public Sub New()
            MyBase.New(SystemConfigurationGuid, "System configuration")
        End Sub
        Public Overrides ReadOnly Property EntityType As EntityType = EntityType.SystemConfiguration
    End Class

End Namespace

Namespace Genetec.Sdk.Entities.Maps

    ''' <summary>An object placed on a map.</summary>
    Public Class MapObject
    End Class

    ''' <summary>A camera placed on a map; LinkedEntity is the camera's id.</summary>
    Public Class CameraMapObject
        Inherits MapObject
        Public Sub New(linkedEntity As Guid)
            Me.LinkedEntity = linkedEntity
        End Sub
        Public ReadOnly Property LinkedEntity As Guid
    End Class

End Namespace
