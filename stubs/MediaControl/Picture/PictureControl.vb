' Stand-in for the maker's MediaControl.Picture.PictureControl: shows the frames of the GIF named by
' ResourceUri one after another, DelayFrame milliseconds apart, from loading to unloading; IsStop holds
' the current frame.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace MediaControl.Picture

    Public Class PictureControl
        Inherits Image

        Public Shared ReadOnly ResourceUriProperty As DependencyProperty =
            DependencyProperty.Register("ResourceUri", GetType(String), GetType(PictureControl), New PropertyMetadata(Nothing, AddressOf OnResourceUriChanged))

        Public Shared ReadOnly DelayFrameProperty As DependencyProperty =
            DependencyProperty.Register("DelayFrame", GetType(Integer), GetType(PictureControl), New PropertyMetadata(100, AddressOf OnDelayFrameChanged))

        Public Shared ReadOnly IsStopProperty As DependencyProperty =
            DependencyProperty.Register("IsStop", GetType(Boolean), GetType(PictureControl), New PropertyMetadata(False, AddressOf OnIsStopChanged))

        Private ReadOnly _Timer As New DispatcherTimer()
        Private _Frames As BitmapFrame() = {}
        Private _FrameIndex As Integer

        Public Sub New()
            _Timer.Interval = TimeSpan.FromMilliseconds(DelayFrame)
            AddHandler _Timer.Tick, AddressOf ShowNextFrame
            AddHandler Loaded, Sub(sender, e) UpdateTimer()
            AddHandler Unloaded, Sub(sender, e) _Timer.Stop()
        End Sub

        ''' <summary>Pack URI of the GIF, absolute or relative to the application (/Assembly;component/path).</summary>
        Public Property ResourceUri As String
            Get
                Return CStr(GetValue(ResourceUriProperty))
            End Get
            Set(value As String)
                SetValue(ResourceUriProperty, value)
            End Set
        End Property

        ''' <summary>Milliseconds each frame stays.</summary>
        Public Property DelayFrame As Integer
            Get
                Return CInt(GetValue(DelayFrameProperty))
            End Get
            Set(value As Integer)
                SetValue(DelayFrameProperty, value)
            End Set
        End Property

        Public Property IsStop As Boolean
            Get
                Return CBool(GetValue(IsStopProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsStopProperty, value)
            End Set
        End Property

        Private Shared Sub OnResourceUriChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, PictureControl).LoadFrames()
        End Sub

        Private Shared Sub OnDelayFrameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, PictureControl)._Timer.Interval = TimeSpan.FromMilliseconds(CInt(e.NewValue))
        End Sub

        Private Shared Sub OnIsStopChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, PictureControl).UpdateTimer()
        End Sub

        Private Sub LoadFrames()
            _Frames = {}
            _FrameIndex = 0
            If Not String.IsNullOrEmpty(ResourceUri) Then
                Dim location = New Uri(ResourceUri, UriKind.RelativeOrAbsolute)
                If Not location.IsAbsoluteUri Then
                    location = New Uri(New Uri("pack://application:,,,/"), location)
                End If
                Dim decoder = BitmapDecoder.Create(location, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
                _Frames = decoder.Frames.ToArray()
            End If
            Source = If(_Frames.Length > 0, _Frames(0), Nothing)
            UpdateTimer()
        End Sub

        Private Sub UpdateTimer()
            If IsLoaded AndAlso Not IsStop AndAlso _Frames.Length > 1 Then
                _Timer.Start()
            Else
                _Timer.Stop()
            End If
        End Sub

        Private Sub ShowNextFrame(sender As Object, e As EventArgs)
            _FrameIndex = (_FrameIndex + 1) Mod _Frames.Length
            Source = _Frames(_FrameIndex)
        End Sub
    End Class

End Namespace
