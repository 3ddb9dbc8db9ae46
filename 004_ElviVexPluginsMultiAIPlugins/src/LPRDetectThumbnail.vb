''' <summary>
''' Holds the image identifiers and the vehicle's bounding box for an LPR detection thumbnail. The
''' X, Y, width and height are kept as strings exactly as supplied, so any numeric use needs the
''' caller to parse them. None of the properties raise change notifications. In Dispose, a flag
''' makes only the first call do work, and the fields are cleared only when disposing is True.
''' GC.SuppressFinalize then tells the runtime not to finalize the instance.
''' </summary>
Public Class LPRDetectThumbnail
    Implements IDisposable

    Public Property ImageId As String

    Public Property ThumbnailKey As String

    Private _VehicleCoordinateX As String
    Public Property VehicleCoordinateX() As String
        Set(ByVal value As String)
            _VehicleCoordinateX = value
        End Set
        Get
            Return _VehicleCoordinateX
        End Get
    End Property
    Private _VehicleCoordinateY As String
    Public Property VehicleCoordinateY() As String
        Set(ByVal value As String)
            _VehicleCoordinateY = value
        End Set
        Get
            Return _VehicleCoordinateY
        End Get
    End Property
    Private _VehicleWidth As String
    Public Property VehicleWidth() As String
        Set(ByVal value As String)
            _VehicleWidth = value
        End Set
        Get
            Return _VehicleWidth
        End Get
    End Property
    Private _VehicleHeight As String
    Public Property VehicleHeight() As String
        Set(ByVal value As String)
            _VehicleHeight = value
        End Set
        Get
            Return _VehicleHeight
        End Get
    End Property

    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                Me.VehicleCoordinateX = Nothing
                Me.VehicleCoordinateY = Nothing
                Me.VehicleWidth = Nothing
                Me.VehicleHeight = Nothing

                Me.ImageId = Nothing
                Me.ThumbnailKey = Nothing
            End If

            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
