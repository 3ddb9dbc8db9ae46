' Code-behind for a WPF control that shows several playback slots, each bound to a PlaybackLayout
' held by a PlaybackWindowViewModel that the constructor creates and sets as DataContext. The
' mouse-up and close-button handlers find the PlaybackLayout in the clicked element's DataContext
' and pass it to the view model, which then changes the selection or frees the slot. When the
' control is unloaded and has no parent left, it raises OnHandleReleaseMultiPlaybackView so the
' host can let it go. Dispose disposes the view model and sets DataContext to Nothing, after which
' the handlers find no view model and act on nothing.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class PlaybackWindowExtend
    Implements IDisposable

    ''' <summary>
    ''' Raised by the Unloaded handler when the control is unloaded and no longer has a parent.
    ''' </summary>
    Event OnHandleReleaseMultiPlaybackView()
    ''' <summary>
    ''' Asks the VI playback action (PlaybackFullScreenAction) for a player of the given cameras.
    ''' </summary>
    Event OnHandleRequestGetPlaybackVideo(cameras As List(Of Integer), ByRef playbackPannel As IPlayBackControl, ByRef aiCameraInfo As AICameraInfo, graphicsObjectID As Integer)

    Dim _ViewModel As PlaybackWindowViewModel = Nothing
    ''' <summary>
    ''' Maps a layout index to a channel string; the close handler drops the entry for the slot
    ''' being freed.
    ''' </summary>
    Dim _LocalCamerasReversed As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

    Sub New(playbackPannel As ContentControl, aiCameraInfo As AICameraInfo)
        ' This call is required by the designer.
        InitializeComponent()
        ' The initial panel and camera go into slot 0 of the new view model, and DataContext must
        ' stay this view model for the handlers below to act.
        _ViewModel = New PlaybackWindowViewModel(playbackPannel, aiCameraInfo)
        Me.DataContext = _ViewModel
    End Sub


    Private Sub LayoutSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LayoutTypeSelection.SelectionChanged
        If Not (Me.DataContext Is Nothing) Then
            If Me.DataContext.GetType = GetType(PlaybackWindowViewModel) Then
            End If
        End If
    End Sub

    Private Sub ContentControl_Drop(sender As Object, e As DragEventArgs)

    End Sub

    Private Sub ClosePlaybackButton_Click(sender As Object, e As RoutedEventArgs)
        Dim playbackLayout As PlaybackLayout = Nothing
        ' sender is the close button, and its DataContext is read as the PlaybackLayout of the
        ' slot to free.
        Dim btn As Button = sender
        If Not (btn Is Nothing) Then
            playbackLayout = btn.DataContext
        End If

        If Not (Me.DataContext Is Nothing) Then
            If Me.DataContext.GetType = GetType(PlaybackWindowViewModel) And Not (playbackLayout Is Nothing) Then
                'Remove camera (if exists)
                Dim _ChannelSelected As String = String.Empty
                If Not (_LocalCamerasReversed Is Nothing) Then
                    ' TryGetValue leaves _ChannelSelected as Nothing when the index is absent, so
                    ' only an entry with a non-empty channel is removed.
                    _LocalCamerasReversed.TryGetValue(playbackLayout.LayoutIndex, _ChannelSelected)
                    If Not String.IsNullOrEmpty(_ChannelSelected) Then
                        _LocalCamerasReversed.Remove(playbackLayout.LayoutIndex)
                    End If
                End If
                'PlaybackPannel
                CType(Me.DataContext, PlaybackWindowViewModel).SetUnUsedLayout(playbackLayout)
            End If
        End If

    End Sub

    ''' <summary>
    ''' OriginalSource is the innermost element hit. Only an exact Grid, TextBlock, Image or Border
    ''' is accepted, because the GetType comparison does not match subclasses, and its DataContext
    ''' must be a PlaybackLayout. Any other element leaves playbackLayout as Nothing and the
    ''' selection is unchanged.
    ''' </summary>
    Private Sub PlaybackPanelList_PreviewMouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        Dim playbackLayout As PlaybackLayout = Nothing
        Dim _Type As Type = e.OriginalSource.GetType
        If (_Type = GetType(Grid)) Then
            Dim _ButtonExpander As Grid = e.OriginalSource
            If Not (_ButtonExpander Is Nothing) Then
                If TypeOf (_ButtonExpander.DataContext) Is PlaybackLayout Then
                    playbackLayout = _ButtonExpander.DataContext
                End If
            End If
        ElseIf (_Type = GetType(TextBlock)) Then
            Dim _ButtonDescription As TextBlock = e.OriginalSource
            If Not (_ButtonDescription Is Nothing) Then
                If TypeOf (_ButtonDescription.DataContext) Is PlaybackLayout Then
                    playbackLayout = _ButtonDescription.DataContext
                End If
            End If
        ElseIf (_Type = GetType(Image)) Then
            Dim _ButtonIcon As Image = e.OriginalSource
            If Not (_ButtonIcon Is Nothing) Then
                If TypeOf (_ButtonIcon.DataContext) Is PlaybackLayout Then
                    playbackLayout = _ButtonIcon.DataContext
                End If
            End If
        ElseIf (_Type = GetType(Border)) Then
            Dim _ButtonBorder As Border = e.OriginalSource
            If Not (_ButtonBorder Is Nothing) Then
                If TypeOf (_ButtonBorder.DataContext) Is PlaybackLayout Then
                    playbackLayout = _ButtonBorder.DataContext
                End If
            End If
        End If

        If Not (Me.DataContext Is Nothing) Then
            If Me.DataContext.GetType = GetType(PlaybackWindowViewModel) And Not (playbackLayout Is Nothing) Then
                ' The view model marks this slot selected and clears every other slot.
                CType(Me.DataContext, PlaybackWindowViewModel).PlaybackLayoutSelectionChanged(playbackLayout)
            End If
        End If
    End Sub

    Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If TypeOf (sender) Is PlaybackWindowExtend Then
            ' A Nothing parent means the control was taken out of its container; an Unloaded
            ' raised while it still has a parent is ignored.
            Dim _Parent As DockPanel = CType(sender, PlaybackWindowExtend).Parent
            If (_Parent Is Nothing) Then
                ' The handler is detached before notifying so that a later Unloaded does not raise
                ' the release event again.
                RemoveHandler Me.Unloaded, AddressOf Me.UserControl_Unloaded
                RaiseEvent OnHandleReleaseMultiPlaybackView()
            End If
        End If
    End Sub


#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Only a PlaybackWindowViewModel DataContext is disposed, and clearing DataContext
                ' afterwards leaves the click handlers with nothing to act on.
                If Not (Me.DataContext Is Nothing) Then
                    If Me.DataContext.GetType = GetType(PlaybackWindowViewModel) Then
                        CType(Me.DataContext, PlaybackWindowViewModel).Dispose()
                        Me.DataContext = Nothing
                    End If
                End If
                _ViewModel = Nothing
                If Not (_LocalCamerasReversed Is Nothing) Then
                    _LocalCamerasReversed.Clear()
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
#End Region

End Class
