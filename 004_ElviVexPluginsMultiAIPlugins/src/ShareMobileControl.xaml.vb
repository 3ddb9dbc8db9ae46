Imports System.ComponentModel

Public Class ShareMobileControl
    Inherits BaseWindow : Implements IDisposable

    Private _ViewModel As ShareMobileViewModel

#Region "Constructor"
    ''' <summary>
    ''' Both arguments may be Nothing. They go unchanged to the view model, which becomes the
    ''' binding source for the window.
    ''' </summary>
    Public Sub New(Optional alarmItem As AlarmItemViewModel = Nothing, Optional baseThumbnailItem As BaseThumbnail = Nothing)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _ViewModel = New ShareMobileViewModel(alarmItem, baseThumbnailItem)
        Me.DataContext = _ViewModel
    End Sub
#End Region

#Region "Private Methods"
    Private Sub MetroWindow_Closed(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        Close()
    End Sub

    Private Sub SendButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        If _ViewModel Is Nothing Then Exit Sub
        ' Closes only when the push reports success. On failure the window stays open so the user
        ' can try again or cancel.
        If _ViewModel.PushAlarmUser() Then
            Close()
        End If
    End Sub
#End Region

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only sets the flag; nothing is released here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            _DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
