' Code-behind for a XAML control whose disposal runs only once, disposing a DateTimeViewModel held
' as its DataContext and then clearing that DataContext.
Partial Public Class SearchTimeControl
    Implements IDisposable
    Private _DisposedValue As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' The exact-type comparison skips subclasses of DateTimeViewModel, which stay
                ' undisposed and bound.
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(DateTimeViewModel) Then
                    CType(Me.DataContext, DateTimeViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If

            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub
End Class
