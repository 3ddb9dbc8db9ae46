' Holds one licence-plate recognition event as a thumbnail model built on BaseThumbnail.
' ConvertObjectToModel copies the plate, vehicle, owner, camera and image fields from an LPREvent.
' It then tags the model's source type, stores the caller's base64 thumbnail and lets the base
' class build its bitmap image. PlateNumber, SourceType and ThumbnailBase64 are not declared here,
' so they come from the base class.
Imports Elvivex.LIB

Public Class LPRThumbnail
    Inherits BaseThumbnail
    Implements IThumbnail

    Public Property EventId As Integer
    Public Property EventTime As DateTime
    Public Property ServerId As Integer
    Public Property CameraId As Integer
    ''' <summary>
    ''' Text properties start as "" so an unconverted model has no Nothing strings;
    ''' ConvertObjectToModel overwrites them with whatever the event holds.
    ''' </summary>
    Public Property CameraName As String = ""
    Public Property PlateId As Integer
    Public Property PlateTypeCode As Integer
    Public Property PlateTypeDescription As String = ""
    Public Property PlateColor As String = ""
    Public Property PlateCountryState As String = ""
    Public Property IsKnownPlate As Boolean
    Public Property VehicleYear As String = ""
    Public Property VehicleMake As String = ""
    Public Property VehicleModel As String = ""
    Public Property VehicleColor As String = ""
    Public Property OwnerFirstName As String = ""
    Public Property OwnerLastName As String = ""
    Public Property OwnerImage As Byte()
    Public Property ThreatLevel As String = ""
    Public Property ConfidenceLevel As Integer
    Public Property EventThumbnail As Byte()
    Public Property EventFrame As Byte()
    Public Property EventFramePath As String = ""

    ''' <summary>
    ''' The TypeOf check is false for Nothing and for any other type, so such input returns without
    ''' touching any property or building an image.
    ''' </summary>
    Public Sub ConvertObjectToModel(obj As Object, base64Thumbnail As String) Implements IThumbnail.ConvertObjectToModel
        If (TypeOf obj Is LPREvent) Then
            Dim objThumbnail = TryCast(obj, LPREvent)
            Me.EventId = objThumbnail.Id
            Me.EventTime = objThumbnail.EventTime
            Me.ServerId = objThumbnail.ServerId
            Me.CameraId = objThumbnail.CameraId
            Me.CameraName = objThumbnail.CameraName
            Me.PlateId = objThumbnail.PlateId
            ' The event's Plate property maps to PlateNumber, which the HTML report prints.
            Me.PlateNumber = objThumbnail.Plate
            Me.PlateTypeCode = objThumbnail.PlateTypeCode
            Me.PlateTypeDescription = objThumbnail.PlateTypeDescription
            Me.PlateColor = objThumbnail.PlateColor
            Me.IsKnownPlate = objThumbnail.IsKnownPlate
            Me.VehicleYear = objThumbnail.VehicleYear
            Me.VehicleMake = objThumbnail.VehicleMake
            Me.VehicleModel = objThumbnail.VehicleModel
            Me.VehicleColor = objThumbnail.VehicleColor
            Me.OwnerFirstName = objThumbnail.OwnerFirstName
            Me.OwnerLastName = objThumbnail.OwnerLastName
            Me.OwnerImage = objThumbnail.OwnerImage
            Me.ThreatLevel = objThumbnail.ThreatLevel
            Me.ConfidenceLevel = objThumbnail.ConfidenceLevel
            Me.EventThumbnail = objThumbnail.EventThumbnail
            Me.EventFrame = objThumbnail.EventFrame
            Me.EventFramePath = objThumbnail.EventFramePath
            Me.PlateCountryState = objThumbnail.PlateCountryState
            ' The tag is the enum member's name lowercased, so SystemType.LPR yields "lpr".
            Me.SourceType = Constants.SystemType.LPR.ToString.ToLower
            ' The base64 string is assigned before the base conversion is called; keep that order
            ' if these steps are rearranged.
            Me.ThumbnailBase64 = base64Thumbnail
            MyBase.ConvertBitmapImage()
        End If
    End Sub

    ''' <summary>
    ''' Adds no cleanup of its own and defers entirely to the base class.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
