''' <summary>
''' Shows its LoadingContent while IsLoading is True, and nothing otherwise.
''' </summary>
Public Class GenetecLoadingPanel
    Inherits Border

    Public Shared ReadOnly IsLoadingProperty As DependencyProperty = DependencyProperty.Register("IsLoading", GetType(Boolean), GetType(GenetecLoadingPanel), New PropertyMetadata(False, AddressOf OnLoadingChanged))
    Public Shared ReadOnly LoadingContentProperty As DependencyProperty = DependencyProperty.Register("LoadingContent", GetType(UIElement), GetType(GenetecLoadingPanel), New PropertyMetadata(Nothing, AddressOf OnLoadingChanged))

    Public Property IsLoading As Boolean
        Get
            Return CBool(GetValue(IsLoadingProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsLoadingProperty, value)
        End Set
    End Property

    Public Property LoadingContent As UIElement
        Get
            Return CType(GetValue(LoadingContentProperty), UIElement)
        End Get
        Set(value As UIElement)
            SetValue(LoadingContentProperty, value)
        End Set
    End Property

    Private Shared Sub OnLoadingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim panel = CType(d, GenetecLoadingPanel)
        panel.Child = If(panel.IsLoading, panel.LoadingContent, Nothing)
    End Sub

End Class
