' Observable per-user row for data binding. It holds a user name, a nullable selected level, a
' list of six level choices built in the constructor, and flags for enabling and opening the level
' drop-down. The Level setter raises PropertyChanged and then the parameterless
' OnHandleUserLevelSelectionChanged. Dispose disposes each choice, empties the list, and releases
' it.
Imports System.ComponentModel

Public Class UserLevel
    Implements IDisposable
    Implements INotifyPropertyChanged
    Public Event OnHandleUserLevelSelectionChanged()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
            OnPropertyChanged("UserName")
        End Set
    End Property
    ''' <summary>
    ''' This setter raises no PropertyChanged event, so replacing the whole list does not refresh
    ''' bindings; changes to the existing list are reported by the collection itself.
    ''' </summary>
    Public Property LevelList As System.Collections.ObjectModel.ObservableCollection(Of LevelItem)
        Get
            Return _LevelList
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LevelItem))
            _LevelList = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing means no level is selected, and that is the starting state. The constructor builds
    ''' choices numbered 0 to 5.
    ''' </summary>
    Public Property Level As Nullable(Of Integer)
        Get
            Return _Level
        End Get
        Set(value As Nullable(Of Integer))
            _Level = value
            OnPropertyChanged("Level")
            ' This fires on every assignment, including repeats of the same value and the
            ' assignment of Nothing during Dispose, so handlers must tolerate being called while
            ' the object is being torn down.
            RaiseEvent OnHandleUserLevelSelectionChanged()
        End Set
    End Property
    Public Property IsLevelEnabled As Boolean
        Get
            Return _IsLevelEnabled
        End Get
        Set(value As Boolean)
            _IsLevelEnabled = value
            OnPropertyChanged("IsLevelEnabled")
        End Set
    End Property

    Public Property IsDropDownOpenLevel As Boolean
        Get
            Return _IsDropDownOpenLevel
        End Get
        Set(value As Boolean)
            _IsDropDownOpenLevel = value
            OnPropertyChanged("IsDropDownOpenLevel")
        End Set
    End Property

    Private _UserName As String
    Private _LevelList As System.Collections.ObjectModel.ObservableCollection(Of LevelItem)
    Private _Level As Nullable(Of Integer)
    Private _IsLevelEnabled As Boolean
    Private _IsDropDownOpenLevel As Boolean
    ''' <summary>
    ''' The six choices are added in a fixed order, numbered 0 to 5, with their display text read
    ''' from the project resources. The constructor does not set Level, so no choice is selected
    ''' initially.
    ''' </summary>
    Public Sub New()
        LevelList = New ObjectModel.ObservableCollection(Of LevelItem)
        LevelList.Add(New LevelItem(0, My.Resources.Resources.Level0))
        LevelList.Add(New LevelItem(1, My.Resources.Resources.Level1))
        LevelList.Add(New LevelItem(2, My.Resources.Resources.Level2))
        LevelList.Add(New LevelItem(3, My.Resources.Resources.Level3))
        LevelList.Add(New LevelItem(4, My.Resources.Resources.Level4))
        LevelList.Add(New LevelItem(5, My.Resources.Resources.Level5))
    End Sub
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                UserName = Nothing
                ' Because this goes through the property, disposal raises PropertyChanged for
                ' Level and also OnHandleUserLevelSelectionChanged.
                Level = Nothing
                If LevelList IsNot Nothing Then
                    ' Each item is disposed before Clear empties the list; reversing the order
                    ' would leave the items undisposed.
                    For Each levelItem As LevelItem In Me.LevelList
                        levelItem.Dispose()
                    Next
                    Me.LevelList.Clear()
                    Me.LevelList = Nothing
                End If
            End If
            ' The flag is set whether or not disposing was True, so a second call skips all the
            ' cleanup.
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
