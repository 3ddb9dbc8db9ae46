' Holds one entry of a preset category list: a title, a text body, a HasContent flag and an
' optional WPF ImageSource thumbnail. Each property raises PropertyChanged with its name after the
' field is stored. The PastEventPresetItemViewModel collections hold this type and dispose each
' entry. Dispose here clears only the title and the text.
Imports System.ComponentModel
Imports System.Windows.Media

Public Class PastSettingPresetItem
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property HasContent As Boolean
        Get
            Return _HasContent
        End Get
        Set(value As Boolean)
            _HasContent = value
            OnPropertyChanged("HasContent")
        End Set
    End Property
    Private _HasContent As Boolean

    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            OnPropertyChanged("Title")
        End Set
    End Property
    Private _Title As String

    Public Property ContentText As String
        Get
            Return _ContentText
        End Get
        Set(value As String)
            _ContentText = value
            OnPropertyChanged("ContentText")
        End Set
    End Property
    Private _ContentText As String

    Public Property ImageThumbnail As ImageSource
        Get
            Return _ImageThumbnail
        End Get
        Set(value As ImageSource)
            _ImageThumbnail = value
            OnPropertyChanged("ImageThumbnail")
        End Set
    End Property
    Private _ImageThumbnail As ImageSource

    Private _DisposedValue As Boolean
    ''' <summary>
    ''' The first call with disposing True clears Title and ContentText through their setters,
    ''' notifying listeners. The flag is set either way, so later calls do nothing. It never
    ''' modifies any collection that holds this item, which lets the view model dispose entries
    ''' while enumerating them.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Title = Nothing
                ContentText = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
