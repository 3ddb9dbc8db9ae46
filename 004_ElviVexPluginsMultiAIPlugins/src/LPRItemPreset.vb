Public Class LPRItemPreset : Implements IDisposable
    ''' <summary>
    ''' Starts as an empty list, so callers can add items without a null check unless the setter is
    ''' given Nothing.
    ''' </summary>
    Public Property LPRItems As List(Of LPRItem) = New List(Of LPRItem)

    ''' <summary>
    ''' The recording search's selected vehicle types, colours and directions (request values),
    ''' "yes"/"no" for colour images only, and the speed unit the speeds were saved in.
    ''' </summary>
    Public Property SelectedItems As List(Of String) = New List(Of String)
    Public Property SelectedItemColors As List(Of String) = New List(Of String)
    Public Property SelectedDirections As List(Of String) = New List(Of String)
    Public Property ColorOnlyImage As String
    Public Property CurrentVechileSpeedUnit As String

    Public Property IsFilterControlTurnOn As Boolean
    Public Property IsFilterControlVisible As Boolean


#Region "Dispose"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Only records that disposal ran; repeated calls do nothing further.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
