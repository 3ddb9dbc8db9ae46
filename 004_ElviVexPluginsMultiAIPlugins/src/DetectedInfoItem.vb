' Holds one title and content pair of detected information for display, raising PropertyChanged
' after each value is stored so bound views refresh. Dispose only records that it ran and releases
' nothing.
Imports System.ComponentModel

Public Class DetectedInfoItem : Implements INotifyPropertyChanged, IDisposable

#Region "Properties"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _TitleName As String
    Public Property TitleName() As String
        Get
            Return Me._TitleName
        End Get
        Set(ByVal value As String)
            Me._TitleName = value
            Me.OnPropertyChanged("TitleName")
        End Set
    End Property

    Private _ContentName As String
    Public Property ContentName() As String
        Get
            Return Me._ContentName
        End Get
        Set(ByVal value As String)
            Me._ContentName = value
            Me.OnPropertyChanged("ContentName")
        End Set
    End Property

#End Region
    Private _DisposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Sets the flag on the first call and ignores later calls. The disposing argument is not read.
    ''' A subclass can override this method to add cleanup, which Dispose() reaches through its call
    ''' with True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
