''' <summary>
''' Binding source of LicensePlateEditControl's labels: {Binding StringResources.Name, Source=...}
''' reads the string resource Name from My.Resources (Nothing where it has no such name).
''' </summary>
Public Class StringResourceSource
    Public ReadOnly Property StringResources As New ResourceStrings()

    Public Class ResourceStrings
        Inherits Dynamic.DynamicObject

        Public Overrides Function TryGetMember(binder As Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
            result = My.Resources.ResourceManager.GetString(binder.Name, My.Resources.Culture)
            Return True
        End Function
    End Class
End Class
