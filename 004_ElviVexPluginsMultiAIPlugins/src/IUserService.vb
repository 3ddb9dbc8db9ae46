''' <summary>
''' Gets the current user, one user by Guid, or all users.
''' </summary>
Public Interface IUserService
    Function GetCurrentUser() As GenetecUser
    Function GetUser(ByVal UserId As Guid) As GenetecUser
    Function GetUsers() As List(Of GenetecUser)
End Interface
