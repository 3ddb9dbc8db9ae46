' Observable server entry holding an id, an IP, a name, and a collection of UserLevel children for
' data binding. Each setter stores its value and raises PropertyChanged with its own property
' name. Dispose cascades to the children: it disposes each UserLevel, empties the collection, and
' then drops it.
Imports System.ComponentModel

Public Class ServerLevel
    Implements IDisposable
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property ServerId As String
        Get
            Return _ServerId
        End Get
        Set(value As String)
            _ServerId = value
            OnPropertyChanged("ServerId")
        End Set
    End Property

    Public Property ServerIp As String
        Get
            Return _ServerIp
        End Get
        Set(value As String)
            _ServerIp = value
            OnPropertyChanged("ServerIp")
        End Set
    End Property

    Public Property ServerName As String
        Get
            Return _ServerName
        End Get
        Set(value As String)
            _ServerName = value
            OnPropertyChanged("ServerName")
        End Set
    End Property

    ''' <summary>
    ''' This class never creates the collection, so it stays Nothing until assigned. Replacing it
    ''' raises PropertyChanged, while adding or removing items is reported by the
    ''' ObservableCollection itself.
    ''' </summary>
    Public Property ServerUser As ObjectModel.ObservableCollection(Of UserLevel)
        Get
            Return _ServerUser
        End Get
        Set(value As ObjectModel.ObservableCollection(Of UserLevel))
            _ServerUser = value
            OnPropertyChanged("ServerUser")
        End Set
    End Property

    Private _ServerId As String
    Private _ServerIp As String
    Private _ServerName As String
    Private _ServerUser As System.Collections.ObjectModel.ObservableCollection(Of UserLevel)
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' These are assigned through the properties, not the fields, so each one raises
                ' PropertyChanged and bound views see the values become Nothing during disposal.
                Me.ServerId = Nothing
                Me.ServerIp = Nothing
                Me.ServerName = Nothing
                If ServerUser IsNot Nothing Then
                    ' The children are disposed before Clear, because clearing first would leave
                    ' nothing to loop over. Clear then notifies collection observers of the reset,
                    ' and assigning Nothing raises PropertyChanged for ServerUser.
                    For Each serverUserItem As UserLevel In Me.ServerUser
                        serverUserItem.Dispose()
                    Next
                    Me.ServerUser.Clear()
                    Me.ServerUser = Nothing
                End If
            End If
            ' The flag is set whether or not disposing was True, so a second call skips all the
            ' cleanup.
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
