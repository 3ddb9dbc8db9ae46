' Observable row of six on/off level flags tied to one function name. Each Level setter stores its
' value, raises PropertyChanged with its own property name for data binding, and then raises the
' parameterless OnHandleMoudleLevelSelectionChanged. The name is fixed through the constructor,
' and Dispose clears only the name.
Imports System.ComponentModel

Public Class ModuleLevel
    Implements IDisposable
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This is public, so outside code can also raise notifications. RaiseEvent does nothing when
    ''' no handler is attached, so no null check is needed.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This event carries no arguments, so a handler cannot tell which flag changed and must read
    ''' all six Level properties again.
    ''' </summary>
    Public Event OnHandleMoudleLevelSelectionChanged()

    ''' <summary>
    ''' Unlike the Level properties, this setter raises no PropertyChanged event, so a bound view
    ''' does not see a name change made after construction.
    ''' </summary>
    Public Property FunctionName As String
        Get
            Return _FunctionName
        End Get
        Set(value As String)
            _FunctionName = value
        End Set
    End Property

    Public Property Level0 As Boolean
        Get
            Return _Level0
        End Get
        Set(value As Boolean)
            ' No equality check is made, so assigning the same value again still raises both
            ' events. PropertyChanged always fires before the selection event, so bindings are
            ' already updated when selection handlers run.
            _Level0 = value
            OnPropertyChanged("Level0")
            RaiseEvent OnHandleMoudleLevelSelectionChanged()
        End Set
    End Property

    Public Property Level1 As Boolean
        Get
            Return _Level1
        End Get
        Set(value As Boolean)
            _Level1 = value
            OnPropertyChanged("Level1")
            RaiseEvent OnHandleMoudleLevelSelectionChanged()
        End Set
    End Property

    Public Property Level2 As Boolean
        Get
            Return _Level2
        End Get
        Set(value As Boolean)
            _Level2 = value
            OnPropertyChanged("Level2")
            RaiseEvent OnHandleMoudleLevelSelectionChanged()
        End Set
    End Property

    Public Property Level3 As Boolean
        Get
            Return _Level3
        End Get
        Set(value As Boolean)
            _Level3 = value
            OnPropertyChanged("Level3")
            RaiseEvent OnHandleMoudleLevelSelectionChanged()
        End Set
    End Property

    Public Property Level4 As Boolean
        Get
            Return _Level4
        End Get
        Set(value As Boolean)
            _Level4 = value
            OnPropertyChanged("Level4")
            RaiseEvent OnHandleMoudleLevelSelectionChanged()
        End Set
    End Property

    Public Property Level5 As Boolean
        Get
            Return _Level5
        End Get
        Set(value As Boolean)
            _Level5 = value
            OnPropertyChanged("Level5")
            RaiseEvent OnHandleMoudleLevelSelectionChanged()
        End Set
    End Property

    Private _FunctionName As String
    Private _Level0 As Boolean
    Private _Level1 As Boolean
    Private _Level2 As Boolean
    Private _Level3 As Boolean
    Private _Level4 As Boolean
    Private _Level5 As Boolean

    ''' <summary>
    ''' The fields are set directly here, so construction raises no events, and all six flags start
    ''' as False.
    ''' </summary>
    Public Sub New(functionName As String)
        _FunctionName = functionName
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' This clears the name through its property, which raises no event; the level
                ' flags keep their values.
                Me.FunctionName = Nothing
            End If
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' This keeps a finalizer that a derived class might declare from running after Dispose has
        ' already been called.
        GC.SuppressFinalize(Me)
    End Sub
End Class
