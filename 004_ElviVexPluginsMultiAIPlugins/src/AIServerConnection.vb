' Holds one AI connection setting paired with a selection flag, so a bound list can show servers
' and let the user tick them. Each setter stores the new value first and then raises
' PropertyChanged with that property's name, so a listener that reads the property inside its
' handler sees the updated value.
Imports VI.Plugin.MultiAIPlugins.Model.AIConnection
Imports System.ComponentModel
Imports MahApps.Metro.Controls

Public Class AIServerConnection
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _AIServer As AIConnectionSetting
    Public Property AIServer() As AIConnectionSetting
        Get
            Return Me._AIServer
        End Get
        Set(ByVal value As AIConnectionSetting)
            Me._AIServer = value
            Me.OnPropertyChanged("AIServer")
        End Set
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return Me._IsSelected
        End Get
        Set(ByVal value As Boolean)
            Me._IsSelected = value
            Me.OnPropertyChanged("IsSelected")
        End Set
    End Property

    Public Sub New()

    End Sub

End Class
