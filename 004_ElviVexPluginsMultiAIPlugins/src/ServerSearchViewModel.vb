' Holds the AI server connections read from PluginConfigUtils for a plugin window and tracks which
' one is selected. The constructor copies the configured connections into an observable
' collection, picks the first one flagged IsSelected, then builds SelectedItems, a view filtered
' to IsSelected items. Handlers on every item, kept in step as the collection changes, refresh
' that view whenever an item reports a property change. Choosing a server writes the list back to
' PluginConfigUtils.AIServerCheck and flags only that server there; Dispose detaches the item
' handlers.
Imports ASMLite.Plugins
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows.Data

<Serializable()>
Public Class ServerSearchViewModel
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements IDisposable

    Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' NonSerialized keeps the event's subscribers out of the serialized data of this Serializable
    ''' class.
    ''' </summary>
    <NonSerialized()>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property ServerConnections() As ObservableCollection(Of AIServerConnection)
        Get
            Return _ServerConnections
        End Get
        Set(ByVal value As ObservableCollection(Of AIServerConnection))
            _ServerConnections = value
            OnPropertyChanged("ServerConnections")
        End Set
    End Property
    Private _ServerConnections As ObservableCollection(Of AIServerConnection)

    ''' <summary>
    ''' Nothing is ignored, so the selection cannot be cleared through this setter and no change is
    ''' raised for it.
    ''' </summary>
    Public Property ServerItemSelected() As AIServerConnection
        Get
            Return _ServerItemSelected
        End Get
        Set(ByVal value As AIServerConnection)
            If (value IsNot Nothing) Then
                _ServerItemSelected = value
                If (value IsNot Nothing) Then
                    If _ServerConnections IsNot Nothing Then
                        ' ToList copies the references, so the flags changed below are set on the
                        ' same objects held in ServerConnections; if ServerConnections is Nothing,
                        ' the previous AIServerCheck list is searched instead.
                        PluginConfigUtils.AIServerCheck = _ServerConnections.ToList
                    End If
                    'Set Is Selected = True
                    Dim item = PluginConfigUtils.AIServerCheck.FirstOrDefault(Function(x) x.AIServer.IPAddress = _ServerItemSelected.AIServer.IPAddress)
                    ' Servers are matched by IP address, not by reference; every entry is cleared
                    ' first and then only the first match is flagged, leaving a single selected
                    ' server.
                    If Not IsNothing(item) Then
                        For Each server In PluginConfigUtils.AIServerCheck
                            server.IsSelected = False
                        Next
                        item.IsSelected = True
                    End If
                End If
                OnPropertyChanged("ServerItemSelected")
            End If
        End Set
    End Property
    Private _ServerItemSelected As AIServerConnection

    Public Property WindowScreenType() As Constants.PluginWorkspaceType
        Get
            Return _WindowScreenType
        End Get
        Set(ByVal value As Constants.PluginWorkspaceType)
            _WindowScreenType = value
            OnPropertyChanged("WindowScreenType")
        End Set
    End Property
    Private _WindowScreenType As Constants.PluginWorkspaceType

    Public Property TotalServer() As Integer
        Get
            Return _TotalServer
        End Get
        Set(ByVal value As Integer)
            _TotalServer = value
            OnPropertyChanged("TotalServer")
        End Set
    End Property
    Private _TotalServer As Integer

    Public Property SelectedItemIndex() As Integer
        Get
            Return _SelectedItemIndex
        End Get
        Set(ByVal value As Integer)
            _SelectedItemIndex = value
            OnPropertyChanged("SelectedItemIndex")
        End Set
    End Property
    Private _SelectedItemIndex As Integer

    Public Property CurrentServerName() As String
        Get
            Return _CurrentServerName
        End Get
        Set(ByVal value As String)
            _CurrentServerName = value
            OnPropertyChanged("CurrentServerName")
        End Set
    End Property
    Private _CurrentServerName As String

    Public Property SelectedItems() As ICollectionView
    Public Property ItemModel As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.PastEventTab

    Public Sub New()
        GetPluginAIConnectionSetting()
    End Sub

    Private Sub GetPluginAIConnectionSetting()
        'Set Server Items Souces
        Dim serverSouces = PluginConfigUtils.AIServerConnections
        ServerConnections = New ObservableCollection(Of AIServerConnection)

        If Not IsNothing(serverSouces) Then
            For Each ipServer In serverSouces
                ServerConnections.Add(ipServer)
            Next
        End If
        If Not IsNothing(ServerConnections) Then
            TotalServer = ServerConnections.Count
            'Set First Server Plugin Default Selected
            ServerItemSelected = ServerConnections.Where(Function(x) x.IsSelected).FirstOrDefault
            ' Example: with connections A, B and C where B and C are flagged IsSelected, B is
            ' chosen and the index is 1; with none flagged, the setter receives Nothing and
            ' ignores it, IndexOf(Nothing) gives -1 and CurrentServerName stays unset.
            SelectedItemIndex = ServerConnections.IndexOf(ServerItemSelected)
            If Not IsNothing(ServerItemSelected) Then
                CurrentServerName = ServerItemSelected.AIServer.ServerName
            End If
        End If

        'Set Server Items Checked Filter
        AddHandler ServerConnections.CollectionChanged, AddressOf Servers_CollectionChanged
        ' Item handlers are attached only after this view exists, because ItemChanged calls
        ' Refresh on it; the selection step above runs before any item handler is attached. The
        ' filter is re-evaluated only on such a Refresh.
        SelectedItems = (New CollectionViewSource() With {.Source = ServerConnections}).View
        SelectedItems.Filter = Function(o) CType(o, AIServerConnection).IsSelected
        For Each item As AIServerConnection In ServerConnections
            AddHandler item.PropertyChanged, AddressOf ItemChanged
        Next
    End Sub

    ''' <summary>
    ''' Keeps item handlers in step with the collection so items added later also refresh the view
    ''' and removed ones no longer do.
    ''' </summary>
    Private Sub Servers_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If (Not e.OldItems Is Nothing) Then
            For Each item As AIServerConnection In e.OldItems
                RemoveHandler item.PropertyChanged, AddressOf ItemChanged
            Next
        End If
        If (Not e.NewItems Is Nothing) Then
            For Each item As AIServerConnection In e.NewItems
                AddHandler item.PropertyChanged, AddressOf ItemChanged
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any property change on any item, not only IsSelected, re-runs the filter.
    ''' </summary>
    Private Sub ItemChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        SelectedItems.Refresh()
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Detaches each item's handler so the items stop calling back into this model, then clears
    ''' ServerConnections, which raises its PropertyChanged.
    ''' </summary>
    Private Sub ReleaseMemoryProperties()
        If (ServerConnections IsNot Nothing) Then
            For Each item As AIServerConnection In ServerConnections
                RemoveHandler item.PropertyChanged, AddressOf ItemChanged
            Next
            ServerConnections = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Managed cleanup runs only when disposing is True and only on the first call; the flag is set
    ''' either way, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                ReleaseMemoryProperties()
            End If
        End If
        _DisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
