Imports System.ComponentModel

''' <summary>
''' One gender choice (radio button) of the face registration: its shown name and whether it is
''' the chosen one.
''' </summary>
Public Class FaceMatchingGenderItem
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property GenderName As String
    Private _IsChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        GenderName = Nothing
    End Sub
End Class

''' <summary>
''' One matching-status choice (on/off) of a face registration or a new watchlist.
''' </summary>
Public Class FaceMatchingMatchingStatusItem
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property MatchingName As String
    Private _IsChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        MatchingName = Nothing
    End Sub
End Class
