' Dispose marks the control as disposed by setting a flag once; repeated calls leave the flag
' unchanged.
Imports System.Windows.Controls

Partial Public Class SectionOccupancyAlarmControl
    Inherits UserControl
    Implements IDisposable
#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
