' Holds one server's display state for data binding: its name, id, connection and expansion flags,
' and an observable list of camera view models. Each setter stores the value and then raises
' PropertyChanged with the property's name, so bound views refresh. Disposal clears the strings,
' disposes every camera item, and then empties and drops the list.
Imports System.ComponentModel
Imports System.Xaml
<Serializable()> Public Class ServerViewModel
#Region "Implement INotifyPropertyChanged"
    Implements INotifyPropertyChanged, System.IDisposable
    ''' <summary>
    ''' Marked NonSerialized so subscribed handlers are left out when the object is serialized; a
    ''' deserialized instance starts with no subscribers.
    ''' </summary>
    <NonSerialized()> Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed in must match a property name exactly for bindings to pick the change up.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region 'Implement INotifyPropertyChanged
    Private _ServerName As String
    Public Property ServerName As String
        Get
            Return _ServerName
        End Get
        Set(value As String)
            _ServerName = value
            OnPropertyChanged("ServerName")
        End Set
    End Property

    Private _ServerId As String
    Public Property ServerId As String
        Get
            Return _ServerId
        End Get
        Set(value As String)
            _ServerId = value
            OnPropertyChanged("ServerId")
        End Set
    End Property

    Private _IsConnected As Boolean
    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Set(value As Boolean)
            _IsConnected = value
            OnPropertyChanged("IsConnected")
        End Set
    End Property

    Private _IsExpanded As Boolean
    Public Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(value As Boolean)
            _IsExpanded = value
            OnPropertyChanged("IsExpanded")
        End Set
    End Property

    Private _CameraInfo As ObjectModel.ObservableCollection(Of CameraViewModel)
    Public Property CameraInfo As ObjectModel.ObservableCollection(Of CameraViewModel)
        Get
            Return _CameraInfo
        End Get
        Set(value As ObjectModel.ObservableCollection(Of CameraViewModel))
            ' Replacing the collection reports only the property itself; additions and removals
            ' inside it come from the ObservableCollection's own events.
            _CameraInfo = value
            OnPropertyChanged("CameraInfo")
        End Set
    End Property
    Public Sub New()
        ' Makes CameraInfo start as an empty collection rather than Nothing, so callers can add
        ' cameras right away.
        If _CameraInfo Is Nothing Then
            _CameraInfo = New ObjectModel.ObservableCollection(Of CameraViewModel)
        End If
    End Sub
#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag turns repeated calls into no-ops; with disposing False only the flag is set.
        If Not Me._DisposedValue Then
            If disposing Then
                ' Clearing through the property setters means subscribers still receive
                ' PropertyChanged for each cleared value.
                ServerName = Nothing
                ServerId = Nothing
                If CameraInfo IsNot Nothing Then
                    ' Each camera is disposed before Clear, while the items are still reachable
                    ' through this list.
                    For Each item In CameraInfo
                        item.Dispose()
                    Next
                    CameraInfo.Clear()
                    CameraInfo = Nothing
                End If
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
