' Holds three flags saying whether the face, people and vehicle watchlists may be used, for a
' setup view to bind to. The constructor sets them and each setter raises PropertyChanged.
Imports System.ComponentModel

Public Class WatchlistSetupViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name given must match the property's exact spelling, including its casing, or bound
    ''' views will not refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property HasFaceWatchlistPermission As Boolean
        Get
            Return _HasFacewatchlistPermission
        End Get
        Set(value As Boolean)
            _HasFacewatchlistPermission = value
            OnPropertyChanged("HasFaceWatchlistPermission")
        End Set
    End Property

    Public Property HasPeoplewatchlistPermission As Boolean
        Get
            Return _HasPeoplewatchlistPermission
        End Get
        Set(value As Boolean)
            _HasPeoplewatchlistPermission = value
            OnPropertyChanged("HasPeoplewatchlistPermission")
        End Set
    End Property

    Public Property HasVehicleWatchlistPermission As Boolean
        Get
            Return _HasVehicleWatchlistPermission
        End Get
        Set(value As Boolean)
            _HasVehicleWatchlistPermission = value
            OnPropertyChanged("HasVehicleWatchlistPermission")
        End Set
    End Property

    ''' <summary>
    ''' The flags are assigned through the properties, so notifications fire during construction,
    ''' before any listener can be attached.
    ''' </summary>
    Public Sub New(faceWatchlistPermission As Boolean, peopleWatchlistPermission As Boolean, vehicleWatchlistPermission As Boolean)
        HasFaceWatchlistPermission = faceWatchlistPermission
        HasPeoplewatchlistPermission = peopleWatchlistPermission
        HasVehicleWatchlistPermission = vehicleWatchlistPermission
    End Sub

    Private _HasFacewatchlistPermission As Boolean

    Private _HasPeoplewatchlistPermission As Boolean
    Private _HasVehicleWatchlistPermission As Boolean

#Region "IDisposable Support"
    Private _IsDisposed As Boolean

    ''' <summary>
    ''' No resources are held, so disposing only records that Dispose ran.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _IsDisposed Then
            _IsDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
