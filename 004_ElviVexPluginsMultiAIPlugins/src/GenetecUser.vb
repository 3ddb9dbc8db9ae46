''' <summary>
''' Data holder for a user's ID, name, admin flag, role and privileges; GenerateID returns the GUID
''' as upper-case text.
''' </summary>
Public Class GenetecUser
    Public Property UserID As Guid
    Public Property UserName As String
    Public Property IsAdmin As Boolean
    Public Property RoleID As Guid
    Public Property Privileges As List(Of PrivilegeInfo)

    Public Function GenerateID() As String
        Return String.Format("{0}", _UserID).ToUpper
    End Function
End Class
