' Holds one object in a dependency property on a Freezable, so an instance declared as a resource
' can take part in binding.
Imports System.Windows
Public Class BindingProxy
    Inherits Freezable
    ''' <summary>
    ''' Freezable cloning uses this to create a fresh BindingProxy.
    ''' </summary>
    Protected Overrides Function CreateInstanceCore() As Freezable
        Return New BindingProxy()
    End Function
    Public Shared ReadOnly DataProperty As DependencyProperty =
        DependencyProperty.Register("DataContext", GetType(Object), GetType(BindingProxy))

    Public Property DataContext As Object
        Get
            Return GetValue(DataProperty)
        End Get
        Set(value As Object)
            SetValue(DataProperty, value)
        End Set
    End Property
End Class
