''' <summary>
''' Checks whether a user holds a privilege on a given entity.
''' </summary>
Public Interface IGenetecPrivilege
    Function IsPrivilege(ByVal privilege As Guid, ByVal userID As Guid, ByVal entity As Guid) As Boolean

End Interface
