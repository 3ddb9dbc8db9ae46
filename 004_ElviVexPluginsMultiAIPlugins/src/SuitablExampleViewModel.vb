' Holds the same pair of Restore and Maximize visibility flags as SnapshotViewModel, for another
' view. Each setter stores its value and notifies under that property's name. The defaults are
' Maximize visible and Restore hidden, and callers are responsible for switching the two together.
Imports System.ComponentModel

Public Class SuitablExampleViewModel
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Hidden by default, so only Maximize shows at first.
    ''' </summary>
    Private _IsVisbleRestore As Boolean = False
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property IsVisbleRestore() As Boolean
        Get
            Return _IsVisbleRestore
        End Get
        Set(ByVal value As Boolean)
            _IsVisbleRestore = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsVisbleRestore"))
        End Set
    End Property
    ''' <summary>
    ''' Visible by default, the opposite of the initial Restore state.
    ''' </summary>
    Private _IsVisbleMaximize As Boolean = True
    Public Property IsVisbleMaximize() As Boolean
        Get
            Return _IsVisbleMaximize
        End Get
        Set(ByVal value As Boolean)
            _IsVisbleMaximize = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsVisbleMaximize"))
        End Set
    End Property
End Class
