' Represents one selectable supported-camera option with a tri-state check, a value string, an
' icon, display text and a sort position. Changing the check state always notifies bindings.
' Unless IsUpdateSupportCameraItem is True, it also raises three custom events in a fixed order so
' that listeners can react to the change. Disposal clears the value and the icon once.
Imports System.ComponentModel
Imports System.Xaml

<Serializable()> Public Class SupportedCameraItem
#Region "Implement INotifyPropertyChanged"
    Implements INotifyPropertyChanged, System.IDisposable

    ''' <summary>
    ''' When True, setting IsCheckedSupported stores the value and raises only PropertyChanged, not
    ''' the three custom events; for example, set it True while code updates many items.
    ''' </summary>
    Public Property IsUpdateSupportCameraItem As Boolean

    <NonSerialized()> Public Event OnHandleAllCameraChecked()
    <NonSerialized()> Public Event OnHandleSetDislayNumberCameraSelect(ByVal isLoaded As Boolean)

    ''' <summary>
    ''' Carries the new tri-state value (True, False or Nothing) together with the item's
    ''' SupportedValue.
    ''' </summary>
    <NonSerialized()> Public Event OnHandleSupportedCameraChecked(ByVal statusChk As Nullable(Of Boolean), ByVal supportedValueItem As String)

    <NonSerialized()> Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region 'Implement INotifyPropertyChanged

    Private _IsCheckedSupported As Nullable(Of Boolean)
    Public Property IsCheckedSupported As Nullable(Of Boolean)
        Get
            Return _IsCheckedSupported
        End Get
        Set(value As Nullable(Of Boolean))
            ' The field is stored before the events fire, so handlers that read IsCheckedSupported
            ' already see the new value.
            _IsCheckedSupported = value
            If Me.IsUpdateSupportCameraItem = False Then
                ' The order is the item event first, then the all-cameras event, then the
                ' display-number event with False; for example, checking an item whose
                ' SupportedValue is "X" raises OnHandleSupportedCameraChecked(True, "X") first.
                RaiseEvent OnHandleSupportedCameraChecked(value, Me.SupportedValue)
                RaiseEvent OnHandleAllCameraChecked()
                RaiseEvent OnHandleSetDislayNumberCameraSelect(False)
            End If

            ' This fires whatever IsUpdateSupportCameraItem holds, so bindings refresh even when
            ' the custom events are suppressed.
            OnPropertyChanged("IsCheckedSupported")
        End Set
    End Property

    Private _SupportedValue As String
    Public Property SupportedValue As String
        Get
            Return _SupportedValue
        End Get
        Set(value As String)
            ' This raises no PropertyChanged; set it before changing the check state, because the
            ' check events pass it along.
            _SupportedValue = value
        End Set
    End Property

    ''' <summary>
    ''' Not serialized, so a deserialized item has no icon until it is set again.
    ''' </summary>
    <NonSerialized()> Private _IconSupported As Windows.Media.ImageSource
    Public Property IconSupported As System.Windows.Media.ImageSource
        Get
            Return _IconSupported
        End Get
        Set(value As System.Windows.Media.ImageSource)
            _IconSupported = value
            OnPropertyChanged("IconSupported")
        End Set
    End Property

    Private _TextSupported As String
    Public Property TextSupported As String
        Get
            Return _TextSupported
        End Get
        Set(value As String)
            _TextSupported = value
            OnPropertyChanged("TextSupported")
        End Set
    End Property

    Private _SortIndex As Integer
    Public Property SortIndex As Integer
        Get
            Return _SortIndex
        End Get
        Set(value As Integer)
            ' This raises no PropertyChanged, so a view bound to it won't update when it changes.
            _SortIndex = value
        End Set
    End Property

    Public Sub New()

    End Sub
#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag turns repeated calls into no-ops.
        If Not Me._DisposedValue Then
            If disposing Then
                ' IconSupported goes through its setter and raises PropertyChanged; TextSupported
                ' and the check state are left unchanged.
                SupportedValue = Nothing
                IconSupported = Nothing
            End If
            Me._DisposedValue = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
