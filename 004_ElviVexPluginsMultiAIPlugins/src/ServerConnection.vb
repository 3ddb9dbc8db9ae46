' Holds the settings and display state for one server connection entry, for binding in a WPF view.
' Only ServerName, ModifiedTextType, IsRecorderServer and IconServerName raise PropertyChanged.
' The address, ports, credentials, salt, status, versions and check flags are plain storage, so a
' bound view won't refresh when they change unless something calls OnPropertyChanged for them.
' Setting ServerName also replaces the icon, which raises a second notification. Dispose only sets
' a flag and releases nothing.
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.ComponentModel
Imports System.Windows.Media
Imports ElviVex.Plugins.FaceMatching.Core.Settings
Imports ElviVex.Media.ASFTool

Public Class ServerConnection
    Implements INotifyPropertyChanged, IDisposable
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public so outside code can raise a notification for properties whose setters don't. The name
    ''' string must match the property name exactly, or bindings to that property won't refresh.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Private _ServerName As String
    Public Property ServerName() As String
        Get
            Return Me._ServerName
        End Get
        Set(ByVal value As String)
            Me._ServerName = value
            OnPropertyChanged("ServerName")
            ' Each set of ServerName calls BaseViewModel.BitmapToImageSource on the Tree_Server
            ' resource bitmap. This fires two events in order: ServerName, then IconServerName.
            ' The icon chosen doesn't depend on the name value, so every server gets the same
            ' icon.
            Me.IconServerName = BaseViewModel.BitmapToImageSource(My.Resources.Tree_Server)

        End Set
    End Property

    Private _ModifiedTextType As String
    Public Property ModifiedTextType() As String
        Get
            Return Me._ModifiedTextType
        End Get
        Set(ByVal value As String)
            Me._ModifiedTextType = value
            OnPropertyChanged("ModifiedTextType")
        End Set
    End Property
    Private _IsRecorderServer As Boolean
    Public Property IsRecorderServer() As Boolean
        Get
            Return Me._IsRecorderServer
        End Get
        Set(ByVal value As Boolean)
            Me._IsRecorderServer = value
            OnPropertyChanged("IsRecorderServer")
        End Set
    End Property
    Private _IconServerName As ImageSource
    Public Property IconServerName() As ImageSource
        Get
            Return Me._IconServerName
        End Get
        Set(ByVal value As ImageSource)
            Me._IconServerName = value
            OnPropertyChanged("IconServerName")
        End Set
    End Property
    ''' <summary>
    ''' IPAddress, ConnectionStatus, WebAccess, Version and the two MultiAI version fields start as
    ''' an empty string. HttpPort, HttpsPort, Username, Password and Salt start as Nothing, so
    ''' readers must handle both.
    ''' </summary>
    Private _IPAddress As String = String.Empty
    Public Property IPAddress() As String
        Get
            Return Me._IPAddress
        End Get
        Set(ByVal value As String)
            Me._IPAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Ports are kept as strings and are not parsed or range-checked here. An empty or non-numeric
    ''' value is stored as given.
    ''' </summary>
    Private _HttpPort As String
    Public Property HttpPort() As String
        Get
            Return Me._HttpPort
        End Get
        Set(ByVal value As String)
            Me._HttpPort = value
        End Set
    End Property
    Private _HttpsPort As String
    Public Property HttpsPort() As String
        Get
            Return Me._HttpsPort
        End Get
        Set(ByVal value As String)
            Me._HttpsPort = value
        End Set
    End Property
    Private _Username As String
    Public Property Username() As String
        Get
            Return Me._Username
        End Get
        Set(ByVal value As String)
            Me._Username = value
        End Set
    End Property
    ''' <summary>
    ''' Password and Salt are stored exactly as assigned; this class does not combine or transform
    ''' them.
    ''' </summary>
    Private _Password As String
    Public Property Password() As String
        Get
            Return Me._Password
        End Get
        Set(ByVal value As String)
            Me._Password = value
        End Set
    End Property
    Private _Salt As String
    Public Property Salt() As String
        Get
            Return Me._Salt
        End Get
        Set(ByVal value As String)
            Me._Salt = value
        End Set
    End Property
    Private _ConnectionStatus As String = String.Empty
    Public Property ConnectionStatus As String
        Get
            Return Me._ConnectionStatus
        End Get
        Set(value As String)
            Me._ConnectionStatus = value
        End Set
    End Property
    Private _WebAccess As String = String.Empty
    Public Property WebAccess As String
        Get
            Return Me._WebAccess
        End Get
        Set(value As String)
            Me._WebAccess = value
        End Set
    End Property
    Private _Version As String = String.Empty
    Public Property Version As String
        Get
            Return Me._Version
        End Get
        Set(value As String)
            Me._Version = value
        End Set
    End Property
    Private _MultiAISoftVersion As String = String.Empty
    Public Property MultiAISoftVersion As String
        Get
            Return Me._MultiAISoftVersion
        End Get
        Set(value As String)
            Me._MultiAISoftVersion = value
        End Set
    End Property
    Private _MultiAISoftVersionDisplay As String = String.Empty
    Public Property MultiAISoftVersionDisplay As String
        Get
            Return Me._MultiAISoftVersionDisplay
        End Get
        Set(value As String)
            Me._MultiAISoftVersionDisplay = value
        End Set
    End Property

    ''' <summary>
    ''' HttpCheck and HttpsCheck are independent flags. Nothing here keeps them exclusive or ties
    ''' them to whether the matching port is set.
    ''' </summary>
    Private _HttpCheck As Boolean
    Public Property HttpCheck() As Boolean
        Get
            Return Me._HttpCheck
        End Get
        Set(ByVal value As Boolean)
            Me._HttpCheck = value
        End Set
    End Property
    Private _HttpsCheck As Boolean
    Public Property HttpsCheck() As Boolean
        Get
            Return Me._HttpsCheck
        End Get
        Set(ByVal value As Boolean)
            Me._HttpsCheck = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike IsRecorderServer, this setter raises no PropertyChanged, so a bound control won't
    ''' update when the test result changes.
    ''' </summary>
    Private _IsTestConnected As Boolean
    Public Property IsTestConnected() As Boolean
        Get
            Return Me._IsTestConnected
        End Get
        Set(ByVal value As Boolean)
            Me._IsTestConnected = value

        End Set
    End Property
#Region "IDisposable Support"
    Private _DisposedValue As Boolean
    ' To detect redundant calls
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeat calls no-ops. The disposing argument isn't examined in this body,
        ' and disposal doesn't block later use of the properties.
        If _DisposedValue = False Then
            _DisposedValue = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put clean up code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector to skip finalization for this instance, since Dispose(True)
        ' has already run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
