' A WPF user control that publishes a background brush and an exclusion flag as change-notifying
' properties and makes itself its own DataContext, so its XAML can bind straight to BG and
' IsExcluded. Each setter stores the value and then raises PropertyChanged with that property's
' name.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Media
Imports Newtonsoft.Json

Public Class ColorSelection
    Implements INotifyPropertyChanged

    Private Sub NotifyPropertyChanged(propertyname As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyname))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _BG As Brush
    Public Property BG As Brush
        Get
            Return Me._BG
        End Get
        Set(value As Brush)
            Me._BG = value
            ' The string must match the property name exactly, or bindings on BG will not refresh.
            NotifyPropertyChanged("BG")
        End Set
    End Property
    Private _IsExcluded As Boolean = False
    Public Property IsExcluded As Boolean
        Get
            Dim currentBackground = Me.Background
            Return Me._IsExcluded
        End Get
        Set(value As Boolean)
            Me._IsExcluded = value
            NotifyPropertyChanged("IsExcluded")
        End Set
    End Property
    ''' <summary>
    ''' Setting DataContext to Me after InitializeComponent makes XAML bindings resolve against this
    ''' control's own properties.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me

    End Sub
End Class
