' Holds bindable playback state for a video view: loading and playing flags, direction, speed
' label, popup and time text. Each setter stores its value and then raises PropertyChanged through
' OnPropertyChanged. Speed lives in _PlaybackSpeed. SetPlaybackSpeed sets it directly and writes
' the label, while PlaybackSpeed() steps it up one level. The direction flag must be set before
' the speed, because PlaybackSpeedText reads it to choose the sign.
Imports System.ComponentModel
Imports Genetec.Sdk.Media

Public Class PlaybackViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so this is harmless before the view
    ''' binds.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Starts as True, so the view shows loading until something clears it.
    ''' </summary>
    Private _PlaybackLoading As Boolean = True
    Public Property PlaybackLoading() As Boolean
        Get
            Return _PlaybackLoading
        End Get
        Set(ByVal value As Boolean)
            _PlaybackLoading = value
            OnPropertyChanged("PlaybackLoading")
        End Set
    End Property
    Private _PlaybackStatus As Boolean
    Public Property PlayingStatus() As Boolean
        Get
            Return _PlaybackStatus
        End Get
        Set(ByVal value As Boolean)
            _PlaybackStatus = value
            OnPropertyChanged("PlayingStatus")
        End Set
    End Property
    ''' <summary>
    ''' True means forward. It defaults to forward, so the speed label has no sign until this is set
    ''' to False.
    ''' </summary>
    Private _IsFastForward As Boolean = True
    Public Property PlaybackFastForward() As Boolean
        Get
            Return _IsFastForward
        End Get
        Set(ByVal value As Boolean)
            _IsFastForward = value
            OnPropertyChanged("PlaybackFastForward")
        End Set
    End Property
    Private _PlaybackSpeedText As String
    Public Property PlaybackSpeedText() As String
        Get
            Return _PlaybackSpeedText
        End Get
        Set(ByVal value As String)
            ' The sign is applied only at the moment of setting. Toggling PlaybackFastForward
            ' afterwards leaves the stored text as it was until the speed is set again. For
            ' example, with PlaybackFastForward False, setting "2x" stores "-2x".
            If _IsFastForward Then
                _PlaybackSpeedText = value
            Else
                _PlaybackSpeedText = "-" & value
            End If
            OnPropertyChanged("PlaybackSpeedText")
        End Set
    End Property
    Private _PopupOpen As Boolean
    Public Property PopupOpen() As Boolean
        Get
            Return _PopupOpen
        End Get
        Set(ByVal value As Boolean)
            _PopupOpen = value
            OnPropertyChanged("PopupOpen")
        End Set
    End Property
    Private _TimeData As String
    Public Property TimeData() As String
        Get
            Return _TimeData
        End Get
        Set(ByVal value As String)
            _TimeData = value
            OnPropertyChanged("TimeData")
        End Set
    End Property
    ''' <summary>
    ''' Kept as Object and starts at Normal. It is read and advanced only by SetPlaybackSpeed and
    ''' PlaybackSpeed().
    ''' </summary>
    Private _PlaybackSpeed As Object = PlaySpeed.Normal
    ''' <summary>
    ''' Maps each listed PlaySpeed to its label, for example DoubleFast becomes "2x". A value
    ''' outside these cases still gets stored, but the label keeps its previous text.
    ''' </summary>
    Public Sub SetPlaybackSpeed(ByVal value As PlaySpeed)
        Select Case value

            Case PlaySpeed.Half
                PlaybackSpeedText = "0.5x"
            Case PlaySpeed.Normal
                PlaybackSpeedText = "1x"
            Case PlaySpeed.DoubleFast
                PlaybackSpeedText = "2x"
            Case PlaySpeed.QuadFast
                PlaybackSpeedText = "4x"
            Case PlaySpeed.Speed6
                PlaybackSpeedText = "6x"
            Case PlaySpeed.Speed8
                PlaybackSpeedText = "8x"
            Case PlaySpeed.Speed10
                PlaybackSpeedText = "10x"
            Case PlaySpeed.Speed20
                PlaybackSpeedText = "20x"
            Case PlaySpeed.Speed40
                PlaybackSpeedText = "40x"
            Case PlaySpeed.Speed100
                PlaybackSpeedText = "100x"
        End Select
        _PlaybackSpeed = value
        OnPropertyChanged("PlaybackSpeed")
    End Sub
    ''' <summary>
    ''' Advances the stored speed one step along the ladder Half, Normal, 2x, 4x, 6x, 8x, 10x, 20x,
    ''' 40x, 100x, and returns the new value. For example, Speed40 becomes Speed100. This does not
    ''' update PlaybackSpeedText or raise PropertyChanged, so callers that show the label must pass
    ''' the result to SetPlaybackSpeed.
    ''' </summary>
    Public Function PlaybackSpeed() As PlaySpeed
        Select Case _PlaybackSpeed
            Case PlaySpeed.Half

                _PlaybackSpeed = PlaySpeed.Normal
            Case PlaySpeed.Normal
                _PlaybackSpeed = PlaySpeed.DoubleFast
            Case PlaySpeed.DoubleFast
                _PlaybackSpeed = PlaySpeed.QuadFast
            Case PlaySpeed.QuadFast
                _PlaybackSpeed = PlaySpeed.Speed6
            Case PlaySpeed.Speed6
                _PlaybackSpeed = PlaySpeed.Speed8
            Case PlaySpeed.Speed8
                _PlaybackSpeed = PlaySpeed.Speed10
            Case PlaySpeed.Speed10
                _PlaybackSpeed = PlaySpeed.Speed20
            Case PlaySpeed.Speed20
                _PlaybackSpeed = PlaySpeed.Speed40
            Case PlaySpeed.Speed40
                _PlaybackSpeed = PlaySpeed.Speed100
            ' The top step: Speed100 stays Speed100, so repeated calls saturate instead of
            ' wrapping around.
            Case PlaySpeed.Speed100
        End Select
        Return _PlaybackSpeed
    End Function

End Class
