' Holds the update-notice state for a WPF view: a server and a plugin notice, each with a
' visibility, a latest-version string and a content string. Every setter stores the new value and
' then raises PropertyChanged with its own property name, so bound controls re-read it.
Imports System.ComponentModel
Imports System.Windows

Public Class NoticeUpdateVersionViewModel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property name exactly, or bindings will not refresh.
    ''' RaiseEvent does nothing when no handler is attached.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Both notices start Collapsed, so they stay hidden until a caller sets them to Visible.
    ''' </summary>
    Private _IsDisplayServerNotice As Visibility = Visibility.Collapsed
    Private _IsDisplayPluginNotice As Visibility = Visibility.Collapsed
    Public Property IsDisplayServerNotice() As Visibility
        Get
            Return _IsDisplayServerNotice
        End Get
        Set(ByVal value As Visibility)
            ' There is no equality check, so assigning the same value still raises the event.
            _IsDisplayServerNotice = value
            OnPropertyChanged("IsDisplayServerNotice")
        End Set
    End Property
    Public Property IsDisplayPluginNotice() As Visibility
        Get
            Return _IsDisplayPluginNotice
        End Get
        Set(ByVal value As Visibility)
            _IsDisplayPluginNotice = value
            OnPropertyChanged("IsDisplayPluginNotice")
        End Set
    End Property
    ''' <summary>
    ''' The version and content strings start as Nothing until they are first assigned.
    ''' </summary>
    Private _ServerLatestVersion As String
    Public Property ServerLatestVersion As String
        Get
            Return _ServerLatestVersion
        End Get
        Set(ByVal value As String)
            _ServerLatestVersion = value
            OnPropertyChanged("ServerLatestVersion")
        End Set
    End Property
    Private _PluginLatestVersion As String
    Public Property PluginLatestVersion As String
        Get
            Return _PluginLatestVersion
        End Get
        Set(ByVal value As String)
            _PluginLatestVersion = value
            OnPropertyChanged("PluginLatestVersion")
        End Set
    End Property
    Private _ServerNoticeContent As String
    Public Property ServerNoticeContent As String
        Get
            Return _ServerNoticeContent
        End Get
        Set(ByVal value As String)
            _ServerNoticeContent = value
            OnPropertyChanged("ServerNoticeContent")
        End Set
    End Property
    Private _PluginNoticeContent As String
    Public Property PluginNoticeContent As String
        Get
            Return _PluginNoticeContent
        End Get
        Set(ByVal value As String)
            ' Like the other setters, this stores the value first and then notifies, so handlers
            ' read the new content.
            _PluginNoticeContent = value
            OnPropertyChanged("PluginNoticeContent")
        End Set
    End Property
End Class
