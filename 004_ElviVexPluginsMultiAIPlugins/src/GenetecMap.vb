' Holds one map's identity, name, size, icon, placed items and picture. The picture is stored only
' as bytes: setting MapImage encodes it to JPEG into MapData, and reading MapImage decodes MapData
' into a new Bitmap on every call, so both properties reflect the same stored bytes.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Public Class GenetecMap
    ''' <summary>
    ''' Each new instance gets a fresh random GUID unless the caller overwrites it.
    ''' </summary>
    Public Property MapID As Guid = Guid.NewGuid
    Public Property MapName As String = String.Empty
    Public Property ServerID As String
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Icon As System.Windows.Media.ImageSource

    Private _MapImage As Image
    Public Property MapImage As Image
        Get
            If _MapData Is Nothing Then
                Return Nothing
            Else
                Dim ms = New MemoryStream(_MapData)
                _MapImage = New Bitmap(ms)
                Return _MapImage
            End If
        End Get
        Set(value As Image)
            If value IsNot Nothing Then
                Dim mem As New MemoryStream
                ' JPEG encoding is lossy, so reading MapImage back yields a recompressed copy, not
                ' the assigned object.
                value.Save(mem, ImageFormat.Jpeg)
                _MapData = mem.ToArray
                _MapImage = value
            Else
                _MapData = Nothing
                _MapImage = Nothing
            End If
        End Set
    End Property

    Private _MapData() As Byte
    Public Property MapData As Byte()
        Get
            Return CType(_MapData, Byte())
        End Get
        Set(value As Byte())
            _MapData = value
        End Set
    End Property

    Private _FaciltyMapItems As List(Of GenetecFaciltyMap)
    Public Property FacilityMapItems As List(Of GenetecFaciltyMap)
        Get
            Return _FaciltyMapItems
        End Get
        Set(value As List(Of GenetecFaciltyMap))
            _FaciltyMapItems = value
        End Set
    End Property
End Class
