' Holds the playback slots shown by the multi-view window as an ObservableCollection of
' PlaybackLayout items, each carrying a player control, a camera name and id, and flags for
' selection, closing and occupancy. The constructor seeds slot 0 with the first player and selects
' it. AddPlaybackLayout fills a slot by its position in the collection, while
' PlaybackLayoutSelectionChanged and SetUnUsedLayout find slots by LayoutIndex, so the two agree
' only while each item's LayoutIndex equals its position. GetPlaybackPanelsExistInLayout reports
' which slots past 0 hold a player. Dispose empties and drops the collection, after which the slot
' methods find no collection and change or return nothing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class PlaybackWindowViewModel
    Implements INotifyPropertyChanged, IDisposable

    Private Const NumberView As Integer = 4

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _PlaybackScreens As ObservableCollection(Of PlaybackLayout)


    Private _LayoutIndex As Integer

    ''' <summary>
    ''' This is public so callers can raise notifications by name; RaiseEvent does nothing when no
    ''' handler is attached.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property PlaybackScreens As ObservableCollection(Of PlaybackLayout)
        Get
            Return _PlaybackScreens
        End Get

        Set(value As ObservableCollection(Of PlaybackLayout))
            _PlaybackScreens = value
            ' Replacing the whole collection notifies bindings, so a list bound to PlaybackScreens
            ' rebinds to the new instance.
            OnPropertyChanged("PlaybackScreens")
        End Set
    End Property

    Public Property LayoutIndex As Integer
        Get
            Return _LayoutIndex
        End Get

        Set(ByVal value As Integer)
            _LayoutIndex = value
            OnPropertyChanged("LayoutIndex")
        End Set
    End Property

    Public Sub New(playbackPannel As ContentControl, aiCameraInfo As AICameraInfo)
        ' A new instance has no collection yet, so slot 0 is always created here. It holds the
        ' given panel, is shown and selected, and uses an empty name and id when aiCameraInfo is
        ' Nothing.
        If (_PlaybackScreens Is Nothing) Then
            _PlaybackScreens = New ObservableCollection(Of PlaybackLayout) From
                         {
                         New PlaybackLayout() With {
            .PlaybackItem = playbackPannel,
             .LayoutIndex = 0,
             .HasPlaybackPannel = True,
             .IsShowLayout = True,
             .CameraName = If(aiCameraInfo Is Nothing, String.Empty, aiCameraInfo.CameraName),
             .CameraId = If(aiCameraInfo Is Nothing, String.Empty, aiCameraInfo.CameraID),
             .IsSelected = True
            }
                         }
        End If
        ' The value is set through the field, so no PropertyChanged is raised during construction.
        _LayoutIndex = 0
    End Sub

    ''' <summary>
    ''' Builds a map from LayoutIndex to CameraId for occupied slots, skipping slot 0 and any slot
    ''' whose HasPlaybackPannel is False; a repeated LayoutIndex keeps the last CameraId. For
    ''' example, slots 0 (player), 1 (player, id "7") and 2 (freed) give {1: "7"}.
    ''' </summary>
    Public Function GetPlaybackPanelsExistInLayout() As Dictionary(Of Integer, String)
        Dim result As New Dictionary(Of Integer, String)
        Try
            If PlaybackScreens IsNot Nothing AndAlso PlaybackScreens.Count > 0 Then
                For Each playback In PlaybackScreens
                    If playback.LayoutIndex > 0 AndAlso playback.HasPlaybackPannel Then
                        If result.ContainsKey(playback.LayoutIndex) Then
                            result(playback.LayoutIndex) = playback.CameraId
                        Else
                            result.Add(playback.LayoutIndex, playback.CameraId)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception while reading the slots, such as the collection changing during the
            ' loop, returns an empty map rather than a partial one.
            result = New Dictionary(Of Integer, String)
        End Try
        Return result
    End Function

    Public Sub AddPlaybackLayout(playbackPannel As ContentControl, aiCameraInfo As AICameraInfo, layoutIndex As Integer)
        ' layoutIndex is a position in the collection, not a LayoutIndex value. A position at or
        ' past Count is ignored, and the slot must already exist because nothing is appended here.
        If (PlaybackScreens IsNot Nothing AndAlso PlaybackScreens.Count > layoutIndex) Then
            PlaybackScreens.Item(layoutIndex).PlaybackItem = playbackPannel
            PlaybackScreens.Item(layoutIndex).HasPlaybackPannel = True
            PlaybackScreens.Item(layoutIndex).CameraName = If(aiCameraInfo Is Nothing, String.Empty, aiCameraInfo.CameraName)
            PlaybackScreens.Item(layoutIndex).CameraId = If(aiCameraInfo Is Nothing, String.Empty, aiCameraInfo.CameraID)
            ' Only slots filled here become closable; slot 0 from the constructor starts with
            ' CanClosePlaybackLayout False.
            PlaybackScreens.Item(layoutIndex).CanClosePlaybackLayout = True
        End If
    End Sub

    Public Sub PlaybackLayoutSelectionChanged(layoutItem As PlaybackLayout)
        If PlaybackScreens IsNot Nothing Then
            ' Selection is single: every slot whose LayoutIndex equals the clicked one is selected
            ' and all others are cleared, and layoutItem must not be Nothing.
            For Each layout In PlaybackScreens
                If layout.LayoutIndex.Equals(layoutItem.LayoutIndex) Then
                    layout.IsSelected = True
                Else
                    layout.IsSelected = False
                End If
            Next
        End If
    End Sub

    Public Sub SetUnUsedLayout(layoutItem As PlaybackLayout)
        If PlaybackScreens IsNot Nothing Then
            For Each item In PlaybackScreens
                If item.LayoutIndex.Equals(layoutItem.LayoutIndex) Then
                    ' Frees the slot without removing it. The title shows the unused-view resource
                    ' text, the close button is disabled and the slot drops out of
                    ' GetPlaybackPanelsExistInLayout, while PlaybackItem and CameraId are kept
                    ' until AddPlaybackLayout overwrites them.
                    item.CameraName = My.Resources.ViewUnuseTitle
                    item.CanClosePlaybackLayout = False
                    item.HasPlaybackPannel = False
                End If
            Next
        End If
    End Sub


    Private _DisposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                'Remove item(s)
                If PlaybackScreens IsNot Nothing Then
                    For Each item In PlaybackScreens
                        If Not (item.PlaybackItem Is Nothing) Then
                            item.PlaybackItem.GetType()
                        End If
                    Next
                    PlaybackScreens.Clear()
                    ' Going through the property raises PropertyChanged so bound views release the
                    ' collection; afterwards the Nothing checks make the slot methods no-ops.
                    PlaybackScreens = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

