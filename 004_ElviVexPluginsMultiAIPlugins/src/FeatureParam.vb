' Bindable per-parameter filter settings: similarity, exclusion and whether similar values are
' included. The IsExcluded and IsIncludeSimilar setters call overridable hook methods, and each
' base hook raises one event, so subclasses can intercept them. IsFlagNotChangeData holds back
' only the watchlist hook, leaving PropertyChanged and the summary hook active. Disposal clears
' references through the setters.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Windows.Media

Public Class FeatureParam
    Implements INotifyPropertyChanged
    Implements IDisposable

    Public Event OnHandleItemChanged()
    Public Event OnHandleItemSelectionChanged()
    Public Event OnHandleDataItemChanged(listDataItemChanged As List(Of FilterDataItem))
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Sub New()

    End Sub

    ''' <summary>
    ''' When True, the setters still raise PropertyChanged and call ItemSummarySelectionChanged, but
    ''' WatchlistItemSelectionChanged is not called.
    ''' </summary>
    Public Property IsFlagNotChangeData As Boolean = False

    Private _Similarity As Double
    Public Property Similarity() As Double
        Get
            Return _Similarity
        End Get
        Set(ByVal value As Double)
            _Similarity = value
            OnPropertyChanged("Similarity")
        End Set
    End Property

    Private _IsExcluded As Boolean
    Public Property IsExcluded() As Boolean
        Get
            Return _IsExcluded
        End Get
        Set(ByVal value As Boolean)
            _IsExcluded = value
            OnPropertyChanged("IsExcluded")

            ' With IsIncludeSimilar True, changing IsExcluded raises only PropertyChanged. With
            ' both flags False, both hooks run: the summary hook first, then the watchlist hook.
            If IsIncludeSimilar = False Then
                ItemSummarySelectionChanged()
            End If

            If IsFlagNotChangeData = False Then
                If IsIncludeSimilar = False Then
                    WatchlistItemSelectionChanged()
                End If
            End If

        End Set
    End Property

    Private _DisplayIcon As ImageSource
    <JsonIgnore>
    Public Property DisplayIcon() As ImageSource
        Get
            Return _DisplayIcon
        End Get
        Set(ByVal value As ImageSource)
            _DisplayIcon = value
            OnPropertyChanged("DisplayIcon")
        End Set
    End Property

    Private _IsIncludeSimilar As Boolean
    Public Property IsIncludeSimilar() As Boolean
        Get
            Return _IsIncludeSimilar
        End Get
        Set(ByVal value As Boolean)
            _IsIncludeSimilar = value
            OnPropertyChanged("IsIncludeSimilar")
            ' Unlike IsExcluded, this setter always calls the summary hook, whatever its own
            ' value.
            ItemSummarySelectionChanged()

            If IsFlagNotChangeData = False Then
                WatchlistItemSelectionChanged()
            End If
        End Set
    End Property

    Private _IsEnabledCheckboxSimilar As Boolean = True
    Public Property IsEnabledCheckboxSimilar() As Boolean
        Get
            Return _IsEnabledCheckboxSimilar
        End Get
        Set(ByVal value As Boolean)
            _IsEnabledCheckboxSimilar = value
            OnPropertyChanged("IsEnabledCheckboxSimilar")
        End Set
    End Property

    ''' <summary>
    ''' Plain storage with no change notification. The same holds for ItemColorChanged,
    ''' ItemControlType and ColorExcludedValue.
    ''' </summary>
    Private _ItemChanged As String
    Public Property ItemChanged() As String
        Get
            Return _ItemChanged
        End Get
        Set(ByVal value As String)
            _ItemChanged = value
        End Set
    End Property
    Private _ItemColorChanged As String
    Public Property ItemColorChanged() As String
        Get
            Return _ItemColorChanged
        End Get
        Set(ByVal value As String)
            _ItemColorChanged = value
        End Set
    End Property

    Private _ItemControlType As Constants.ControlParmeterType
    Public Property ItemControlType() As Constants.ControlParmeterType
        Get
            Return _ItemControlType
        End Get
        Set(ByVal value As Constants.ControlParmeterType)
            _ItemControlType = value
        End Set
    End Property

    Private _ColorExcludedValue As String
    Public Property ColorExcludedValue() As String
        Get
            Return _ColorExcludedValue
        End Get
        Set(ByVal value As String)
            _ColorExcludedValue = value
        End Set
    End Property

    ''' <summary>
    ''' Overridable hooks: a subclass can replace or extend what happens on a change. The base
    ''' versions only raise an event.
    ''' </summary>
    Public Overridable Sub ItemSummarySelectionChanged()
        RaiseEvent OnHandleItemSelectionChanged()
    End Sub

    ''' <summary>
    ''' Raises OnHandleItemChanged, not OnHandleItemSelectionChanged, so watchlist handlers attach
    ''' to that event.
    ''' </summary>
    Public Overridable Sub WatchlistItemSelectionChanged()
        RaiseEvent OnHandleItemChanged()
    End Sub

    ''' <summary>
    ''' Not called by any setter here; it passes the given list on to OnHandleDataItemChanged
    ''' unchanged.
    ''' </summary>
    Public Overridable Sub DataItemSelectionChanged(listDataItemChanged As List(Of FilterDataItem))
        RaiseEvent OnHandleDataItemChanged(listDataItemChanged)
    End Sub

    Public _DisposedValue As Boolean ' 偵測多餘的呼叫

    ''' <summary>
    ''' DisplayIcon is cleared through its setter, so PropertyChanged fires with Nothing. The other
    ''' three have no notification, so clearing them is silent.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                DisplayIcon = Nothing
                ItemChanged = Nothing
                ItemColorChanged = Nothing
                ColorExcludedValue = Nothing
            End If
        End If
        _DisposedValue = True
    End Sub

    ' 加入這個程式碼正確地實作可處置的模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 請勿變更這個程式碼。請將清除程式碼放入上面的 Dispose（disposing As Boolean）中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
