' Holds the bindable state of one alarm entry and lets it be confirmed or commented on the server.
' Most setters store the value and raise PropertyChanged with the property's name so WPF bindings
' refresh. Several others store silently, among them the image names, Base64 strings, thumbnail
' key, similarity, category and event type. Assigning Comment, or calling UpdateAlarm, builds an
' AlarmActionRequest from DateItem, CameraInfo, Comment and ConfirmedStatus and sends it through
' RequestAPI. ConfirmedStatus changes only when the server does not report failure. Subclasses
' fill the fields in their factory methods, and Dispose releases the playback player, analysis
' item and camera info before clearing the rest.
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Drawing

Public Class AlarmItemViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Property"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each notifying setter passes a literal name, which must match the public property name
    ''' exactly (for example "BitmapDetection", not the backing field's name), or bound controls
    ''' keep showing the old value.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _IsOpenAlarmActionSelect As Boolean
    Public Property IsOpenAlarmActionSelect As Boolean
        Get
            Return _IsOpenAlarmActionSelect
        End Get
        Set(value As Boolean)
            _IsOpenAlarmActionSelect = value
            OnPropertyChanged("IsOpenAlarmActionSelect")
        End Set
    End Property

    Private _IsSelect As Boolean
    Public Property IsSelect As Boolean
        Get
            Return _IsSelect
        End Get
        Set(value As Boolean)
            _IsSelect = value
            OnPropertyChanged("IsSelect")
        End Set
    End Property

    Private _DateItem As DateTime
    Public Property DateItem As DateTime
        Get
            Return _DateItem
        End Get
        Set(value As DateTime)
            _DateItem = value
            OnPropertyChanged("DateItem")
        End Set
    End Property

    ''' <summary>
    ''' DateItem expressed as 100-nanosecond ticks. Changing DateItem raises a notice only for
    ''' "DateItem", so a binding to TimeTick refreshes only when it is read again.
    ''' </summary>
    Public ReadOnly Property TimeTick As Long
        Get
            Return DateItem.Ticks
        End Get
    End Property

    Private _EventName As String
    Public Property EventName As String
        Get
            Return _EventName
        End Get
        Set(value As String)
            _EventName = value
            OnPropertyChanged("EventName")
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object. ClosePlaybackDetailAlarmItem disposes it only when it is an
    ''' ASM300VideoPlayer; any other value is just released.
    ''' </summary>
    Private _VideoWorkspaceItem As Object
    Public Property VideoWorkspaceItem As Object
        Get
            Return _VideoWorkspaceItem
        End Get
        Set(value As Object)
            _VideoWorkspaceItem = value
            OnPropertyChanged("VideoWorkspaceItem")
        End Set
    End Property

    Private _AnalysisItem As AnalysisInformation
    Public Property AnalysisItem As AnalysisInformation
        Get
            Return _AnalysisItem
        End Get
        Set(value As AnalysisInformation)
            _AnalysisItem = value
            OnPropertyChanged("AnalysisItem")
        End Set
    End Property

    Private _CameraInfo As AICameraInfo
    Public Property CameraInfo As AICameraInfo
        Get
            Return _CameraInfo
        End Get
        Set(value As AICameraInfo)
            _CameraInfo = value
            OnPropertyChanged("CameraInfo")
        End Set
    End Property

    ''' <summary>
    ''' The decoded image for display. The factories keep the Base64 text it came from in
    ''' Base64Detection alongside it.
    ''' </summary>
    Private _BitmapDetetion As ImageSource
    Public Property BitmapDetection As ImageSource
        Get
            Return _BitmapDetetion
        End Get
        Set(value As ImageSource)
            _BitmapDetetion = value
            OnPropertyChanged("BitmapDetection")
        End Set
    End Property

    Private _BitmapRegistered As ImageSource
    Public Property BitmapRegistered As ImageSource
        Get
            Return _BitmapRegistered
        End Get
        Set(value As ImageSource)
            _BitmapRegistered = value
            OnPropertyChanged("BitmapRegistered")
        End Set
    End Property

    Private _Details As String
    Public Property Details As String
        Get
            Return _Details
        End Get
        Set(value As String)
            _Details = value
            OnPropertyChanged("Details")
        End Set
    End Property

    Private _IsRegisteredImage As Boolean
    Public Property IsRegisteredImage As Boolean
        Get
            Return _IsRegisteredImage
        End Get
        Set(value As Boolean)
            _IsRegisteredImage = value
            OnPropertyChanged("IsRegisteredImage")
        End Set
    End Property

    Private _IsRegisteredFeature As Boolean
    Public Property IsRegisteredFeature As Boolean
        Get
            Return _IsRegisteredFeature
        End Get
        Set(value As Boolean)
            _IsRegisteredFeature = value
            OnPropertyChanged("IsRegisteredFeature")
        End Set
    End Property

    Private _IsAIVMDOrSoundItem As Boolean
    Public Property IsAIVMDOrSoundItem As Boolean
        Get
            Return _IsAIVMDOrSoundItem
        End Get
        Set(value As Boolean)
            _IsAIVMDOrSoundItem = value
            OnPropertyChanged("IsAIVMDOrSoundItem")
        End Set
    End Property
    ''' <summary>
    ''' Unlike most properties here, IsOccupancy and AllowUpdateAlarm raise no PropertyChanged, so
    ''' views bound to them do not update when they change.
    ''' </summary>
    Private _IsOccupancy As Boolean
    Public Property IsOccupancy As Boolean
        Get
            Return _IsOccupancy
        End Get
        Set(value As Boolean)
            _IsOccupancy = value
        End Set
    End Property

    Private _AllowUpdateAlarm As Boolean
    Public Property AllowUpdateAlarm As Boolean
        Get
            Return _AllowUpdateAlarm
        End Get
        Set(value As Boolean)
            _AllowUpdateAlarm = value
        End Set
    End Property

    Private _Comment As String
    Public Property Comment As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            _Comment = value
            OnPropertyChanged("Comment")
            ' Example: a factory assigns the stored comment while AllowUpdateAlarm is still False,
            ' so no request is sent and the flag becomes True. When the user later edits the
            ' comment, UpdateAlarm sends the new text with the current ConfirmedStatus as the
            ' command, and the setter waits for that response before returning.
            If (AllowUpdateAlarm) Then
                Me.UpdateAlarm()
            Else
                AllowUpdateAlarm = True
            End If
        End Set
    End Property

    Private _ConfirmedStatus As String
    Public Property ConfirmedStatus As String
        Get
            Return _ConfirmedStatus
        End Get
        Set(value As String)
            _ConfirmedStatus = value
            OnPropertyChanged("ConfirmedStatus")
        End Set
    End Property

    ''' <summary>
    ''' Starts True, the only flag in this class that starts set; the constructor leaves it alone.
    ''' </summary>
    Private _EventMonitorStatus As Boolean = True
    Public Property EventMonitorStatus As Boolean
        Get
            Return _EventMonitorStatus
        End Get
        Set(value As Boolean)
            _EventMonitorStatus = value
            OnPropertyChanged("EventMonitorStatus")
        End Set
    End Property

    Private _Img1Name As String
    Public Property Img1Name As String
        Get
            Return _Img1Name
        End Get
        Set(value As String)
            _Img1Name = value
        End Set
    End Property

    Private _Img2Name As String
    Public Property Img2Name As String
        Get
            Return _Img2Name
        End Get
        Set(value As String)
            _Img2Name = value
        End Set
    End Property

    Private _RegisteredText As String
    Public Property RegisteredText As String
        Get
            Return _RegisteredText
        End Get
        Set(value As String)
            _RegisteredText = value
            OnPropertyChanged("RegisteredText")
        End Set
    End Property

    Private _IsMobileConnected As Boolean
    Public Property IsMobileConnected As Boolean
        Get
            Return _IsMobileConnected
        End Get
        Set(value As Boolean)
            _IsMobileConnected = value
            OnPropertyChanged("IsMobileConnected")
        End Set
    End Property

    Private _IsCollapsedFurtherAction As Boolean
    Public Property IsCollapsedFurtherAction As Boolean
        Get
            Return _IsCollapsedFurtherAction
        End Get
        Set(value As Boolean)
            _IsCollapsedFurtherAction = value
            OnPropertyChanged("IsCollapsedFurtherAction")
        End Set
    End Property

    Private _IsPeopleAlarmItem As Boolean
    Public Property IsPeopleAlarmItem As Boolean
        Get
            Return _IsPeopleAlarmItem
        End Get
        Set(value As Boolean)
            _IsPeopleAlarmItem = value
            OnPropertyChanged("IsPeopleAlarmItem")
        End Set
    End Property

    Private _IsVehicleAlarmItem As Boolean
    Public Property IsVehicleAlarmItem As Boolean
        Get
            Return _IsVehicleAlarmItem
        End Get
        Set(value As Boolean)
            _IsVehicleAlarmItem = value
            OnPropertyChanged("IsVehicleAlarmItem")
        End Set
    End Property

    Private _IsFaceAlarmItem As Boolean
    Public Property IsFaceAlarmItem As Boolean
        Get
            Return _IsFaceAlarmItem
        End Get
        Set(value As Boolean)
            _IsFaceAlarmItem = value
            OnPropertyChanged("IsFaceAlarmItem")
        End Set
    End Property

    Private _IsAnomalyAlarmItem As Boolean
    Public Property IsAnomalyAlarmItem As Boolean
        Get
            Return Me._IsAnomalyAlarmItem
        End Get
        Set(ByVal value As Boolean)
            Me._IsAnomalyAlarmItem = value
        End Set
    End Property

    Private _HasDetectionImage As Boolean
    Public Property HasDetectionImage As Boolean
        Get
            Return _HasDetectionImage
        End Get
        Set(value As Boolean)
            _HasDetectionImage = value
            OnPropertyChanged("HasDetectionImage")
        End Set
    End Property

    Private _MatchingListId As String
    Public Property MatchingListId As String
        Get
            Return _MatchingListId
        End Get
        Set(value As String)
            _MatchingListId = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the VI access-control, LPR and VCA items: a detection image was decoded; no registered image.
    ''' </summary>
    Public Property HasDetectedImage As Boolean
    ''' <summary>
    ''' Auto-properties that raise no change notice; they start False.
    ''' </summary>
    Public Property IsRegisteredImageEmpty As Boolean

    Private _AlarmCategory As String
    Public Property AlarmCategory As String
        Get
            Return _AlarmCategory
        End Get
        Set(value As String)
            _AlarmCategory = value
        End Set
    End Property

    Private _Base64Detection As String
    Public Property Base64Detection As String
        Get
            Return _Base64Detection
        End Get
        Set(value As String)
            _Base64Detection = value
        End Set
    End Property

    Private _Base64Registered As String
    Public Property Base64Registered As String
        Get
            Return _Base64Registered
        End Get
        Set(value As String)
            _Base64Registered = value
        End Set
    End Property

    Private _EventType As Constants.SystemType
    Public Property EventType As Constants.SystemType
        Get
            Return _EventType
        End Get
        Set(value As Constants.SystemType)
            _EventType = value
        End Set
    End Property

    Private _DetectedThumbnailKey As String
    Public Property DetectedThumbnailKey As String
        Get
            Return _DetectedThumbnailKey
        End Get
        Set(value As String)
            _DetectedThumbnailKey = value
        End Set
    End Property

    Private _ThumbnailResponseData As ThumbnailResponse
    Public Property ThumbnailResponseData As ThumbnailResponse
        Get
            Return Me._ThumbnailResponseData
        End Get
        Set(ByVal value As ThumbnailResponse)
            Me._ThumbnailResponseData = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text; DoubleSimilarity parses it again on every read.
    ''' </summary>
    Private _Similarity As String
    Public Property Similarity As String
        Get
            Return _Similarity
        End Get
        Set(value As String)
            _Similarity = value
        End Set
    End Property

    Public ReadOnly Property DoubleSimilarity As Double
        Get
            ' Nothing gives 0. Any other text goes through Double.Parse with the invariant
            ' culture and throws FormatException if it is not numeric there.
            Return If(Me.Similarity Is Nothing, 0, Double.Parse(Me.Similarity, Globalization.CultureInfo.InvariantCulture))
        End Get
    End Property

    Private _IndexDisplay As Integer
    Public Property IndexDisplay As Integer
        Get
            Return _IndexDisplay
        End Get
        Set(value As Integer)
            _IndexDisplay = value
        End Set
    End Property

    Private _IsVisibleReceiveAllAlarm As Boolean
    Public Property IsVisibleReceiveAllAlarm As Boolean
        Get
            Return _IsVisibleReceiveAllAlarm
        End Get
        Set(value As Boolean)
            _IsVisibleReceiveAllAlarm = value
            OnPropertyChanged("IsVisibleReceiveAllAlarm")
        End Set
    End Property

    ''' <summary>
    ''' Read again from Utilities.GetShowMultiServerLiveAlarm each time and never announced through
    ''' PropertyChanged, so a binding picks up a changed setting only when it re-reads the property.
    ''' </summary>
    Public ReadOnly Property IsActiveStatusContextMenu As Boolean
        Get
            Return Not Utilities.GetShowMultiServerLiveAlarm()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Both values already equal their defaults. Assigning them raises PropertyChanged before any
    ''' view can be subscribed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.IsRegisteredImage = False
        Me.IsRegisteredFeature = False
    End Sub

#Region "Method"

    ''' <summary>
    ''' Sends the alarm action for this item and waits for the answer. It returns with nothing
    ''' changed when the response or its StatusBody is Nothing, or when Status is exactly "false" (a
    ''' case-sensitive comparison). In that failure case the unsupported-server message appears only
    ''' if Details holds at least one entry. A Nothing or empty command leaves ConfirmedStatus as it
    ''' is. The request then carries the current ConfirmedStatus when the command is Nothing, or the
    ''' empty text itself when it is empty.
    ''' </summary>
    Public Sub UpdateAlarm(Optional command As String = Nothing)
        Dim request = Me.CreateAlarmCheckeRequest(command)
        Dim response = RequestAPI.GetInstance().AlarmCheck(request)
        If Not response Is Nothing AndAlso Not response.StatusBody Is Nothing Then
            If "false".Equals(response.StatusBody.Status) Then
                If (response.StatusBody.Details.Count > 0) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.SeverUnsupportedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                End If
                Return
            End If
        Else
            Return
        End If
        ' ConfirmedStatus changes locally after the call. This happens only when a status
        ' body came back.
        If Not String.IsNullOrEmpty(command) Then
            Me.ConfirmedStatus = command
        End If
    End Sub

    ''' <summary>
    ''' DateItem is converted to server time and formatted with the en-US culture, so the text does
    ''' not follow the user's regional settings. CameraInfo must be set, or reading CameraID throws
    ''' NullReferenceException. Comment is copied only when it is not Nothing. Command takes the
    ''' argument and falls back to ConfirmedStatus only when the argument is Nothing.
    ''' </summary>
    Private Function CreateAlarmCheckeRequest(command As String) As AlarmActionRequest
        Dim request = New AlarmActionRequest() With
           {
               .AlarmDateTime = Utilities.ConvertLocalToServerTime(Me.DateItem).ToString("yyyy-MM-dd HH:mm:ss.fff", New Globalization.CultureInfo("en-US")),
               .CameraID = Me.CameraInfo.CameraID
           }
        If Not Me.Comment Is Nothing Then
            request.Comment = Me.Comment
        End If

        If Not command Is Nothing Then
            request.Command = command
        Else
            request.Command = Me.ConfirmedStatus
        End If
        Return request
    End Function

    ''' <summary>
    ''' Clearing both properties to Nothing raises PropertyChanged, so bound views drop the player
    ''' and the analysis item. AnalysisItem is disposed whenever it is not Nothing.
    ''' </summary>
    Public Sub ClosePlaybackDetailAlarmItem()
        If Not Me.VideoWorkspaceItem Is Nothing Then
            If TypeOf (Me.VideoWorkspaceItem) Is ASM300VideoPlayer Then
                DirectCast(Me.VideoWorkspaceItem, ASM300VideoPlayer).Dispose()
            End If
            Me.VideoWorkspaceItem = Nothing
        End If
        If Not Me.AnalysisItem Is Nothing Then
            If TypeOf (Me.AnalysisItem) Is AnalysisInformation Then
                Me.AnalysisItem.Dispose()
            End If
            Me.AnalysisItem = Nothing
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Clearing happens only on the first call, and only when disposing is True. A first call
        ' with disposing False still marks the object disposed below, so no later call clears
        ' anything.
        If Not Me._DisposedValue Then
            If disposing Then
                Me.ClosePlaybackDetailAlarmItem()
                ' Nothing assigned to a DateTime stores its default value, DateTime.MinValue. Like
                ' the other notifying setters, this raises PropertyChanged to any view still
                ' attached.
                Me.DateItem = Nothing
                Me.EventName = Nothing
                ' CameraInfo is disposed before it is dropped; the image properties below are only
                ' dereferenced.
                If Not Me.CameraInfo Is Nothing Then
                    Me.CameraInfo.Dispose()
                    Me.CameraInfo = Nothing
                End If
                Me.BitmapDetection = Nothing
                Me.BitmapRegistered = Nothing
                Me.Details = Nothing
                Me.RegisteredText = Nothing
                Me.MatchingListId = Nothing
                Me.AlarmCategory = Nothing
                Me.Base64Detection = Nothing
                Me.Base64Registered = Nothing
                Me.DetectedThumbnailKey = Nothing
                Me.ThumbnailResponseData = Nothing
                Me.ConfirmedStatus = Nothing
            End If
        End If
        Me._DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
