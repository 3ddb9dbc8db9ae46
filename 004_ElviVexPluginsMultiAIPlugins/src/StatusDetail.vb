' Represents one named status option with a selection flag. Each setter raises PropertyChanged
' with a literal property name. New instances start selected, and disposal clears both values so
' any view still bound to the entry updates.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class StatusDetail
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Public Sub New()
        ' Raised during construction, before any listener can subscribe, so only the stored value
        ' matters.
        IsSelected = True
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            ' Going through the setters raises two PropertyChanged notifications, one for
            ' IsSelected becoming False and one for Name becoming Nothing. A repeated call skips
            ' this because of the flag.
            If disposing Then
                IsSelected = False
                Name = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
