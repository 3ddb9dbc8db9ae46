Imports System.ComponentModel

''' <summary>
''' SearchTimeControl's view model: the time the past-event and recording searches cover. Either a
''' quick range ending now (IsQuickSearchDate, SelectedTimeRange) or a fixed DateFrom to DateTo.
''' A change of any of them raises OnHandleFilterItemSelectionChanged, so the owner marks its
''' filter as changed.
''' </summary>
Public Class DateTimeViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event OnHandleFilterItemSelectionChanged()

    Private _DateFrom As Date
    Private _DateTo As Date
    Private _IsQuickSearchDate As Boolean = True
    Private _SelectedTimeRange As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>
    ''' The fixed range starts as the last hour, the same span as the quick range.
    ''' </summary>
    Public Sub New()
        _DateTo = Date.Now
        _DateFrom = _DateTo.Subtract(_SelectedTimeRange)
    End Sub

    Public Property DateFrom As Date
        Get
            Return _DateFrom
        End Get
        Set(value As Date)
            _DateFrom = value
            Changed("DateFrom")
        End Set
    End Property

    Public Property DateTo As Date
        Get
            Return _DateTo
        End Get
        Set(value As Date)
            _DateTo = value
            Changed("DateTo")
        End Set
    End Property

    ''' <summary>True: search SelectedTimeRange back from now; False: DateFrom to DateTo.</summary>
    Public Property IsQuickSearchDate As Boolean
        Get
            Return _IsQuickSearchDate
        End Get
        Set(value As Boolean)
            _IsQuickSearchDate = value
            Changed("IsQuickSearchDate")
        End Set
    End Property

    ''' <summary>The quick range, as Utilities.GetStartDateByTimeRange takes it.</summary>
    Public Property SelectedTimeRange As TimeSpan
        Get
            Return _SelectedTimeRange
        End Get
        Set(value As TimeSpan)
            _SelectedTimeRange = value
            Changed("SelectedTimeRange")
        End Set
    End Property

    Private Sub Changed(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        RaiseEvent OnHandleFilterItemSelectionChanged()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
