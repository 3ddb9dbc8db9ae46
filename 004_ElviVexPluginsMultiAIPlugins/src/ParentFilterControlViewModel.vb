' Holds the shared state of a filter panel for WPF-style binding and reports changes through its
' own events. Each setter stores its value and raises PropertyChanged with a name string that must
' match the property name exactly, including the "Threashold" spelling. Some setters also raise
' events such as OnHandleFilterItemChanged, OnHandleRefreshBorder and OnHandleApplyToAllThreshold
' for the owning control. The apply-to-all event carries FilterType, so FilterType should be set
' before the threshold properties change.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class ParentFilterControlViewModel
    Implements INotifyPropertyChanged, IDisposable
    Public Event OnHandleRefreshBorder()
    Public Event OnHandleFilterItemChanged()
    Public Event OnHandleApplyToAllThreshold(value As Double, filterType As Constants.SystemType)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ' Create the OnPropertyChanged method to raise the event
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Private _IsOnFilterItem As Boolean
    Public Property IsOnFilterItem() As Boolean
        Get
            Return _IsOnFilterItem
        End Get
        Set(ByVal value As Boolean)
            ' The equality guard means the item-changed event fires only on a real toggle, not
            ' when the same value is assigned again.
            If Not Object.Equals(_IsOnFilterItem, value) Then
                _IsOnFilterItem = value
                OnPropertyChanged("IsOnFilterItem")
                RaiseEvent OnHandleFilterItemChanged()
            End If
        End Set
    End Property

    Private _IsDisplayFilterItemSelected As Boolean
    Public Property IsDisplayFilterItemSelected() As Boolean
        Get
            Return _IsDisplayFilterItemSelected
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(_IsDisplayFilterItemSelected, value) Then
                _IsDisplayFilterItemSelected = value
                OnPropertyChanged("IsDisplayFilterItemSelected")
            End If
            ' This sits outside the guard, so every assignment, even of an unchanged value, asks
            ' listeners to redraw the border.
            RaiseEvent OnHandleRefreshBorder()
        End Set
    End Property


    Private _IsDisplayAdvanceMode As Boolean
    Public Property IsDisplayAdvanceMode() As Boolean
        Get
            Return _IsDisplayAdvanceMode
        End Get
        Set(ByVal value As Boolean)
            _IsDisplayAdvanceMode = value
            OnPropertyChanged("IsDisplayAdvanceMode")
        End Set
    End Property

    Private _ThreasholdAllValue As Double = 1
    Public Property ThresholdAllValue() As Double
        Get
            Return _ThreasholdAllValue
        End Get
        Set(ByVal value As Double)
            _ThreasholdAllValue = value
            OnPropertyChanged("ThresholdAllValue")
            ' The value is always stored and announced, but it is pushed to all items only while
            ' apply-to-all is checked.
            If IsCheckedThreasholdAll Then
                RaiseEvent OnHandleApplyToAllThreshold(_ThreasholdAllValue, FilterType)
            End If
        End Set
    End Property

    Private _IsCheckedThresholdAll As Boolean
    Public Property IsCheckedThreasholdAll() As Boolean
        Get
            Return _IsCheckedThresholdAll
        End Get
        Set(ByVal value As Boolean)
            _IsCheckedThresholdAll = value
            OnPropertyChanged("IsCheckedThreasholdAll")
            ' This fires on every assignment, unchecking included, passing the current threshold
            ' and FilterType.
            RaiseEvent OnHandleApplyToAllThreshold(ThresholdAllValue, FilterType)
        End Set
    End Property

    Private _FilterBorderThickness As Constants.FilterBorderThicknessStyle = Constants.FilterBorderThicknessStyle.Bottom
    Public Property FilterBorderThickness() As Constants.FilterBorderThicknessStyle
        Get
            Return _FilterBorderThickness
        End Get
        Set(ByVal value As Constants.FilterBorderThicknessStyle)
            _FilterBorderThickness = value
            OnPropertyChanged("FilterBorderThickness")
        End Set
    End Property

    Private _FilterType As Constants.SystemType
    Public Property FilterType() As Constants.SystemType
        Get
            Return _FilterType
        End Get
        Set(ByVal value As Constants.SystemType)
            ' No PropertyChanged is raised here, so bindings do not see changes to FilterType.
            _FilterType = value
        End Set
    End Property
    Public Sub New()
        ' No handlers are attached yet, so the setters' events reach no one during construction.
        ResetDefaultConfig()
    End Sub
    Public Overridable Sub ResetDefaultConfig(Optional isDeselectAll As Boolean = False)
        ' When isDeselectAll is True, the on/off state and advance mode are kept and only the
        ' threshold and selection state are reset.
        If Not isDeselectAll Then
            IsOnFilterItem = False
            IsDisplayAdvanceMode = False
        End If

        ' The order matters: if apply-to-all was checked, setting the value to 1 raises the apply
        ' event with 1, and unchecking then raises it again with 1.
        ThresholdAllValue = 1
        IsCheckedThreasholdAll = False
        IsDisplayFilterItemSelected = False
    End Sub

    Public Overridable Sub IsCheckChangeStatusButton(selectedCurrentCount As Integer, filterItemList As ObservableCollection(Of FilterDataItem))
        ' For example, a stored count of 3 while 2 items are Selected raises the event; an empty
        ' list counts as 0.
        If selectedCurrentCount <> filterItemList.Where(Function(a) a.Selected).Count Then
            RaiseEvent OnHandleFilterItemChanged()
        End If
    End Sub
#Region "IDisposable Support"
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only sets the flag; nothing else is released.
        If Not _DisposedValue Then
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private _DisposedValue As Boolean
#End Region
End Class
