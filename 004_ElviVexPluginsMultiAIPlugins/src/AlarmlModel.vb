' Holds one camera and a bindable list of alarm items for it, raising PropertyChanged when the
' list object is replaced so bound views re-read it. Dispose only drops the two references, and
' _IsDisposed turns every call after the first into a no-op.
Imports System.ComponentModel

Public Class AlarmlModel
    Implements IDisposable
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Camera As AICameraInfo

    Private _ListAlarm As ObjectModel.ObservableCollection(Of AlarmItemViewModel)
    Public Property ListAlarm As ObjectModel.ObservableCollection(Of AlarmItemViewModel)
        Get
            Return _ListAlarm
        End Get
        Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of AlarmItemViewModel))
            _ListAlarm = value
            ' Only replacing the whole collection raises this; adding or removing items is
            ' reported by the ObservableCollection itself.
            OnPropertyChanged("ListAlarm")
        End Set
    End Property

    Public Sub New()

    End Sub

    Private _IsDisposed As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _IsDisposed Then
            If disposing Then
                ' dispose managed state (managed objects).
                If Camera IsNot Nothing Then
                    Camera = Nothing
                End If

                If ListAlarm IsNot Nothing Then
                    ' Going through the property raises PropertyChanged("ListAlarm"), so bound
                    ' views see the list become Nothing; Camera is an auto-property and raises
                    ' nothing.
                    ListAlarm = Nothing
                End If
            End If

            _IsDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
