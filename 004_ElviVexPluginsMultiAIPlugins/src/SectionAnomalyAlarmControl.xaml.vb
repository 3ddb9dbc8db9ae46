' Declares the anomaly alarm section control: it exposes a border-colour update event and
' implements IDisposable, where disposal only records that it has run, so repeated calls do
' nothing further.
Imports System.Windows.Controls

Public Class SectionAnomalyAlarmControl : Inherits UserControl : Implements IDisposable
    Public Event OnHandleUpdateBorderBrushColor(isOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)
    Public Sub New()
        InitializeComponent()
    End Sub

    Private _Dispsoed As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._Dispsoed Then
            Me._Dispsoed = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        Call GC.SuppressFinalize(Me)
    End Sub
End Class
