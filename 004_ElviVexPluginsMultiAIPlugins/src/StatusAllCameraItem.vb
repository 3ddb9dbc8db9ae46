' Holds a single bindable name for a camera status entry; setting Name raises PropertyChanged, and
' disposing sets Name to Nothing once.
Imports System.ComponentModel
Imports System.Xaml
<Serializable()> Public Class StatusAllCameraItem
#Region "Implement INotifyPropertyChanged"
    Implements INotifyPropertyChanged, System.IDisposable

    ''' <summary>
    ''' NonSerialized keeps subscribed handlers out of the serialized state.
    ''' </summary>
    <NonSerialized()> Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region 'Implement INotifyPropertyChanged

    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property
#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes a second Dispose do nothing; Name goes through its setter, so listeners
        ' see one last change notification.
        If Not Me._DisposedValue Then
            If disposing Then
                Name = Nothing
            End If
            Me._DisposedValue = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
