' Holds one named color and a flag marking it as excluded, as a bindable item. Each setter stores
' the value first and then raises PropertyChanged with the property's name, so a handler that
' reads the property already sees the new value. Dispose clears the name on the first call and
' ignores any later call.
Imports System.ComponentModel
Public Class PastEventColorContentItem
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property ColorName As String
        Get
            Return _ColorName
        End Get
        Set(value As String)
            _ColorName = value
            OnPropertyChanged("ColorName")
        End Set
    End Property
    Private _ColorName As String

    Public Property IsExcludeColor As Boolean
        Get
            Return _IsExcludeColor
        End Get
        Set(value As Boolean)
            _IsExcludeColor = value
            OnPropertyChanged("IsExcludeColor")
        End Set
    End Property
    Private _IsExcludeColor As Boolean

    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Only the first call does any work. The flag is set even when disposing is False, so a later
    ''' call with True will not clear ColorName.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                ColorName = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
