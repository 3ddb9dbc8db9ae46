' Holds one title/content row for an LPR matching tooltip, with an optional color string and a
' list of extra strings. Title, Content and ColorContent raise PropertyChanged on every set, but
' Attributes does not. Dispose clears the fields once, and because it uses the setters, listeners
' get change notices carrying Nothing.
Imports System.ComponentModel

<Serializable()>
Public Class DetailLPRMatchingItem
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' NonSerialized applies to the event's backing delegate, so subscribers such as bound views
    ''' are not written out when the item is serialized.
    ''' </summary>
    <NonSerialized()>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Title As String
    Public Property Title() As String
        Set(ByVal value As String)
            _Title = value
            OnPropertyChanged("Title")
        End Set
        Get
            Return _Title
        End Get
    End Property
    Private _Content As String
    Public Property Content() As String
        Set(ByVal value As String)
            _Content = value
            OnPropertyChanged("Content")
        End Set
        Get
            Return _Content
        End Get
    End Property
    Private _ColorContent As String
    Public Property ColorContent() As String
        Set(ByVal value As String)
            _ColorContent = value
            OnPropertyChanged("ColorContent")
        End Set
        Get
            Return _ColorContent
        End Get
    End Property

    Private _Attributes As List(Of String)
    Public Property Attributes() As List(Of String)
        Set(ByVal value As List(Of String))
            _Attributes = value
        End Set
        Get
            Return _Attributes
        End Get
    End Property

    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me.Title = Nothing
                Me.Content = Nothing
                Me.ColorContent = Nothing
                ' The list is emptied before the reference is dropped, so any other holder of the
                ' same list also sees it empty.
                If Attributes IsNot Nothing Then
                    Attributes.Clear()
                    Attributes = Nothing
                End If
            End If

            ' Set whether or not disposing is True, so any later call, from either path, does
            ' nothing.
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
