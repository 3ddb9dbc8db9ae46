Imports System.ComponentModel
Imports System.Windows

Public Class TimeHeader
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public Property Id As Integer
    Public Property Header As String
    Public Property DateItem As DateTime
    ' The alarms a timeline slot shows: after DateTimeMin, up to and including DateTimeMax.
    Public Property DateTimeMin As DateTime
    Public Property DateTimeMax As DateTime
    Public Property ItemWidth As Integer = 160
    ' Width Define width of one item in header and one video panel
    Public Property ItemMargin As Thickness = New Thickness(0)

    ''' <summary>
    ''' Only the time of day is shown, in the current culture's long time pattern. The date part of
    ''' DateItem is dropped.
    ''' </summary>
    Public ReadOnly Property StringDate As String
        Get
            Return DateItem.ToLongTimeString
        End Get
    End Property
End Class
