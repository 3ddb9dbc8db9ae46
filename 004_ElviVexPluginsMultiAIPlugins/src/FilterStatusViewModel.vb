' Offers three notification statuses (new, viewed and closed) as selectable entries. Each entry
' starts selected because the StatusDetail constructor sets IsSelected. FilterAlarmByStatus only
' raises OnFilterAlarmByStatus; subscribers then read StatusList to see which statuses are chosen.
' Dispose disposes every entry, then clears and drops the list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports MahApps.Metro.Controls

Public Class FilterStatusViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Event OnFilterAlarmByStatus()

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name is passed literally, so it must be kept in step if a property is renamed.
    ''' </summary>
    Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _StatusList As ObservableCollection(Of StatusDetail)
    Public Property StatusList() As ObservableCollection(Of StatusDetail)
        Get
            Return _StatusList
        End Get
        Set(ByVal value As ObservableCollection(Of StatusDetail))
            _StatusList = value
            OnPropertyChanged("StatusList")
        End Set
    End Property


    Public Sub New()
        InitStatusList()
    End Sub

    ''' <summary>
    ''' Public, so calling it again replaces the list with fresh entries, all selected. The previous
    ''' entries are not disposed.
    ''' </summary>
    Public Sub InitStatusList()
        StatusList = New ObservableCollection(Of StatusDetail) From {
            New StatusDetail With {
                    .Name = My.Resources.DisplayTextNotificationStatusNew
                },
            New StatusDetail With {
                    .Name = My.Resources.DisplayTextNotificationViewed
                },
            New StatusDetail With {
                    .Name = My.Resources.DisplayTextNotificationStatusClosed
                }
        }
    End Sub

    Public Sub FilterAlarmByStatus()
        RaiseEvent OnFilterAlarmByStatus()
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                ' Entries are disposed before Clear, and assigning Nothing raises PropertyChanged
                ' so bound views see the list removed. The flag makes a second call a no-op.
                If StatusList IsNot Nothing Then
                    For Each item In StatusList
                        item.Dispose()
                    Next
                    StatusList.Clear()
                    StatusList = Nothing
                End If
            End If
            _DisposedValue = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
