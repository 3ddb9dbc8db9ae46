' Backs a plugin menu with bindable flags for permissions, a newer version and internet
' connectivity, and opens the preference dialog. Each property setter stores its value and then
' raises PropertyChanged with its own name, so bound views refresh. OpenPreferenceWindow wires the
' dialog's alert event to HandleShowAlert, which re-raises it as OnHandleDisplayAlertWorkspace for
' the hosting workspace. It also wires the dialog's Closing event, so the main window takes mouse
' input again.
Imports System.ComponentModel

Public Class PluginMenuViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Event"

    ''' <summary>
    ''' The argument is passed ByRef, so a handler may replace the view model that the raiser
    ''' receives back.
    ''' </summary>
    Public Event OnHandleGetCameraPeopleWatchlist(ByRef cameraPeopleWatchlist As CameraSearchViewModel)

    Public Event OnHandleDisplayAlertWorkspace(isSuccessfully As Boolean, message As String)

#End Region
    ''' <summary>
    ''' Holds the most recently created preference dialog, and it stays referenced after that dialog
    ''' closes.
    ''' </summary>
    Private _PreferenceControl As PreferenceControl = Nothing

#Region "Define variable"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Private _AllowPermissionFaceWatchlist As Boolean
    Public Property AllowPermissionFaceWatchlist() As Boolean
        Get
            Return _AllowPermissionFaceWatchlist
        End Get
        Set(ByVal value As Boolean)
            _AllowPermissionFaceWatchlist = value
            OnPropertyChanged("AllowPermissionFaceWatchlist")
        End Set
    End Property
    Private _AllowPermissionPeopleWatchlist As Boolean
    Public Property AllowPermissionPeopleWatchlist() As Boolean
        Get
            Return _AllowPermissionPeopleWatchlist
        End Get
        Set(ByVal value As Boolean)
            _AllowPermissionPeopleWatchlist = value
            OnPropertyChanged("AllowPermissionPeopleWatchlist")
        End Set
    End Property
    Private _HasNotificationNewerVersion As Boolean = False
    Public Property HasNotificationNewerVersion() As Boolean
        Get
            Return _HasNotificationNewerVersion
        End Get
        Set(ByVal value As Boolean)
            _HasNotificationNewerVersion = value
            OnPropertyChanged("HasNotificationNewerVersion")
        End Set
    End Property
    Private _HasInternetConnection As Boolean
    Public Property HasInternetConnection() As Boolean
        Get
            Return _HasInternetConnection
        End Get
        Set(ByVal value As Boolean)
            _HasInternetConnection = value
            OnPropertyChanged("HasInternetConnection")
        End Set
    End Property
#End Region

    Public Sub OpenPreferenceWindow()
        ' A new dialog is created only when Utilities reports no active PreferenceControl window,
        ' so a second call while one is active does nothing.
        If Not Utilities.IsWindowActivated(Of PreferenceControl)() Then
            _PreferenceControl = New PreferenceControl
            AddHandler _PreferenceControl.OnHandleShowAlert, AddressOf HandleShowAlert
            AddHandler _PreferenceControl.Closing, AddressOf OnWindowDialogClosing
            Utilities.OpenWindowDialog(_PreferenceControl)
            ' The alert handler is detached once OpenWindowDialog returns, but the Closing handler
            ' stays attached to this dialog instance.
            RemoveHandler _PreferenceControl.OnHandleShowAlert, AddressOf HandleShowAlert
        End If
    End Sub

    Private Sub OnWindowDialogClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Sets hit testing on the application's main window back to True, so it takes mouse input
        ' again when the preference dialog closes.
        System.Windows.Application.Current.MainWindow.IsHitTestVisible = True
    End Sub

    Private Sub HandleShowAlert(ByVal isSuccessfully As Boolean, message As String)
        RaiseEvent OnHandleDisplayAlertWorkspace(isSuccessfully, message)
    End Sub

#Region "IDisposable Support"
    ' To detect redundant calls
    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the disposed flag is set, and a second call finds it True and does nothing.
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
