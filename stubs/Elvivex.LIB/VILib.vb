' Stand-in for the VI client SDK's data library Elvivex.LIB (server events, LPR and access-control data).
' The VI client and its libraries can't be had here. Written from the plug-in's call sites only
' (VI_MultiAIPlugins, AccessControlEvent(ViewModel), LPREventViewModel, LPRThumbnail,
' LPREventSearchViewModel, VCAEventSearchViewModel): the members they call, holding what the host
' (or a test) puts in them.
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Elvivex.LIB

    Public Class VI
        Private Shared _LastID As Integer

        ''' <summary>A new ID on every call (menu items of the plug-in are numbered with it).</summary>
        Public Shared Function GetUniqueIntID() As Integer
            Return Interlocked.Increment(_LastID)
        End Function
    End Class

    ''' <summary>
    ''' One event the VI server sends to the clients. What the data fields mean depends on the type.
    ''' </summary>
    Public Class ServerEventItem
        Public Enum EventType
            AlarmReceived
            LPREvent
            ClientSideAlarmEvent
            HWOutput
            ACSReaderEvents
            AccessControllerAlarm
            AccessControllerEvent
        End Enum

        Private ReadOnly _Type As EventType

        Public Sub New(type As EventType)
            _Type = type
        End Sub

        Public Function GetEvent() As EventType
            Return _Type
        End Function

        Public Property EventID As Integer
        Public Property ServerUniqueID As Long
        Public Property iData1 As Integer
        Public Property iData2 As Integer
        Public Property iData3 As Integer
        Public Property strData1 As String
        Public Property strData2 As String
        Public Property strData3 As String
    End Class

    ''' <summary>A server event as handed to a client plug-in, with the time it was created.</summary>
    Public Class ServerEventItemExtended
        Public Sub New(serverItem As ServerEventItem, timeCreated As DateTime)
            Me.ServerItem = serverItem
            Me.TimeCreated = timeCreated
        End Sub

        Public Property ServerItem As ServerEventItem
        Public Property TimeCreated As DateTime
    End Class

    ''' <summary>
    ''' The access-control part of an HWOutput/ACSReaderEvents server event, read from its three text
    ''' fields: strData1 "event id|event name", strData2 "user id|door name", strData3 the message.
    ''' </summary>
    Public Class AccessControlEventData
        Public Sub New(strData1 As String, strData2 As String, strData3 As String)
            Dim eventPart = If(strData1, String.Empty).Split("|"c)
            Dim userPart = If(strData2, String.Empty).Split("|"c)
            EventId = eventPart(0)
            EventName = If(eventPart.Length > 1, eventPart(1), String.Empty)
            UserId = userPart(0)
            DoorName = If(userPart.Length > 1, userPart(1), String.Empty)
            EventMessage = strData3
        End Sub

        Public Property EventId As String
        Public Property EventName As String
        Public Property UserId As String
        Public Property DoorName As String
        Public Property EventMessage As String
    End Class

    ''' <summary>A licence plate read, with what the plate store knows of the plate.</summary>
    Public Class LPREvent
        Public Sub New(eventId As Integer, timeCreated As DateTime)
            Id = eventId
            EventTime = timeCreated
        End Sub

        Public Property Id As Integer
        Public Property EventTime As DateTime
        Public Property ServerId As Integer
        Public Property CameraId As Integer
        Public Property CameraName As String
        Public Property PlateId As Integer
        Public Property Plate As String
        Public Property PlateTypeCode As Integer
        Public Property PlateTypeDescription As String
        Public Property PlateColor As String
        Public Property PlateCountryState As String
        Public Property IsKnownPlate As Boolean
        Public Property VehicleYear As String
        Public Property VehicleMake As String
        Public Property VehicleModel As String
        Public Property VehicleColor As String
        Public Property OwnerFirstName As String
        Public Property OwnerLastName As String
        Public Property OwnerImage As Byte()
        Public Property ThreatLevel As String
        Public Property ConfidenceLevel As Integer
        Public Property EventThumbnail As Byte()
        Public Property EventFrame As Byte()
        Public Property EventFramePath As String

        ''' <summary>Takes every field the detail has (not Nothing) from the detail of the same event.</summary>
        Public Sub MergeData(other As LPREvent)
            For Each p In GetType(LPREvent).GetProperties()
                Dim value = p.GetValue(other)
                If value IsNot Nothing AndAlso p.CanWrite Then p.SetValue(Me, value)
            Next
        End Sub
    End Class

    Public Class LPRPlateGroup
        Public Property Id As Integer
        Public Property PlateGroupName As String
    End Class

    ''' <summary>A plate of the VI plate store, with its vehicle, owner and groups.</summary>
    Public Class LPRPlate
        Public Property Id As Integer
        Public Property LicensePlate As String
        Public Property LicensePlateState As String
        Public Property VehicleYear As String
        Public Property VehicleMake As String
        Public Property VehicleModel As String
        Public Property VehicleColor As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property OwnerImage As Byte()
        Public Property ThreatLevel As String
        Public Property PlateGroups As New List(Of LPRPlateGroup)
    End Class

    Public Class LPR_Functions
        ''' <summary>The plate text with its \uXXXX escapes turned into the characters they stand for.</summary>
        Public Shared Function GetLicensePlateFromUnicodeInText(text As String) As String
            Return Regex.Replace(text, "\\u([0-9A-Fa-f]{4})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
        End Function
    End Class

    ''' <summary>A camera of the VI library, as far as the plug-in reads it.</summary>
    Public Class LibCamera
        Public Property Id As Integer
        Public Property CameraName As String
        Public Property CameraInfo As New LibCameraInfo
        Public Property IPCType As New IPCType
    End Class

    Public Class LibCameraInfo
        Public Property VCASettings As New List(Of VCASetting)
    End Class

    Public Class VCASetting
        Public Property VCAName As String
        Public Property VCAType As Integer
    End Class

    Public Class IPCType
        Public Property Model As String
    End Class

    Namespace VITypes
        Public Enum VideoFilesLogType
            AccessControllerAlarm
            AccessControllerEvent
        End Enum
    End Namespace

End Namespace
