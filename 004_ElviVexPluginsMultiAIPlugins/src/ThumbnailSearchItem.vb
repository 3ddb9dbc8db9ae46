' Defines the item models used by PluginResultViewModel: a dated group of thumbnails with a
' formatted header, plus the sort option and display-mode option entries. Each raises
' PropertyChanged from its setters and follows the dispose pattern with a _DisposedValue flag, so
' a second Dispose does nothing. A group owns its thumbnails and disposes them along with itself.
' The header text joins the culture's short date to a one-hour range built from the item's hour.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports ElviVex.Plugins.FaceMatching.Common

Public Class ThumbnailSearchItem
    Implements IDisposable, INotifyPropertyChanged

#Region "Members"
    ''' <summary>
    ''' DateTime.MinValue means no date; DateItemFormat then returns an empty string.
    ''' </summary>
    Private _DateItem As DateTime
    Private _RelevanceSortTitle As String
    Private _ListThumbnail As ObservableCollection(Of BaseThumbnail)
#End Region

#Region "Property"
    Public Property DateItem As Date
        Get
            Return _DateItem
        End Get
        Set(value As Date)
            _DateItem = value
            OnPropertyChanged("DateItem")
        End Set
    End Property

    Public Property RelevanceSortTitle As String
        Get
            Return _RelevanceSortTitle
        End Get
        Set(value As String)
            _RelevanceSortTitle = value
            OnPropertyChanged("RelevanceSortTitle")
        End Set
    End Property

    ' Format display method for group header
    Public ReadOnly Property DateItemFormat As String
        Get
            ' Follows the current culture, so the header text changes with the UI culture. The
            ' DateItem setter notifies only "DateItem", so a view bound here is not told when the
            ' date changes.
            Dim shortDateFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern

            ' Dispose writes MinValue, so a disposed group shows an empty header.
            If _DateItem = DateTime.MinValue Then
                Return String.Empty
            Else
                Return _DateItem.ToString(shortDateFormat) & FormatTime()
            End If

        End Get
    End Property

    Public Property ListThumbnail As ObservableCollection(Of BaseThumbnail)
        Get
            Return _ListThumbnail
        End Get
        Set(value As ObservableCollection(Of BaseThumbnail))
            _ListThumbnail = value
            OnPropertyChanged("ListThumbnail")
        End Set
    End Property

#End Region

    Public Sub New()
        _ListThumbnail = New ObservableCollection(Of BaseThumbnail)
    End Sub

    ''' <summary>
    ''' Minutes are dropped, so the range always starts and ends on the hour. "hh" on a TimeSpan is
    ''' the hours component padded to two digits, not a 12-hour clock, so 14:35 yields "
    ''' 14:00-15:00".
    ''' </summary>
    Private Function FormatTime() As String
        ' Build the hour range that starts at the current time value, e.g. 09:00-10:00
        Dim startTimeSpan As TimeSpan = _DateItem.TimeOfDay
        Dim oneHour As TimeSpan = TimeSpan.FromHours(1)

        Const nowTimeSpanWithTwoHourDigits As String = "hh"
        ' Taken from the current culture, so it may not be ":".
        Dim timeSeparator As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        ' For 23:10 the end is one day and 00:10, whose hours component is 0, giving "
        ' 23:00-00:00".
        Return " " & startTimeSpan.ToString(nowTimeSpanWithTwoHourDigits) & timeSeparator & "00" & "-" & startTimeSpan.Add(oneHour).ToString(nowTimeSpanWithTwoHourDigits) & timeSeparator & "00"
    End Function

#Region "Dispose"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Going through the setter raises PropertyChanged, and MinValue makes
                ' DateItemFormat return an empty string.
                Me.DateItem = Date.MinValue
                Me.RelevanceSortTitle = Nothing

                If ListThumbnail IsNot Nothing Then
                    ' Each thumbnail is disposed before the collection is cleared and released
                    ' through the notifying setter.
                    For Each item In ListThumbnail
                        item.Dispose()
                    Next
                    ListThumbnail.Clear()
                    ListThumbnail = Nothing
                End If
            End If
        End If
        ' Set outside the outer check and regardless of disposing, so any later call skips
        ' cleanup.
        Me._DisposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "INotifyPropertyChanged Implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class

''' <summary>
''' One entry of the sort picker: a display label and a Constants.SortType value;
''' PluginResultViewModel builds these with object initializers.
''' </summary>
Public Class SortItem
    Implements IDisposable, INotifyPropertyChanged

    Public Sub New()

    End Sub

#Region "Members"
    Private _SortText As String
    Private _SortType As Constants.SortType
#End Region

#Region "Property"
    Public Property SortText As String
        Get
            Return _SortText
        End Get
        Set(value As String)
            _SortText = value
            OnPropertyChanged("SortText")
        End Set
    End Property
    Public Property SortType As Constants.SortType
        Get
            Return _SortType
        End Get
        Set(value As Constants.SortType)
            _SortType = value
            OnPropertyChanged("SortType")
        End Set
    End Property
#End Region

#Region "Dispose"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Unlike ThumbnailSearchItem, the flag is set inside the check, so only the first call
        ' does any work. The same item may be disposed twice, once in the list and once as the
        ' selection.
        If Not Me._DisposedValue Then
            If disposing Then
                ' Setting Nothing goes through the setter and raises PropertyChanged.
                Me.SortText = Nothing
            End If
            Me._DisposedValue = True
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "INotifyPropertyChanged Implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
''' <summary>
''' One entry of the display-mode picker: a label and a Constants.ModeDisplayType, such as List or
''' TimeLine, with the same notify and dispose shape as SortItem.
''' </summary>
Public Class ModeDisplayItem
    Implements IDisposable, INotifyPropertyChanged

    Public Sub New()

    End Sub

#Region "Members"
    Private _ModeDisplayText As String
    Private _ModeDisplayType As Constants.ModeDisplayType
#End Region

#Region "Property"
    Public Property ModeDisplayText As String
        Get
            Return _ModeDisplayText
        End Get
        Set(value As String)
            _ModeDisplayText = value
            OnPropertyChanged("ModeDisplayText")
        End Set
    End Property
    Public Property ModeDisplayType As Constants.ModeDisplayType
        Get
            Return _ModeDisplayType
        End Get
        Set(value As Constants.ModeDisplayType)
            _ModeDisplayType = value
            OnPropertyChanged("ModeDisplayType")
        End Set
    End Property

#End Region

#Region "Dispose"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call clears the label, and that goes through the notifying setter; later
        ' calls return at once.
        If Not Me._DisposedValue Then
            If disposing Then
                Me.ModeDisplayText = Nothing
            End If
            Me._DisposedValue = True
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "INotifyPropertyChanged Implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