'Layout
Public Class PlaybackLayout
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Each instance is one slot of the view. Only PlaybackItem, IsShowLayout, CameraName,
    ''' IsSelected and CanClosePlaybackLayout notify bindings, so changes to LayoutIndex,
    ''' HasPlaybackPannel or CameraId are not pushed to a bound view.
    ''' </summary>
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _LayoutIndex As Integer
    Public Property LayoutIndex As Integer
        Get
            Return _LayoutIndex
        End Get
        Set(value As Integer)
            _LayoutIndex = value
        End Set
    End Property

    Private _HasPlaybackPannel As Boolean
    Public Property HasPlaybackPannel As Boolean
        Get
            Return _HasPlaybackPannel
        End Get
        Set(value As Boolean)
            _HasPlaybackPannel = value
        End Set
    End Property

    Private _PlaybackItem As ContentControl
    Public Property PlaybackItem As ContentControl
        Get
            Return _PlaybackItem
        End Get
        Set(value As ContentControl)
            _PlaybackItem = value
            OnPropertyChanged("PlaybackItem")
        End Set
    End Property

    Private _IsShowLayout As Boolean
    Public Property IsShowLayout As Boolean
        Get
            Return _IsShowLayout
        End Get
        Set(value As Boolean)
            _IsShowLayout = value
            OnPropertyChanged("IsShowLayout")
        End Set
    End Property

    Private _CameraName As String
    Public Property CameraName As String
        Get
            Return _CameraName
        End Get
        Set(value As String)
            _CameraName = value
            OnPropertyChanged("CameraName")
        End Set
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            _IsSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    Private _CanClosePlaybackLayout As Boolean
    Public Property CanClosePlaybackLayout As Boolean
        Get
            Return _CanClosePlaybackLayout
        End Get
        Set(value As Boolean)
            _CanClosePlaybackLayout = value
            OnPropertyChanged("CanClosePlaybackLayout")
        End Set
    End Property

    Private _CameraId As String
    Public Property CameraId As String
        Get
            Return _CameraId
        End Get
        Set(value As String)
            _CameraId = value
        End Set
    End Property

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            ' This only marks the slot as disposed; nothing else is released.
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
