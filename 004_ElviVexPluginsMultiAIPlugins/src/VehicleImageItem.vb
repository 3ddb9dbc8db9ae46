''' <summary>
''' Holds the text data for one vehicle image: its identifiers, its position and size as strings,
''' and a base64 thumbnail response. Every property simply stores and returns its backing field with
''' no conversion or check. Dispose(Boolean) clears all seven values once, and Dispose() is the
''' public entry that runs it.
''' </summary>
Public Class VehicleImageItem
    Implements IDisposable

    Private _ImageId As String
    Public Property ImageId As String
        Get
            Return _ImageId
        End Get
        Set(ByVal value As String)
            _ImageId = value
        End Set
    End Property

    Private _ThumbnailKey As String
    Public Property ThumbnailKey As String
        Get
            Return _ThumbnailKey
        End Get
        Set(ByVal value As String)
            _ThumbnailKey = value
        End Set
    End Property

    ''' <summary>
    ''' The position and size are kept as text and are never parsed or range-checked here, so any
    ''' numeric conversion falls to the code that reads them.
    ''' </summary>
    Private _VehicleCoordinateX As String
    Public Property VehicleCoordinateX As String
        Get
            Return _VehicleCoordinateX
        End Get
        Set(ByVal value As String)
            _VehicleCoordinateX = value
        End Set
    End Property

    Private _VehicleCoordinateY As String
    Public Property VehicleCoordinateY As String
        Get
            Return _VehicleCoordinateY
        End Get
        Set(ByVal value As String)
            _VehicleCoordinateY = value
        End Set
    End Property

    Private _VehicleWidth As String
    Public Property VehicleWidth As String
        Get
            Return _VehicleWidth
        End Get
        Set(ByVal value As String)
            _VehicleWidth = value
        End Set
    End Property

    Private _VehicleHeight As String
    Public Property VehicleHeight As String
        Get
            Return _VehicleHeight
        End Get
        Set(ByVal value As String)
            _VehicleHeight = value
        End Set
    End Property

    ''' <summary>
    ''' The base64 payload is stored exactly as given, with no decoding or length check.
    ''' </summary>
    Private _Base64ThumbnailResponse As String
    Public Property Base64ThumbnailResponse As String
        Get
            Return _Base64ThumbnailResponse
        End Get
        Set(ByVal value As String)
            _Base64ThumbnailResponse = value
        End Set
    End Property

#Region "IDisposable Support"
    ''' <summary>
    ''' Becomes True after the first disposal pass, so later calls to Dispose skip clearing.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes a second Dispose call do nothing. The properties are only set to Nothing
        ' when disposing is True.
        If Not Me._DisposedValue Then
            If disposing Then
                Me.VehicleCoordinateX = Nothing
                Me.VehicleCoordinateY = Nothing
                Me.VehicleWidth = Nothing
                Me.VehicleHeight = Nothing
                Me.ImageId = Nothing
                Me.ThumbnailKey = Nothing
                Me.Base64ThumbnailResponse = Nothing
            End If
            ' The flag is set even when disposing is False, so a later call with True would clear
            ' nothing.
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
