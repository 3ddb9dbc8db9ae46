' Holds the settings for exporting a clip around an alarm time: target file path, camera, start
' and end times, destination format and export options. The constructor builds a 15-second window
' from 5 seconds before to 10 seconds after the fired time, plus a timestamped default file name.
' Setting StartTime or EndTime recomputes Length, and setting ExportDestination rewrites the
' extension of ClipPath. Setting ClipPath splits it into a folder and a file name.
' VerifyDurationTime checks the chosen window and reports any problem in a message box.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class ASM300ExportClipViewModel
    Implements INotifyPropertyChanged

#Region " Properties "
    ''' <summary>
    ''' Shared by all instances. Every ClipPath assignment overwrites it, so the folder chosen last
    ''' becomes the starting folder for the next instance created.
    ''' </summary>
    Private Shared _DefaultClipPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
    Private _ClipPath As String = String.Empty
    Private _DefaultFileName As String = String.Empty
    Private _IncludeAudio As Boolean = True
    Private _ShowTimestamp As Boolean = False
    Private _DeleteIntermediaryG64x As Boolean = False

    Public Property ClipPath() As String
        Get
            Return Me._ClipPath
        End Get
        Set(ByVal value As String)
            ' The ClipPath event is raised before the folder and name are split off, so a handler
            ' that reads DefaultClipPath or DefaultFileName still sees the old values. Example:
            ' "C:\clips\cam1.mp4" gives the folder "C:\clips" and the name "cam1.mp4".
            Me._ClipPath = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ClipPath"))
            Me.DefaultClipPath = Path.GetDirectoryName(value)
            Me.DefaultFileName = Path.GetFileName(value)
        End Set
    End Property
    Private _CameraIP As String
    Public Property CameraIP() As String
        Get
            Return Me._CameraIP
        End Get
        Set(ByVal value As String)
            Me._CameraIP = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CameraIP"))
        End Set
    End Property
    Private _CameraID As Guid
    Public Property CameraID() As Guid
        Get
            Return Me._CameraID
        End Get
        Set(ByVal value As Guid)
            Me._CameraID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CameraID"))
        End Set
    End Property

    Private _StartTime As DateTime
    Public Property StartTime() As DateTime
        Get
            Return Me._StartTime
        End Get
        Set(ByVal value As DateTime)
            ' Length is recomputed before StartTime's own event fires, so both values agree when
            ' listeners are notified.
            Me._StartTime = value
            Me.Length = TimeChanged()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartTime"))
        End Set
    End Property

    Private _EndTime As DateTime
    Public Property EndTime() As DateTime
        Get
            Return Me._EndTime
        End Get
        Set(ByVal value As DateTime)
            Me._EndTime = value
            Me.Length = TimeChanged()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndTime"))
        End Set
    End Property
    ''' <summary>
    ''' The end must be strictly later than the start, so equal or earlier times fail. For MP4 the
    ''' span may be at most 60 minutes, and exactly 60 is still accepted: 10:00 to 11:00 passes,
    ''' while 10:00 to 11:00:01 fails. N3R has no upper limit. Each failure shows a message before
    ''' returning False.
    ''' </summary>
    Public Function VerifyDurationTime() As Boolean
        If Me.EndTime.CompareTo(Me.StartTime) > 0 Then
            If Me.ExportDestination = ExportDestinationTypes.MP4 Then
                If Me.EndTime.Subtract(Me.StartTime) > TimeSpan.FromMinutes(60) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ExportTimeInvalid, My.Resources.ExportVideoInvalidTimeSelectionTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                    Return False
                End If

            End If
            Return True
        Else
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ExportVideoInvalidTimeSelection, My.Resources.ExportVideoInvalidTimeSelectionTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            Return False
        End If
    End Function
    Private Function TimeChanged() As String

        ' Builds a custom TimeSpan format with the culture's time separator escaped by a
        ' backslash, so the separator is read as literal text. With ":" the format is
        ' "hh\:mm\:ss", and a 15-second span prints "00:00:15".
        Dim timeSeparator As String = CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        Dim format As String = String.Format("hh\{0}mm\{1}ss", timeSeparator, timeSeparator)
        Return (Me._EndTime - Me._StartTime).ToString(format)

    End Function
    ''' <summary>
    ''' A new dictionary is built on every read, mapping each destination to its localized label.
    ''' Changes made to the returned dictionary are not kept.
    ''' </summary>
    Public ReadOnly Property ExportDestinations() As IDictionary(Of ExportDestinationTypes, String)
        Get
            Dim types As New Dictionary(Of ExportDestinationTypes, String)
            types.Add(ExportDestinationTypes.MP4, My.Resources.ExportDestinationMP4)
            types.Add(ExportDestinationTypes.N3R, My.Resources.ExportDestinationN3R)
            Return types
        End Get
    End Property
    Private _DisplayName As String
    Public Property ExportDestination() As ExportDestinationTypes
        Get
            Return Me._ExportDestination
        End Get
        Set(ByVal value As ExportDestinationTypes)
            ' The new extension is applied through the ClipPath setter, so ClipPath, the shared
            ' folder and DefaultFileName all update, and ClipPath's event fires before
            ' ExportDestination's. Example: "C:\x\clip.n3r" switched to MP4 becomes
            ' "C:\x\clip.mp4".
            Me._ExportDestination = value
            Me.ClipPath = GetCorrectFileExtension(Me.ClipPath, Me._ExportDestination)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportDestination"))
        End Set
    End Property
    Private _DownloadStatus As String
    Public Property DownloadStatus() As String
        Get
            Return Me._DownloadStatus
        End Get
        Set(value As String)
            Me._DownloadStatus = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DownloadStatus"))
        End Set
    End Property
    ''' <summary>
    ''' Neither DefaultClipPath nor DefaultFileName raises PropertyChanged; both only follow
    ''' ClipPath.
    ''' </summary>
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
            Return Me._DefaultFileName
        End Get
        Set(ByVal value As String)
            Me._DefaultFileName = value
        End Set
    End Property

    Public Property DeleteIntermediaryG64x() As Boolean
        Get
            Return Me._DeleteIntermediaryG64x
        End Get
        Set(ByVal value As Boolean)
            Me._DeleteIntermediaryG64x = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DeleteIntermediaryG64x"))
        End Set
    End Property

    Public Property IncludeAudio() As Boolean
        Get
            Return Me._IncludeAudio
        End Get
        Set(ByVal value As Boolean)
            Me._IncludeAudio = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeAudio"))
        End Set
    End Property

    Public Property ShowTimestamp() As Boolean
        Get
            Return Me._ShowTimestamp
        End Get
        Set(ByVal value As Boolean)
            Me._ShowTimestamp = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowTimestamp"))
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return Me._DisplayName
        End Get
        Set(value As String)
            Me._DisplayName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplayName"))
        End Set
    End Property
    Private _Length As String
    Public Property Length() As String
        Get
            Return Me._Length
        End Get
        Set(ByVal value As String)
            Me._Length = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Length"))
        End Set
    End Property
    Private _ExportDestination As ExportDestinationTypes
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

    ''' <summary>
    ''' Fields are set directly rather than through the setters, so no events fire and the shared
    ''' default folder is not overwritten. The destination still has its default enum value at this
    ''' point, and that value decides the file name's extension.
    ''' </summary>
    Public Sub New(firedTime As Date)
        Me._DefaultFileName = Me.GetDefaultFileName(Me.ExportDestination)
        Me._ClipPath = Path.Combine(_DefaultClipPath, Me._DefaultFileName)
        Me._StartTime = firedTime.Add(New TimeSpan(0, 0, 0, -5, 0))
        Me._EndTime = firedTime.Add(New TimeSpan(0, 0, 0, 10, 0))
        Me._Length = TimeChanged()
    End Sub

    Private Function GetDefaultFileName(ByVal ExportDestination As ExportDestinationTypes) As String
        ' The name comes from the current clock, not from the fired time. A destination other than
        ' MP4 or N3R gets no extension.
        Dim fileName As String = DateTime.Now.ToString("yyyyMMdd_HH_mm_ss")
        Select Case ExportDestination
            Case ExportDestinationTypes.MP4
                fileName += ".mp4"

            Case ExportDestinationTypes.N3R
                fileName += ".n3r"

        End Select

        Return fileName

    End Function

    ''' <summary>
    ''' Null or empty input returns an empty string. Otherwise ChangeExtension replaces an existing
    ''' extension or appends one, so "clip" becomes "clip.mp4" for MP4.
    ''' </summary>
    Private Function GetCorrectFileExtension(ByVal FilePath As String, ByVal ExportDestination As ExportDestinationTypes) As String
        If Not String.IsNullOrEmpty(FilePath) Then
            Dim file As String = Path.GetFileName(FilePath)
            Dim dir As String = Path.GetDirectoryName(FilePath)
            If ExportDestination = ExportDestinationTypes.MP4 Then
                file = Path.ChangeExtension(file, ".mp4")
            ElseIf ExportDestination = ExportDestinationTypes.N3R Then
                file = Path.ChangeExtension(file, ".n3r")
            End If

            Return Path.Combine(dir, file)
        End If

        Return String.Empty
    End Function
End Class
