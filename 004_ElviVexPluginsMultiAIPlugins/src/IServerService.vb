''' <summary>
''' Looks up one server by its Guid, or lists all servers.
''' </summary>
Public Interface IServerService
    Function GetServer(ByVal serverID As Guid) As GenetecServer
    Function GetServers() As List(Of GenetecServer)

End Interface
