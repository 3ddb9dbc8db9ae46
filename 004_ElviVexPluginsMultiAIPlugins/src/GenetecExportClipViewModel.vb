' Holds the settings for exporting one camera's video clip as a bindable view model, then turns
' them into a download task. The constructor looks up the camera through GenetecService and the
' shared SDK engine, takes the camera's time zone (or the local zone), and seeds a window from
' five seconds before to ten seconds after the fired time, with a timestamp-based file name in the
' shared default folder. Setting StartTime or EndTime recomputes Length, and choosing a
' destination rewrites ClipPath's extension, which in turn updates DefaultClipPath and
' DefaultFileName. CreateDownloadTask converts the window back to UTC and packages every option,
' so _SdkEngine must be assigned before any instance is constructed.
Imports System.ComponentModel
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Media
Imports System.IO

Public Class GenetecExportClipViewModel
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared by all instances; the constructor passes it to GenetecService and calls GetEntity on
    ''' it, so it must be set before New runs.
    ''' </summary>
    Public Shared _SdkEngine As Genetec.Sdk.IEngine

    Private _ClipPath As String = String.Empty
    Private _DefaultFileName As String = String.Empty
    Private _IncludeAudio As Boolean = True
    Private _ShowTimestamp As Boolean = False
    Private _DeleteIntermediaryG64x As Boolean = False
    Private _CameraIP As String
    Private _CameraID As Guid
    Private _StartTime As DateTime
    Private _EndTime As DateTime
    Private _Length As String
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _ExportDestination As ExportDestinationTypes
    ''' <summary>
    ''' StartTime and EndTime are wall-clock times in this zone, and CreateDownloadTask uses the
    ''' same zone to convert them back to UTC.
    ''' </summary>
    Private _TimeZone As TimeZoneInfo
    Private _IsVisbleRestore As Boolean = False
    Private _IsVisbleMaximize As Boolean = True


    Public Property CameraIP() As String
        Get
            Return _CameraIP
        End Get
        Set(ByVal value As String)
            _CameraIP = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CameraIP"))
        End Set
    End Property

    Public Property CameraID() As Guid
        Get
            Return _CameraID
        End Get
        Set(ByVal value As Guid)
            _CameraID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CameraID"))
        End Set
    End Property


    Public Property StartTime() As DateTime
        Get
            Return _StartTime
        End Get
        Set(ByVal value As DateTime)
            _StartTime = value
            ' Length is recomputed from the backing fields, so its change notification is raised
            ' before the one for StartTime.
            Length = TimeChanged()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartTime"))
        End Set
    End Property

    Public Property EndTime() As DateTime
        Get
            Return _EndTime
        End Get
        Set(ByVal value As DateTime)
            _EndTime = value
            Length = TimeChanged()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndTime"))
        End Set
    End Property

    Public Property Length() As String
        Get
            Return _Length
        End Get
        Set(ByVal value As String)
            _Length = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Length"))
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the range is not usable, that is when EndTime equals or precedes
    ''' StartTime; for example both at 12:00:05 gives True. IIf returns Object, which is converted
    ''' to Boolean here.
    ''' </summary>
    Public Function DiffTime() As Boolean
        Return IIf(EndTime.CompareTo(StartTime) > 0, False, True)
    End Function

    Private Function TimeChanged() As String
        ' The custom format shows only the hours part and no sign, so 15 seconds gives "00:00:15",
        ' a day or more loses its days, and a negative span shows without a minus; DiffTime is
        ' what detects a reversed range.
        Return (_EndTime - _StartTime).ToString("hh\:mm\:ss")
    End Function


    Public ReadOnly Property ExportDestinations() As IDictionary(Of ExportDestinationTypes, String)
        Get
            ' Built anew on every read; keys are the two destinations and values are their display
            ' labels.
            Return New Dictionary(Of ExportDestinationTypes, String) From {
                {ExportDestinationTypes.G64X, "G64 (Genetec Original Format)"},
                {ExportDestinationTypes.MP4, "MP4 (MPEG-4 Video File)"}
            }
        End Get
    End Property

    Public Property ExportDestination() As ExportDestinationTypes
        Get
            Return _ExportDestination
        End Get
        Set(ByVal value As ExportDestinationTypes)
            ' Going through the ClipPath setter keeps DefaultClipPath and DefaultFileName in step
            ' with the renamed path.
            _ExportDestination = value
            ' Try to change the file extension instead or returning clip path
            ClipPath = GetCorrectFileExtension(ClipPath, _ExportDestination)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportDestination"))
        End Set
    End Property

    Public Property ClipPath() As String
        Get
            Return _ClipPath
        End Get
        Set(ByVal value As String)
            _ClipPath = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ClipPath"))
            ' For "C:\Clips\a.mp4" this sets DefaultClipPath to "C:\Clips" and DefaultFileName to
            ' "a.mp4"; neither raises a change notification. Because the folder is shared, later
            ' instances start in this folder too.
            DefaultClipPath = Path.GetDirectoryName(value)
            DefaultFileName = Path.GetFileName(value)

        End Set
    End Property

    ''' <summary>
    ''' Shared across instances and starting at the current user's desktop, so the last chosen
    ''' folder carries over to the next export.
    ''' </summary>
    Private Shared _DefaultClipPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

    Public Property DefaultClipPath() As String
        Get
            Return _DefaultClipPath
        End Get
        Set(ByVal value As String)
            _DefaultClipPath = value
        End Set
    End Property

    Public Property DefaultFileName() As String
        Get
            Return _DefaultFileName
        End Get
        Set(ByVal value As String)
            _DefaultFileName = value
        End Set
    End Property

    Public Property DeleteIntermediaryG64x() As Boolean
        Get
            Return _DeleteIntermediaryG64x
        End Get
        Set(ByVal value As Boolean)
            _DeleteIntermediaryG64x = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DeleteIntermediaryG64x"))
        End Set
    End Property


    Public Property IncludeAudio() As Boolean
        Get
            Return _IncludeAudio
        End Get
        Set(ByVal value As Boolean)
            _IncludeAudio = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeAudio"))
        End Set
    End Property

    Public Property ShowTimestamp() As Boolean
        Get
            Return _ShowTimestamp
        End Get
        Set(ByVal value As Boolean)
            _ShowTimestamp = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowTimestamp"))
        End Set
    End Property

    ''' <summary>
    ''' Changing the zone neither converts the stored times nor raises a notification.
    ''' </summary>
    Public Property TimeZone() As TimeZoneInfo
        Get
            Return _TimeZone
        End Get
        Set(ByVal value As TimeZoneInfo)
            _TimeZone = value
        End Set
    End Property

    Public Property IsVisbleRestore() As Boolean
        Get
            Return _IsVisbleRestore
        End Get
        Set(ByVal value As Boolean)
            _IsVisbleRestore = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsVisbleRestore"))
        End Set
    End Property

    ''' <summary>
    ''' Starts True while IsVisbleRestore starts False, so the two flags begin in opposite states.
    ''' </summary>
    Public Property IsVisbleMaximize() As Boolean
        Get
            Return _IsVisbleMaximize
        End Get
        Set(ByVal value As Boolean)
            _IsVisbleMaximize = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsVisbleMaximize"))
        End Set
    End Property

    Public Sub New(cameraID As Guid, firedTime As DateTime)

        Dim _service As New GenetecService(_SdkEngine)
        ' Get camera object by cameraID
        Dim m_cam As GenetecCamera = _service.GetCamera(cameraID)
        ' If the entity is not found, the local zone set on the next line stays in effect.
        Dim m_Genatecamera As Camera = _SdkEngine.GetEntity(cameraID)
        _TimeZone = TimeZoneInfo.Local
        If Not (m_Genatecamera Is Nothing) Then
            _TimeZone = m_Genatecamera.TimeZone
        End If


        ' Set default file name according to current options
        _DefaultFileName = GetDefaultFileName(ExportDestination, firedTime)

        ' Set default clip path according to default file name and default clip path
        _ClipPath = Path.Combine(DefaultClipPath, _DefaultFileName)

        Me._CameraID = cameraID
        ' The IP comes from the GenetecService lookup, not from the SDK entity.
        Me._CameraIP = m_cam.CameraIP

        ' Backing fields are set directly, so no notifications fire during construction. A fired
        ' time of 12:00:00 gives 11:59:55 to 12:00:10 in the camera's zone and a Length of
        ' "00:00:15".
        Me._StartTime = TimeZoneInfo.ConvertTime(firedTime.Add(New TimeSpan(0, 0, 0, -5, 0)), _TimeZone)
        Me._EndTime = TimeZoneInfo.ConvertTime(firedTime.Add(New TimeSpan(0, 0, 0, 10, 0)), _TimeZone)
        Me._Length = TimeChanged()
    End Sub

    ''' <summary>
    ''' The download of this clip to ClipPath: its camera from StartTime to EndTime (times of the
    ''' camera's zone), converted to MP4 unless G64X is chosen.
    ''' </summary>
    Public Function CreateDownloadTask() As GenetecDownloadTask
        ' The stored times are in the camera's zone, so they are converted back to UTC to build
        ' the SDK range.
        Dim range As New Genetec.Sdk.DateTimeRange(TimeZoneInfo.ConvertTimeToUtc(_StartTime, _TimeZone), TimeZoneInfo.ConvertTimeToUtc(_EndTime, _TimeZone))
        ' G64X maps to the G64X converter and every other destination to Mp4.
        Return New GenetecDownloadTask(_CameraID, If(_ExportDestination = ExportDestinationTypes.G64X, ConverterTypes.G64X, ConverterTypes.Mp4), range, _ClipPath, _DeleteIntermediaryG64x, _IncludeAudio, _ShowTimestamp)
    End Function

#Region "Tools"

    Private Function GetDefaultFileName(ByVal ExportDestination As ExportDestinationTypes, ByVal firedTime As DateTime) As String
        ' Use current time as default file name
        Dim defaultFileName = firedTime.ToString("yyyyMMdd_HH_mm_ss")

        ' Add file extension according to selected export destination
        Select Case ExportDestination
            Case ExportDestinationTypes.G64X
                defaultFileName += ".g64x"
                Exit Select
            Case ExportDestinationTypes.MP4
                defaultFileName += ".mp4"
                Exit Select
        End Select

        Return defaultFileName
    End Function

    Private Function GetCorrectFileExtension(ByVal FilePath As String, ByVal ExportDestination As ExportDestinationTypes) As String
        ' Return string.empty if the FilePath is null or empty 
        If Not [String].IsNullOrEmpty(FilePath) Then
            Dim fileName = Path.GetFileName(FilePath)
            Dim parentDirectory = Path.GetDirectoryName(FilePath)
            ' Cuts the name at its last dot, so "clip.v1.mp4" becomes "clip.v1" and then
            ' "clip.v1.g64x" for G64X; a name without a dot is kept whole. A destination outside
            ' the two cases keeps the old file name unchanged.
            Dim baseName = If(fileName.LastIndexOf(".") >= 0, fileName.Remove(fileName.LastIndexOf(".")), fileName)

            Select Case ExportDestination
                Case ExportDestinationTypes.G64X
                    ' Remove old extension and add g64x extension for G64 exports
                    fileName = New System.Text.StringBuilder(baseName).Append(".g64x").ToString()
                    Exit Select
                Case ExportDestinationTypes.MP4
                    ' Remove old extension and add mp4 extension for MP4 exports
                    fileName = New System.Text.StringBuilder(baseName).Append(".mp4").ToString()
                    Exit Select
            End Select

            Return Path.Combine(parentDirectory, fileName)
        End If

        ' A null or empty path yields an empty string, and the ExportDestination setter then
        ' stores that empty string as ClipPath.
        Return ""
    End Function
#End Region

End Class

''' <summary>
''' Holds a rectangle as width, height, left and top, with no behavior of its own.
''' </summary>
Public Class BallValue
    Public Property Width As Double
    Public Property Height As Double
    public Property Left As Double
    public Property Top As Double
End Class
