' Holds the data for one feature entry: a title, some text, a content control used for its colour,
' and three plain strings for its type and request values. The title, text and colour setters
' raise PropertyChanged so bound views refresh. The type and request setters store their value
' without any notification. Dispose clears all six properties once, guarded by a flag.
Imports System.ComponentModel
Public Class AttributeItem
    Implements IDisposable
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Callers pass the literal property name, so renaming a property means updating that string
    ''' too, or bound views stop refreshing.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _FeatureItemTitle As String
    Public Property FeatureItemTitle As String
        Get
            Return _FeatureItemTitle
        End Get
        Set(value As String)
            _FeatureItemTitle = value
            OnPropertyChanged("FeatureItemTitle")
        End Set
    End Property

    Private _FeatureItemText As String
    Public Property FeatureItemText As String
        Get
            Return _FeatureItemText
        End Get
        Set(value As String)
            _FeatureItemText = value
            OnPropertyChanged("FeatureItemText")
        End Set
    End Property

    Private _FeatureItemColor As System.Windows.Controls.ContentControl
    Public Property FeatureItemColor As System.Windows.Controls.ContentControl
        Get
            Return _FeatureItemColor
        End Get
        Set(value As System.Windows.Controls.ContentControl)
            _FeatureItemColor = value
            OnPropertyChanged("FeatureItemColor")
        End Set
    End Property

    Private _FeatureItemType As String 'Dung de luu loai cua Feature khi pass vao Filter
    Public Property FeatureItemType As String
        Get
            Return _FeatureItemType
        End Get
        Set(value As String)
            _FeatureItemType = value
        End Set
    End Property

    ''' <summary>
    ''' Like the type field above, this setter raises no change notification, so a view bound to it
    ''' will not see later updates.
    ''' </summary>
    Private _FeatureItemTypeValueRequest As String
    Public Property FeatureItemTypeValueRequest As String
        Get
            Return _FeatureItemTypeValueRequest
        End Get
        Set(value As String)
            _FeatureItemTypeValueRequest = value
        End Set
    End Property

    Private _FeatureItemColorValueRequest As String
    Public Property FeatureItemColorValueRequest As String
        Get
            Return _FeatureItemColorValueRequest
        End Get
        Set(value As String)
            _FeatureItemColorValueRequest = value
        End Set
    End Property

#Region " IDisposable Support "
    ' To detect redundant calls
    Private _DisposedValue As Boolean
    ''' <summary>
    ''' The body runs at most once. With disposing set to True, it resets every property through its
    ''' setter, so title, text and colour each raise PropertyChanged with a Nothing value.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                FeatureItemTitle = Nothing
                FeatureItemText = Nothing
                FeatureItemColor = Nothing
                FeatureItemType = Nothing
                FeatureItemTypeValueRequest = Nothing
                FeatureItemColorValueRequest = Nothing
            End If
            ' Set whether or not disposing was True, so any later call does nothing.
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dont change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) Function
        Dispose(True)
        ' Tells the runtime not to finalize this object, since cleanup has already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
