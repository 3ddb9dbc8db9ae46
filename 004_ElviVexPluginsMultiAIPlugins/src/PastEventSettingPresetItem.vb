' Models one titled content block for a preset setting, with a text body and an observable list of
' ColorContentItem entries. It is a bindable item whose setters store the value and then raise
' PropertyChanged with the property name. HasContent is a separate flag that the caller sets;
' nothing here derives it from ContentText or ColorItems. Dispose clears the strings and disposes
' and empties the color list.
Imports System.ComponentModel
Public Class PastEventSettingPresetItem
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
    Public Property ColorItems As ObjectModel.ObservableCollection(Of ColorContentItem)
        Get
            Return _ColorItems
        End Get
        Set(value As ObjectModel.ObservableCollection(Of ColorContentItem))
            _ColorItems = value
            OnPropertyChanged("ColorItems")
        End Set
    End Property
    ''' <summary>
    ''' Created together with the object, so ColorItems starts as an empty collection rather than
    ''' Nothing. The setter can still replace it, or set it to Nothing.
    ''' </summary>
    Private _ColorItems As New ObjectModel.ObservableCollection(Of ColorContentItem)

    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Title = Nothing
                ContentText = Nothing
                ' Each color item is disposed before Clear, which raises a Reset on the
                ' collection. The property is then set to Nothing, which raises PropertyChanged.
                If ColorItems IsNot Nothing Then
                    For Each Item In ColorItems
                        Item.Dispose()
                    Next
                    ColorItems.Clear()
                    ColorItems = Nothing
                End If
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
