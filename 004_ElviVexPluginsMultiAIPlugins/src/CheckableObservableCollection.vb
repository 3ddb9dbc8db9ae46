' Wraps each item with a checked flag and keeps a live view of only the checked wrappers inside
' the owning collection. Every IsChecked assignment calls the collection's Refresh, which
' re-applies the view's filter and announces TotalItemSelected so a bound count text updates.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Data

Public Class CheckWrapper(Of T)
    Implements INotifyPropertyChanged
    Private ReadOnly _Parent As CheckableObservableCollection(Of T)
    ''' <summary>
    ''' The parent must not be Nothing, because every IsChecked assignment calls its Refresh.
    ''' </summary>
    Public Sub New(parent As CheckableObservableCollection(Of T))
        _Parent = parent
    End Sub
    Public Property DataItem As T
        Get
            Return _DataItem
        End Get

        Set(value As T)
            _DataItem = value
            OnPropertyChanged("DataItem")
        End Set
    End Property
    Private _DataItem As T
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get

        Set(value As Boolean)
            _IsChecked = value
            ' The view is refreshed before IsChecked is announced, so IsChecked listeners already
            ' find the updated checked view.
            CheckChanged()
            OnPropertyChanged("IsChecked")
        End Set
    End Property
    Private Sub CheckChanged()
        _Parent.Refresh()
    End Sub
    Private _IsChecked As Boolean
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
Public Class CheckableObservableCollection(Of T)
    Inherits ObservableCollection(Of CheckWrapper(Of T))

    Public Sub New()
        MyBase.New()
        _IsSelected.Filter = Function(checkObject) CType(checkObject, CheckWrapper(Of T)).IsChecked
    End Sub
    ''' <summary>
    ''' Field initializers run before the constructor body, so the view already exists when the
    ''' constructor assigns its filter.
    ''' </summary>
    Private _IsSelected As New ListCollectionView(Me)
    Public Sub AddItem(item As T, Optional isChecked As Boolean = False)
        ' The initializer sets IsChecked on a wrapper not yet added, so that Refresh runs before
        ' Add; the view then takes in the new wrapper through the collection's change
        ' notification.
        Add(New CheckWrapper(Of T)(Me) With {.DataItem = item, .IsChecked = isChecked})
    End Sub
    Public ReadOnly Property CheckedItems As ICollectionView
        Get
            Return _IsSelected
        End Get
    End Property
    Public ReadOnly Property TotalItemSelected As String
        Get
            If _IsSelected IsNot Nothing Then
                ' Example: three wrappers with two of them checked gives "(2)".
                Return String.Format("({0})", _IsSelected.Count)
            End If
            Return "(0)"
        End Get
    End Property
    Friend Sub Refresh()
        _IsSelected.Refresh()
        OnPropertyChanged(New PropertyChangedEventArgs("TotalItemSelected"))
    End Sub
End Class
