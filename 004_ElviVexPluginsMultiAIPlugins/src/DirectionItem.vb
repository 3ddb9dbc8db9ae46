Imports System.ComponentModel

''' <summary>
''' Checkable direction filter entry. Ticking or unticking raises OnHandleDirectionItemChecked with
''' this item's DirectionValue (unless IsFlagNotRaiseChange is set), then PropertyChanged.
''' </summary>
Public Class DirectionItem
    Implements INotifyPropertyChanged, IDisposable
    Public Event OnHandleDirectionItemChecked(ByVal directionValue As String, ByVal state As Boolean)
    Public Event OnHandleWatchlistItemSelectionChanged()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Set around a change made by code, so that the change is not reported back as a user's tick.
    ''' </summary>
    Public Property IsFlagNotRaiseChange As Boolean = False

    Private _IsCheckedDirection As Boolean
    Public Property IsCheckedDirection() As Boolean
        Get
            Return _IsCheckedDirection
        End Get
        Set(ByVal value As Boolean)
            _IsCheckedDirection = value
            ' This raises on every assignment, even when the value does not change, unless
            ' IsFlagNotRaiseChange is set (as FeatureItem.IsSelect does). It sends DirectionValue
            ' as it is now, so set DirectionValue before the item can be ticked.
            If Not IsFlagNotRaiseChange Then
                RaiseEvent OnHandleDirectionItemChecked(DirectionValue, _IsCheckedDirection)
            End If
            OnPropertyChanged("IsCheckedDirection")
            ' Like FeatureItem.IsSelect, a tick also reaches the watchlist handler, unless suppressed.
            If Not IsFlagNotRaiseChange Then
                RaiseEvent OnHandleWatchlistItemSelectionChanged()
            End If
        End Set
    End Property

    Private _DirectionText As String
    Public Property DirectionText() As String
        Get
            Return _DirectionText
        End Get
        Set(ByVal value As String)
            _DirectionText = value
            OnPropertyChanged("DirectionText")
        End Set
    End Property

    Private _DirectionValue As String
    Public Property DirectionValue() As String
        Get
            Return _DirectionValue
        End Get
        Set(ByVal value As String)
            ' DirectionValue and DirectionSort raise no PropertyChanged, so bindings do not see
            ' later changes to them.
            _DirectionValue = value
        End Set
    End Property

    Private _DirectionSort As Integer
    Public Property DirectionSort() As Integer
        Get
            Return _DirectionSort
        End Get
        Set(ByVal value As Integer)
            _DirectionSort = value
        End Set
    End Property


#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                ' Assigning DirectionText here still raises PropertyChanged to any listeners.
                DirectionText = Nothing
                DirectionValue = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
