' Holds three hat choices (hat, knit hat, none) as a bindable, unselected list for a feature
' parameter, and routes each item's selection change to the base summary handler.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json

Public Class HatParam
    Inherits FeatureParam

    Private _HatList As ObservableCollection(Of HatItem)

    ''' <summary>
    ''' Left out of JSON, so instances get their items from the constructor rather than from
    ''' serialized data.
    ''' </summary>
    <JsonIgnore()>
    Public Property HatList As ObservableCollection(Of HatItem)
        Get
            Return _HatList
        End Get
        Set(value As ObservableCollection(Of HatItem))
            _HatList = value
            OnPropertyChanged(NameOf(HatList))
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Similarity = 1
        If _HatList Is Nothing Then
            _HatList = New ObservableCollection(Of HatItem)(
            {New HatItem With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextHat, .ValueRequest = "cap_hat"},
             New HatItem With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextKnitHat, .ValueRequest = "knit-hat"},
             New HatItem With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextNoHat, .ValueRequest = "none"}
            })
        End If
        For Each o As HatItem In _HatList
            ' Only items present at construction are wired, and the override simply defers to the
            ' base handler.
            AddHandler o.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
        Next
    End Sub
    Public Overrides Sub ItemSummarySelectionChanged()
        MyBase.ItemSummarySelectionChanged()
    End Sub

#Region "IDisposable Support"
    Protected Overrides Sub Dispose(disposing As Boolean)

        ' Guarded so a repeated Dispose call does nothing.
        If Not _DisposedValue Then
            If disposing Then
                If HatList IsNot Nothing Then
                    For Each o As HatItem In HatList
                        o.Dispose()
                    Next
                    HatList.Clear()
                    ' Assigning through the property raises a change notification for bound views.
                    HatList = Nothing
                End If
                MyBase.Dispose(True)
            End If
        End If
        ' Set even when disposing is False, so later calls skip cleanup.
        _DisposedValue = True
    End Sub
#End Region


End Class
