' Represents a selectable VCA event item for a bound list. Each setter stores its value. VCAName
' and IsCheckedEvent also raise PropertyChanged, and IsCheckedEvent additionally raises
' OnHandleSelectionChanged so a listener can react to selection. Dispose only marks the instance
' as disposed.
Imports System.ComponentModel

Public Class VCAAlarmEventItem
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Raised after every IsCheckedEvent assignment, including when the value does not change.
    ''' </summary>
    Event OnHandleSelectionChanged()


    Private _AlarmType As Constants.SystemType
    Public Property AlarmType() As Constants.SystemType
        Get
            Return _AlarmType
        End Get
        Set(ByVal value As Constants.SystemType)
            Me._AlarmType = value
        End Set
    End Property

    Private _VCAIdentifer As String
    Public Property VCAIdentifer() As String
        Get
            Return Me._VCAIdentifer
        End Get
        Set(ByVal value As String)
            Me._VCAIdentifer = value
        End Set
    End Property

    Private _CameraModel As String
    Public Property CameraModel() As String
        Get
            Return Me._CameraModel
        End Get
        Set(ByVal value As String)
            Me._CameraModel = value
        End Set
    End Property

    Private _VCAType As String
    Public Property VCAType() As String
        Get
            Return Me._VCAType
        End Get
        Set(ByVal value As String)
            Me._VCAType = value
        End Set
    End Property

    Private _VCAName As String
    Public Property VCAName() As String
        Get
            Return Me._VCAName
        End Get
        Set(ByVal value As String)
            Me._VCAName = value
            ' Bindings are notified under the name EventItemName, not VCAName, so only bindings on
            ' EventItemName refresh.
            OnPropertyChanged("EventItemName")
        End Set
    End Property

    Private _IsCheckedEvent As Boolean
    Public Property IsCheckedEvent() As Boolean
        Get
            Return Me._IsCheckedEvent
        End Get
        Set(ByVal value As Boolean)
            ' The order matters: bindings see the new check state before the selection handler
            ' runs.
            Me._IsCheckedEvent = value
            OnPropertyChanged("IsCheckedEvent")
            RaiseEvent OnHandleSelectionChanged()
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with this item as the sender, and passes any name string through
    ''' unchecked.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Holds no resources and only sets the flag once, so repeated calls do nothing more.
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

End Class
