' Holds one camera and a bindable list of thumbnails for it, starting with an empty list so
' callers can add items right away. Replacing the list raises PropertyChanged, and Dispose clears
' both references.
Imports System.ComponentModel

Public Class ThumbnailModel
    Implements IDisposable
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' No disposed flag is kept, so calling this again just repeats the Nothing checks; clearing
    ''' ListThumbnail through its property notifies bound views that the list is gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If ListThumbnail IsNot Nothing Then
            ListThumbnail = Nothing
        End If
        If Camera IsNot Nothing Then
            Camera = Nothing
        End If
    End Sub

    Public Property Camera As AICameraInfo

    Private _ListThumbnail As ObjectModel.ObservableCollection(Of BaseThumbnail)
    Public Property ListThumbnail As ObjectModel.ObservableCollection(Of BaseThumbnail)
        Get
            Return _ListThumbnail
        End Get
        Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of BaseThumbnail))
            _ListThumbnail = value
            OnPropertyChanged("ListThumbnail")
        End Set
    End Property

    Public Sub New()
        If _ListThumbnail Is Nothing Then
            _ListThumbnail = New ObjectModel.ObservableCollection(Of BaseThumbnail)()
        End If
    End Sub
End Class
