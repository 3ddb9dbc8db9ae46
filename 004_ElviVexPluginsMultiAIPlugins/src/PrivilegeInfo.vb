''' <summary>
''' Plain pair of a privilege Guid and its access state.
''' </summary>
Public Class PrivilegeInfo
    Public Property PrivilegeGuid As Guid
    Public Property State As Genetec.Sdk.PrivilegeAccess
End Class
