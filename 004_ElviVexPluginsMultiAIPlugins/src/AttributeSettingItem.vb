' Holds one bindable attribute option: its name, display text, checked state, numeric type,
' priority and visibility. Each setter stores the value and then raises PropertyChanged, naming
' the property itself. Setting IsChecked also raises NotifyAttributeSettingChanged with the new
' value and the current Type, so a listener can react to a toggle by its type code without holding
' the item. Dispose only records that it ran.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class AttributeSettingItem
    Implements IDisposable, INotifyPropertyChanged
    Public Delegate Sub NotifyChangeData(ByVal isChecked As Boolean, ByVal type As Integer)
    Public Event NotifyAttributeSettingChanged As NotifyChangeData
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' CallerMemberName fills in the name of the property whose setter calls this, so each setter
    ''' passes no argument.
    ''' </summary>
    Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            OnPropertyChanged()
        End Set
    End Property

    Private _Display As String
    Public Property Display() As String
        Get
            Return _Display
        End Get
        Set(value As String)
            _Display = value
            OnPropertyChanged()
        End Set
    End Property


    Private _IsChecked As Boolean
    Public Property IsChecked() As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            OnPropertyChanged()
            ' Type is read when the event is raised, so Type must be assigned before IsChecked if
            ' listeners depend on it. The event fires on every assignment, even one that leaves
            ' the value unchanged.
            RaiseEvent NotifyAttributeSettingChanged(value, Type)
        End Set
    End Property

    Private _Type As Integer
    Public Property Type() As Integer
        Get
            Return _Type
        End Get
        Set(value As Integer)
            _Type = value
            OnPropertyChanged()
        End Set
    End Property

    'Sắp xếp theo mức ưu tiên, phục vụ đối với map AIModule và LPR
    Private _Priority As Integer
    Public Property Priority() As Integer
        Get
            Return _Priority
        End Get
        Set(value As Integer)
            _Priority = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsVisible As Boolean
    Public Property IsVisible() As Boolean
        Get
            Return _IsVisible
        End Get
        Set(value As Boolean)
            _IsVisible = value
            OnPropertyChanged()
        End Set
    End Property

    Private disposedValue As Boolean

    ''' <summary>
    ''' Only sets the flag; this class holds nothing to release, and repeated calls do nothing
    ''' further.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
