' Two FeatureItem subclasses, for bags and shoes, each hold a main color and a list of similar
' colors; every setter stores the value and then calls the inherited OnPropertyChanged with the
' property's name, and Dispose clears the color before the base cleanup.
Imports System.Xml.Serialization
Imports ElviVex.Plugins.ASM300PluginsSDK
Imports System.Runtime.Caching

Public Class BagColorItem
    Inherits FeatureItem


    Private _BagColor As String

    Public Property BagColor As String
        Get
            Return _BagColor
        End Get
        Set(value As String)
            _BagColor = value
            OnPropertyChanged("BagColor")
        End Set
    End Property

    Private _ListBagSimilarColors As List(Of String)

    Public Property ListBagSimilarColors As List(Of String)
        Get
            Return _ListBagSimilarColors
        End Get
        Set(value As List(Of String))
            ' The list is kept by reference, so later edits to it by the caller change this item
            ' without any notification.
            _ListBagSimilarColors = value
            OnPropertyChanged("ListBagSimilarColors")
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Going through the property rather than the field raises a BagColor change notification
        ' during disposal, before the base Dispose runs.
        BagColor = Nothing


        MyBase.Dispose(disposing)
    End Sub

End Class


Public Class ShoesColorItem
    Inherits FeatureItem


    Private _ShoesColor As String

    Public Property ShoesColor As String
        Get
            Return _ShoesColor
        End Get
        Set(value As String)
            _ShoesColor = value
            OnPropertyChanged("ShoesColor")
        End Set
    End Property

    Private _ListShoesSimilarColors As List(Of String)

    Public Property ListShoesSimilarColors As List(Of String)
        Get
            Return _ListShoesSimilarColors
        End Get
        Set(value As List(Of String))
            _ListShoesSimilarColors = value
            OnPropertyChanged("ListShoesSimilarColors")
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' As with bags, this raises a ShoesColor notification before the base disposal.
        ShoesColor = Nothing


        MyBase.Dispose(disposing)
    End Sub

End Class
