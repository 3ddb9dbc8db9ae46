
''' <summary>
''' Plain data holder: two Boolean flags that start False, integer coordinates for right, left,
''' mouse and a face rectangle, and two Double scale factors, none read or checked here; disposal
''' only records that it happened and releases nothing.
''' </summary>
Public Class RegEye
    Implements IDisposable

    Public Property EyeRegist As Boolean = False

    Public Property Registered As Boolean = False

    Public Property RightX As Integer

    Public Property RightY As Integer

    Public Property LeftX As Integer

    Public Property LeftY As Integer

    Public Property MouseX As Integer

    Public Property MouseY As Integer

    Public Property FacePosX As Integer

    Public Property FacePosY As Integer

    Public Property FacePosW As Integer

    Public Property FacePosH As Integer

    Public Property ScaleX As Double

    Public Property ScaleY As Double


#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes repeat calls do nothing; the flag is set once and never cleared.
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
