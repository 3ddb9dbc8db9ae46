' Stand-in for the ASM300 host's recorder player (ASM300MediaControl): a child window where the real player
' renders a recorder's video. This one decodes nothing: it keeps the play state and the playback position,
' advances the position while playing, reports both through the delegates, and writes blank snapshots.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Interop

Namespace ASM300MediaControl

    Public Enum DeviceType
        NWDR
        HD600_700
        NX_SERIES
    End Enum

    Public Enum StatusCodeEnum
        Play = 1
        Pause = 2
    End Enum

    Public Delegate Sub PlaybackStatus(channel As Integer, status As Integer)
    Public Delegate Sub FrameRender(timeZone As Integer, frame As String)
    Public Delegate Sub ErrorStatus(status As Integer, errorStr As String)

    Public Class ASM300MediaPlayer
        Inherits HwndHost

        Private Const TimeFormat = "yyyy/MM/dd HH:mm:ss"
        Private Const FrameFormat = "yyyy/MM/dd HH:mm:ss:fff"
        Private Const TickMilliseconds = 100
        Private Const ConnectTimeoutMilliseconds = 2000

        Private ReadOnly _DeviceType As DeviceType
        Private ReadOnly _IPAddress As String
        Private ReadOnly _Port As Integer
        Private ReadOnly _Channel As Integer
        Private _PlayStatus As PlaybackStatus
        Private _DeviceStatus As PlaybackStatus
        Private _FrameRender As FrameRender
        Private _ErrorStatus As ErrorStatus
        Private _Status As StatusCodeEnum = StatusCodeEnum.Pause
        ''' <summary>Playback speed as a multiple of real time; negative while rewinding.</summary>
        Private _Speed As Integer = 1
        Private _Position As Date
        Private _Width As Integer
        Private _Height As Integer
        Private _Timer As Timer

        ''' <param name="startTime">"yyyy/MM/dd HH:mm:ss", in recorder time.</param>
        ''' <param name="option1">Passed as False by both callers; the stand-in only keeps the form.</param>
        Public Sub New(deviceType As DeviceType, ipAddress As String, port As Integer, userName As String, password As String, channel As Integer, startTime As String, option1 As Boolean)
            _DeviceType = deviceType
            _IPAddress = ipAddress
            _Port = port
            _Channel = channel
            _Position = Date.ParseExact(startTime, TimeFormat, CultureInfo.InvariantCulture)
            _Timer = New Timer(AddressOf Tick, Nothing, TickMilliseconds, TickMilliseconds)
        End Sub

        ''' <param name="option2">Passed as True by the expanded player; the stand-in only keeps the form.</param>
        Public Sub New(deviceType As DeviceType, ipAddress As String, port As Integer, userName As String, password As String, channel As Integer, startTime As String, option1 As Boolean, option2 As Boolean)
            Me.New(deviceType, ipAddress, port, userName, password, channel, startTime, option1)
        End Sub

        Public Sub SetDelegate(playStatus As PlaybackStatus, deviceStatus As PlaybackStatus, frameRender As FrameRender, errorStatus As ErrorStatus)
            _PlayStatus = playStatus
            _DeviceStatus = deviceStatus
            _FrameRender = frameRender
            _ErrorStatus = errorStatus
        End Sub

        ''' <summary>True when the recorder accepts a connection on its port.</summary>
        Public Shared Function TestDevice(deviceType As DeviceType, ipAddress As String, port As Integer, userName As String, password As String) As Boolean
            Try
                Using client As New TcpClient()
                    Return client.ConnectAsync(ipAddress, port).Wait(ConnectTimeoutMilliseconds) AndAlso client.Connected
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function IsNVRConnected() As Boolean
            Return TestDevice(_DeviceType, _IPAddress, _Port, Nothing, Nothing)
        End Function

        ''' <summary>Toggles between play (at normal speed) and pause.</summary>
        Public Sub Play()
            _Speed = 1
            SetStatus(If(_Status = StatusCodeEnum.Play, StatusCodeEnum.Pause, StatusCodeEnum.Play))
        End Sub

        Public Sub FastForward(speedStep As Integer)
            _Speed = Math.Max(1, speedStep)
            SetStatus(StatusCodeEnum.Play)
        End Sub

        Public Sub Rewind(speedStep As Integer)
            _Speed = -Math.Max(1, speedStep)
            SetStatus(StatusCodeEnum.Play)
        End Sub

        Public Sub PreviousFrame()
            StepFrame(-TickMilliseconds)
        End Sub

        Public Sub NextFrame()
            StepFrame(TickMilliseconds)
        End Sub

        ''' <param name="time">"yyyy/MM/dd HH:mm:ss", in recorder time.</param>
        Public Sub Seek(time As String)
            SyncLock Me
                _Position = Date.ParseExact(time, TimeFormat, CultureInfo.InvariantCulture)
            End SyncLock
            RenderFrame()
        End Sub

        Public Sub SetDisplaySize(width As Integer, height As Integer)
            _Width = width
            _Height = height
            If Handle <> IntPtr.Zero Then MoveWindow(Handle, 0, 0, width, height, True)
        End Sub

        Public Function GetImageWidth() As Integer
            Return _Width
        End Function

        Public Function GetImageHeight() As Integer
            Return _Height
        End Function

        ''' <summary>Writes the current frame (blank, as nothing is decoded) as a JPEG of the display size.</summary>
        Public Sub SnapShot(original As Boolean, path As String)
            Using bitmap As New System.Drawing.Bitmap(Math.Max(1, _Width), Math.Max(1, _Height))
                bitmap.Save(path, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        End Sub

        Private Sub SetStatus(status As StatusCodeEnum)
            _Status = status
            _PlayStatus?.Invoke(_Channel, status)
        End Sub

        Private Sub StepFrame(milliseconds As Integer)
            If _Status <> StatusCodeEnum.Pause Then SetStatus(StatusCodeEnum.Pause)
            SyncLock Me
                _Position = _Position.AddMilliseconds(milliseconds)
            End SyncLock
            RenderFrame()
        End Sub

        Private Sub Tick(state As Object)
            If _Status <> StatusCodeEnum.Play Then Return
            SyncLock Me
                _Position = _Position.AddMilliseconds(TickMilliseconds * _Speed)
            End SyncLock
            RenderFrame()
        End Sub

        Private Sub RenderFrame()
            Dim frame As String
            SyncLock Me
                frame = _Position.ToString(FrameFormat, CultureInfo.InvariantCulture)
            End SyncLock
            _FrameRender?.Invoke(0, frame)
        End Sub

        Protected Overrides Function BuildWindowCore(hwndParent As HandleRef) As HandleRef
            Dim hwnd = CreateWindowEx(0, "static", String.Empty, WS_CHILD Or WS_VISIBLE, 0, 0, Math.Max(1, _Width), Math.Max(1, _Height), hwndParent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
            Return New HandleRef(Me, hwnd)
        End Function

        Protected Overrides Sub DestroyWindowCore(hwnd As HandleRef)
            DestroyWindow(hwnd.Handle)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso _Timer IsNot Nothing Then
                _Timer.Dispose()
                _Timer = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private Const WS_CHILD As Integer = &H40000000
        Private Const WS_VISIBLE As Integer = &H10000000

        <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function CreateWindowEx(exStyle As Integer, className As String, windowName As String, style As Integer, x As Integer, y As Integer, width As Integer, height As Integer, parent As IntPtr, menu As IntPtr, instance As IntPtr, param As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Private Shared Function DestroyWindow(hwnd As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll")>
        Private Shared Function MoveWindow(hwnd As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, repaint As Boolean) As Boolean
        End Function

    End Class

End Namespace
