' Plain data records for AI servers, maps and recorders, with disposal support on the server and
' map classes. AIMapInfo keeps its map image as encoded bytes in MapData and decodes a new Bitmap
' from those bytes on every read of MapImage. Its Dispose also disposes and clears the facility
' items it holds. AIServerInfo's Dispose only marks itself disposed.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq

<Serializable>
Public Class AIServerInfo
    Implements IDisposable
    ''' <summary>
    ''' Guards against repeated Dispose calls; no resources are released.
    ''' </summary>
    Private _Disposed As Boolean
    ' server type
    Public Property SystemType As String
    ' server id
    Public Property ServerID As String
    ' server
    Public Property ServerName As String
    ' server address
    Public Property IPAddress As String
    ' communication mode
    Public Property CommunicationMode As String
    ' http port
    Public Property HTTPPortClient As String
    ' https port
    Public Property HTTPSPortClient As String
    ' User name
    Public Property Username As String
    '  password
    Public Property Password As String
    ' notification port
    Public Property NotificationPort As String
    ' RegVersion
    Public Property RegVersion As String
    ' GetVersion
    Public Property GetVersion As String
    ' status
    Public Property Status As String

    ''' <summary>
    ''' The disposing argument is unused; after the first call the method returns immediately.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If _Disposed Then
            Return
        End If
        _Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Public Class AIMapInfo
    Implements IDisposable

    ''' <summary>
    ''' Holds the image most recently assigned or decoded; the getter replaces it with a new Bitmap
    ''' on every read.
    ''' </summary>
    Private _MapImage As Image
    Public Property MapID As String
    Public Property MapName As String
    Public Property ServerID As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property MapImage As Image
        Get
            Try
                ' If MapData is Nothing, or the bytes cannot be decoded, the getter returns
                ' Nothing instead of throwing.
                If MapData Is Nothing Then
                    Return Nothing
                End If
                ' The stream stays open because a GDI+ Bitmap built from a stream needs that
                ' stream for as long as the image exists.
                Dim mapStream As New MemoryStream(MapData)
                _MapImage = New Bitmap(mapStream)
                Return _MapImage
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
        Set(value As Image)
            If value IsNot Nothing Then
                Dim mapStream As New MemoryStream()
                ' The setter re-encodes any image as JPEG, so later reads return a decoded JPEG
                ' copy, not the assigned object.
                value.Save(mapStream, Drawing.Imaging.ImageFormat.Jpeg)
                MapData = mapStream.ToArray()
                _MapImage = value
            Else
                ' Assigning Nothing clears both the bytes and the cached image; Dispose relies on
                ' this.
                MapData = Nothing
                _MapImage = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Encoded image bytes that the MapImage getter decodes.
    ''' </summary>
    Public Property MapData() As Byte()
    Public Property FacilityMapItems As ArrayList
    Private _DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me.MapID = Nothing
                Me.MapName = Nothing
                Me.MapImage = Nothing
                If Me.FacilityMapItems IsNot Nothing Then
                    ' Each element is cast to FacilityMapItemInfo, so an element of any other type
                    ' raises InvalidCastException.
                    For Each item As FacilityMapItemInfo In Me.FacilityMapItems
                        item.Dispose()
                    Next
                    Me.FacilityMapItems.Clear()
                    Me.FacilityMapItems = Nothing
                End If
            End If
        End If
        ' The flag is set outside the check, so later calls skip all cleanup.
        _DisposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub New()
        ' MapID starts as "0" and MapName as an empty string, so neither is Nothing on a new
        ' instance.
        MapID = "0"
        MapName = String.Empty
    End Sub

End Class

<Serializable>
Public Class RecoderInfo
    Public Property CameraTitle As String
    Public Property IPAddress As String
    Public Property Port As String
    Public Property UserName As String
    Public Property Password As String
    Public Property ChanelID As String
    Public Property CameraID As String
    Public Property PlayDate As Date
    Public Property DeviceType As DeviceType = DeviceType.NX_SERIES
    ''' <summary>
    ''' Not initialized, so it stays Nothing until assigned.
    ''' </summary>
    Public Property Capability As List(Of String)
End Class
