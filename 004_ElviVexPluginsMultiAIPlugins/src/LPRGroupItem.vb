' Holds an LPR group's ID, name, visibility flag and modification marker as a serializable,
' bindable item. Each property setter stores its value and then raises PropertyChanged with that
' property's name, so bound views refresh. Changing the name after it has first been set marks the
' item as edited. Dispose follows the standard pattern but has nothing to release.
Imports System.ComponentModel
Imports ASM300PluginSDK.SingleEvents.SingleResult

<Serializable()> Public Class LPRGroupItem : Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Marking the event NonSerialized keeps its subscribers out of the serialized object graph, so
    ''' only the field values are saved.
    ''' </summary>
    <NonSerialized()> _
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _LPRGroupID As String
    Private _LPRGroupName As String
    Private _ModifiedTextType As Constants.ModifiedType
    Private _IsVisibled As Boolean = True
    Private _DisposedValue As Boolean

    Public Property LPRGroupID() As String
        Get
            Return _LPRGroupID
        End Get
        Set(ByVal value As String)
            _LPRGroupID = value
            OnPropertyChanged("LPRGroupID")
        End Set
    End Property
    Public Property LPRGroupName() As String
        Get
            Return _LPRGroupName
        End Get
        Set(ByVal value As String)
            ' The first assignment, from Nothing, does not mark an edit. Afterwards a real change,
            ' such as "A" to "B", sets Edit, which raises its own notification before
            ' LPRGroupName's.
            If LPRGroupName <> value And LPRGroupName IsNot Nothing Then ModifiedTextType = Constants.ModifiedType.Edit
            _LPRGroupName = value
            OnPropertyChanged("LPRGroupName")
        End Set
    End Property
    Public Property ModifiedTextType As Constants.ModifiedType
        Get
            Return _ModifiedTextType
        End Get
        Set(ByVal value As Constants.ModifiedType)
            _ModifiedTextType = value
            OnPropertyChanged("ModifiedTextType")
        End Set
    End Property
    Public Property IsVisibled As Boolean
        Get
            Return _IsVisibled
        End Get
        Set(ByVal value As Boolean)
            _IsVisibled = value
            OnPropertyChanged("IsVisibled")
        End Set
    End Property

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
            End If
        End If
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' 請勿變更這個程式碼。請將清除程式碼放入上方的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
